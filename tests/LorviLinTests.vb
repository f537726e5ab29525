Imports System.IO
Imports Xunit

''' <summary>
''' A slapd of its own (stubs/ldap/start.sh on 127.0.0.1:3899) and a copy of the sample install
''' pointing at it, shared by the lorvilin tests.
''' </summary>
Public Class LorviLinDirectory
    Implements IDisposable
    ''' <summary>
    ''' The process id in the name keeps two test processes on one machine from sharing a copy;
    ''' InitWithoutMasterKeyFails builds its sibling by appending "-nokey" to this path.
    ''' </summary>
    Public ReadOnly InstallDir As String = Path.Combine(Path.GetTempPath(), "lorvilin-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly DataDir As String = InstallDir & "/data"
    ''' <summary>The port of the test slapd (TEST_LDAP_PORT lets two test runs on one machine keep apart).</summary>
    Public Shared ReadOnly LdapPort As String = If(Environment.GetEnvironmentVariable("TEST_LDAP_PORT"), "3899")
    ''' <summary>
    ''' The slapd work directory is keyed by port, not by process, so runs on the same port reuse
    ''' one directory. Dispose later reads slapd.pid from it to stop the server.
    ''' </summary>
    Private ReadOnly LdapDir As String = Path.Combine(Path.GetTempPath(), "lorvilin-tests-ldap-" & LdapPort)

    ''' <summary>
    ''' Every step here must finish before any test runs: the directory must be up and the copied
    ''' ini files must already point at it and at the copied data.
    ''' </summary>
    Public Sub New()
        Dim root = RepoRoot()
        Dim psi As New ProcessStartInfo("sh", Path.Combine(root, "stubs/ldap/start.sh")) With {.UseShellExecute = False}
        psi.EnvironmentVariables("LDAP_WORKDIR") = LdapDir
        psi.EnvironmentVariables("LDAP_URL") = "ldap://127.0.0.1:" & LdapPort & "/"
        ' The script is waited for, not kept as a child. slapd is expected to outlive it and leave
        ' slapd.pid in LDAP_WORKDIR, which is the only handle Dispose has on it.
        Process.Start(psi).WaitForExit()

        Directory.CreateDirectory(InstallDir)
        For Each f In {"local.ini", "server.ini", "config.db"}
            File.Copy(Path.Combine(root, "install", f), Path.Combine(InstallDir, f), True)
        Next
        ' Directories are created first so that the later File.Copy calls have somewhere to land.
        ' Cutting off the source prefix keeps the leading separator: root/install/data/CONTROL
        ' becomes DataDir & "/CONTROL".
        For Each d In Directory.GetDirectories(Path.Combine(root, "install/data"), "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(DataDir & d.Substring(Path.Combine(root, "install/data").Length))
        Next
        For Each f In Directory.GetFiles(Path.Combine(root, "install/data"), "*", SearchOption.AllDirectories)
            File.Copy(f, DataDir & f.Substring(Path.Combine(root, "install/data").Length), True)
        Next
        ' SMSREQ is created even if the sample has none, because tests count its files before and
        ' after an add or edit, and Directory.GetFiles throws on a missing directory.
        Directory.CreateDirectory(DataDir & "/SMSREQ")
        Dim local = File.ReadAllText(InstallDir & "/local.ini")
        ' The pattern stops at the line end, so only the value after DataDirectory= is replaced,
        ' and the copy's settings point at the copied data.
        File.WriteAllText(InstallDir & "/local.ini", Text.RegularExpressions.Regex.Replace(local, "DataDirectory=[^\r\n]*", "DataDirectory=" & DataDir))
        Dim server = File.ReadAllText(InstallDir & "/server.ini")
        ' $1 keeps whichever key matched, so both LdapServer1 and LdapActiveServer end up on the
        ' test slapd's port.
        server = Text.RegularExpressions.Regex.Replace(server, "(LdapServer1|LdapActiveServer)=[^\r\n]*", "$1=127.0.0.1:" & LdapPort)
        ' 2PinLength=6 is appended for DomainSettingsUseTheDomainNumberPrefix, which expects 6
        ' from domain "2" and 4 from domain "1".
        File.WriteAllText(InstallDir & "/server.ini", server & vbCrLf & "2PinLength=6" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' slapd is found through its pid file and killed before the copy is deleted. The -nokey
        ' directory only exists if InitWithoutMasterKeyFails ran, hence the check.
        Process.GetProcessById(CInt(File.ReadAllText(LdapDir & "/slapd.pid").Trim())).Kill()
        Directory.Delete(InstallDir, True)
        If Directory.Exists(InstallDir & "-nokey") Then Directory.Delete(InstallDir & "-nokey", True)
    End Sub

    ''' <summary>An admin API object as a program sets it up, on the sample install.</summary>
    Public Function Admin() As lorvilin.admin
        ' Each call gives a fresh object, so no field set by one test or step carries into the
        ' next. Only the install directory and domain "1" are preset.
        Return New lorvilin.admin With {.sInstallDir = InstallDir, .sDomainNumber = "1"}
    End Function

    ''' <summary>A managed user made through adduser (with a mobile number).</summary>
    Private _editUser As String
    ''' <summary>One managed user the plain edits share (the default licence allows ten).</summary>
    Public ReadOnly Property EditUser As String
        Get
            ' The lock makes concurrent first reads create the user once; later reads return the
            ' cached DN without touching the directory.
            SyncLock Me
                If _editUser Is Nothing Then _editUser = NewUser("edittest")
                Return _editUser
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Adds the user with a fixed mobile and PIN, fails the test unless adduser's answer starts
    ''' with "OK", then looks the DN up with a new admin object.
    ''' </summary>
    Public Function NewUser(id As String) As String
        Dim a = Admin()
        a.sUserID = id : a.sFirstName = "Test" : a.sLastName = "User" : a.sMobile = "07700900123" : a.sPin = "1234"
        a.Enabled = lorvilin.admin.eEnabled.ENABLED
        Dim s = a.adduser()
        Assert.StartsWith("OK", s)
        Return Admin().GetDn(id)
    End Function

    ''' <summary>listuser, then the change, then edituser, as the test window's buttons do.</summary>
    Public Function Edit(dn As String, change As Action(Of lorvilin.admin)) As String
        Dim a = Admin()
        ' listuser fills the object with the stored values first, so edituser writes back
        ' everything unchanged apart from what change sets.
        Assert.Equal("OK", a.listuser(dn))
        change(a)
        Return a.edituser()
    End Function

    ''' <summary>Runs an OpenLDAP tool against the test directory as its administrator, with the input on standard input.</summary>
    Public Function Ldap(tool As String, args As String, input As String) As String
        ' -x selects a simple bind as the directory administrator, with the fixture's port in the
        ' URL. args go after the bind options.
        Dim psi As New ProcessStartInfo(tool, "-x -H ldap://127.0.0.1:" & LorviLinDirectory.LdapPort & "/ -D CN=Administrator,CN=Users,DC=example,DC=local -w AdminPass1 " & args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            ' Closing standard input lets the tool see the end of its input. The output is read to
            ' the end before WaitForExit so a full pipe cannot stall the child.
            p.StandardInput.Write(input) : p.StandardInput.Close()
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>
    ''' Asserts that listuser answers "OK", so a caller can read the loaded fields straight from the
    ''' returned object.
    ''' </summary>
    Public Function List(dn As String) As lorvilin.admin
        Dim a = Admin()
        Assert.Equal("OK", a.listuser(dn))
        Return a
    End Function

    ''' <summary>The user's record as stored in the directory, decrypted.</summary>
    Public Function Record(dn As String) As String
        ' listuser's answer is not checked here; the call only has to leave the admin's seldap set
        ' up for the DN.
        Dim a = Admin()
        a.listuser(dn)
        Dim ldap As lorvilin.seldap = Field(a, "seldap")
        ' Reads the raw value of the attribute named by sLdapAttribute (carLicense in the sample)
        ' and decrypts it with the master key Init loaded into AppSettings. Tests then index into
        ' the plain record, e.g. Substring(2, 8) for the PIN.
        Return New lorvilin.AesCrypto().DecryptASCII7(ldap.getoneproperty(dn, ldap.sLdapAttribute), lorvilin.AppSettings.sKey)
    End Function
End Class

''' <summary>
''' As a class fixture, one LorviLinDirectory is built before the first test of this class and
''' disposed after the last, so all these tests share one slapd, one install copy and the users they
''' add.
''' </summary>
Public Class LorviLinTests
    Implements IClassFixture(Of LorviLinDirectory)
    Private ReadOnly d As LorviLinDirectory

    Public Sub New(fixture As LorviLinDirectory)
        d = fixture
    End Sub

    <Fact>
    Public Sub InitLoadsSettingsMasterKeyAndDirectory()
        Dim a = d.Admin()
        Assert.Equal("OK", a.Init())
        ' Init leaves the master key in shared AppSettings. Later tests read it from there, and
        ' its length is expected to be 64 characters.
        Assert.Equal(64, lorvilin.AppSettings.sKey.Length)
        Dim ldap As lorvilin.seldap = Field(a, "seldap")
        Assert.Equal("carLicense", ldap.sLdapAttribute)
    End Sub

    <Fact>
    Public Sub InitWithoutMasterKeyFails()
        ' Only the two ini files are copied, not config.db, and no domain number is set; with
        ' those gone Init must give the exact masterkey error.
        Dim dir = d.InstallDir & "-nokey"
        Directory.CreateDirectory(dir)
        File.Copy(d.InstallDir & "/local.ini", dir & "/local.ini", True)
        File.Copy(d.InstallDir & "/server.ini", dir & "/server.ini", True)
        Dim a As New lorvilin.admin With {.sInstallDir = dir}
        Assert.Equal("ERR, Failed to get masterkey", a.Init())
    End Sub

    <Fact>
    Public Sub GetDnFindsUserOrSaysUnknown()
        Assert.Equal("cn=alice,cn=Users,dc=example,dc=local", d.Admin().GetDn("alice"))
        Assert.Equal("ERR, Unknown User", d.Admin().GetDn("nobody"))
        ' A group that does not exist holds nobody, whatever the last user count was.
        Dim ldap As New lorvilin.seldap
        ' remoteldap("1") connects for domain 1. The count-only search for alice leaves a result
        ' count in the object before checkgroup runs on a group name that matches nothing.
        ldap.remoteldap("1") : ldap.sUserID = "alice" : ldap.sFilter = ldap.getuserquery() : ldap.bCountOnly = True : ldap.searchldapuser()
        ldap.sDN = "cn=alice,cn=Users,dc=example,dc=local" : ldap.sGroup = "No Such Group"
        Assert.Equal("OK,False", ldap.checkgroup())
    End Sub

    <Fact>
    Public Sub AddUserManagesNewUserAndQueuesEnrolment()
        ' Only the file count is compared, so leftovers from earlier tests in the shared SMSREQ do
        ' not matter.
        Dim before = Directory.GetFiles(d.DataDir & "/SMSREQ").Length
        Dim dn = d.NewUser("addtest")
        Dim a = d.List(dn)
        Assert.Equal(lorvilin.admin.eEnabled.ENABLED, a.Enabled)
        ' No mode was set in NewUser, so ONETIME is the mode adduser gives by default.
        Assert.Equal(lorvilin.admin.eMode.ONETIME, a.Mode)
        ' The mobile was given as 07700900123; the stored form replaces the leading 0 with 44.
        Assert.Equal("447700900123", a.sMobile)
        Assert.True(Directory.GetFiles(d.DataDir & "/SMSREQ").Length > before)
    End Sub

    <Fact>
    Public Sub AddUserWithEmailOnly()
        Dim a = d.Admin()
        ' No mobile and no PIN are given; the user is reached by e-mail alone, and the send mode
        ' must read back as EMAIL.
        a.sUserID = "mailtest" : a.sLastName = "Mail" : a.sEmail = "mailtest@example.local" : a.SendMode = lorvilin.admin.eSendMode.EMAIL
        Assert.StartsWith("OK", a.adduser())
        Dim l = d.List(d.Admin().GetDn("mailtest"))
        Assert.Equal("mailtest@example.local", l.sEmail)
        Assert.Equal(lorvilin.admin.eSendMode.EMAIL, l.SendMode)
    End Sub

    <Fact>
    Public Sub ListUserOfUnmanagedUserFails()
        ' bob exists in the directory, so GetDn finds his DN, but he was never added through
        ' adduser, and listuser must refuse him.
        Assert.NotEqual("OK", d.Admin().listuser(d.Admin().GetDn("bob")))
    End Sub

    <Fact>
    Public Sub EditUserEnableDisableIce()
        Dim dn = d.EditUser
        ' The cycle ends on ENABLED, so the shared edit user is left enabled for the tests that
        ' use it next.
        For Each state In {lorvilin.admin.eEnabled.DISABLED, lorvilin.admin.eEnabled.ICE, lorvilin.admin.eEnabled.ENABLED}
            Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.Enabled = state))
            Assert.Equal(state, d.List(dn).Enabled)
        Next
    End Sub

    <Fact>
    Public Sub EditUserSetsPin()
        Dim dn = d.EditUser
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.sPin = "5678"))
        ' Characters 2 to 9 of the decrypted record hold the PIN padded with # to eight
        ' characters: "5678" becomes "5678####".
        Assert.Equal("5678####", d.Record(dn).Substring(2, 8))
        ' Setting sPin to the text "User Create" must still give "OK" and change those eight
        ' characters away from the PIN set just before.
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.sPin = "User Create"))
        Assert.NotEqual("5678####", d.Record(dn).Substring(2, 8))
    End Sub

    <Fact>
    Public Sub EditUserMobileAndEmail()
        Dim dn = d.EditUser
        Assert.StartsWith("OK", d.Edit(dn, Sub(a)
                                               a.sMobile = "07700 900999"
                                               a.sEmail = "contact@example.local"
                                           End Sub))
        Dim l = d.List(dn)
        Assert.Equal("447700900999", l.sMobile)
        Assert.Equal("contact@example.local", l.sEmail)
    End Sub

    <Fact>
    Public Sub EditUserTokenTypes()
        ' A user of its own, so switching modes does not change the shared edit user's mode.
        Dim dn = d.NewUser("modetest")
        For Each mode In {lorvilin.admin.eMode.THREECODES, lorvilin.admin.eMode.DAYCODE, lorvilin.admin.eMode.STATICPW,
                          lorvilin.admin.eMode.TemporaryPassword, lorvilin.admin.eMode.REALTIME, lorvilin.admin.eMode.VOICECALL,
                          lorvilin.admin.eMode.SOFTTOKEN}
            ' Every mode-specific field is filled on each pass, so whichever mode is chosen finds
            ' its e-mail, passwords, day counts and seed request present.
            Assert.StartsWith("OK", d.Edit(dn, Sub(a)
                                                   a.Mode = mode
                                                   a.sEmail = "modetest@example.local"
                                                   a.sPassword = "Static1234"
                                                   a.sTmpPassword = "Temp1234"
                                                   a.iTmpDays = 3
                                                   a.iNumDays = 1
                                                   a.bCreateSeed = True
                                               End Sub))
            Assert.Equal(mode, d.List(dn).Mode)
        Next
        ' Switching to NONE is refused with this exact text; Edit returns edituser's answer
        ' unchanged.
        Assert.Equal("ERROR, None token type must have a yubikey selected", d.Edit(dn, Sub(a) a.Mode = lorvilin.admin.eMode.NONE))
    End Sub

    <Fact>
    Public Sub EditUserAdminRoleAndOffline()
        Dim dn = d.EditUser
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.Admin = lorvilin.admin.eAdmin.FULL))
        Assert.Equal(lorvilin.admin.eAdmin.FULL, d.List(dn).Admin)
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.bOffline = True))
        Assert.True(d.List(dn).bOffline)
        ' Offline is turned back off so the shared user is left as the other tests expect.
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.bOffline = False))
    End Sub

    <Fact>
    Public Sub EditUserResendQueuesEncryptedRequest()
        Dim dn = d.EditUser
        Dim before = Directory.GetFiles(d.DataDir & "/SMSREQ")
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.bResend = True))
        ' Except against the earlier listing, then Single, requires that exactly one new request
        ' file was written by the resend.
        Dim added = Directory.GetFiles(d.DataDir & "/SMSREQ").Except(before).Single()
        ' The request file is decrypted with the master key and the True flag, the same call
        ' EncryptionRoundTrips checks.
        Dim request = New lorvilin.AesCrypto().DecryptStrStr(File.ReadAllText(added), lorvilin.AppSettings.sKey, True)
        Assert.Contains("447700900123", request)
    End Sub

    <Fact>
    Public Sub EditUserResetsFailedCount()
        Dim dn = d.EditUser
        Dim ldap As New lorvilin.seldap
        Dim rec = d.Record(dn)
        ldap.remoteldap("1")
        ldap.sDN = dn
        ' Keeps the first ten characters and the tail and puts "3" at index 10, the failed-count
        ' position. The record is encrypted again and written straight through seldap, bypassing
        ' admin.
        ldap.setldap(New lorvilin.AesCrypto().EncryptASCII7(rec.Substring(0, 10) & "3" & rec.Substring(11), lorvilin.AppSettings.sKey))
        Assert.Equal("3", d.Record(dn).Substring(10, 1))
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.bFailedReset = True))
        ' bFailedReset must bring index 10 back to "0".
        Assert.Equal("0", d.Record(dn).Substring(10, 1))
    End Sub

    <Fact>
    Public Sub EditUserUnmanageBacksUpAndClears()
        ' A user of its own, since unmanaging it leaves it unusable by listuser afterwards.
        Dim dn = d.NewUser("unmanagetest")
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.bUnManage = True))
        ' Unmanaging must leave at least one file in the BACKUP folder of the data directory.
        Assert.NotEmpty(Directory.GetFiles(d.DataDir & "/BACKUP"))
        Assert.NotEqual("OK", d.Admin().listuser(dn))
    End Sub

    <Fact>
    Public Sub DelUserDeletesButNotTheLdapAdmin()
        d.NewUser("deltest")
        Dim a = d.Admin()
        a.sUserID = "deltest"
        Assert.Equal("OK", a.deluser())
        Assert.Equal("ERR, Unknown User", d.Admin().GetDn("deltest"))
        Dim b = d.Admin()
        b.sUserID = "Administrator"
        ' deluser must refuse the directory's own Administrator account with this exact text.
        Assert.Equal("ERR, You cannot delete the administrator account", b.deluser())
    End Sub

    <Fact>
    Public Sub LicenceThatDoesNotDecryptGivesDefaultTrialAndRevocationBlocks()
        Assert.Equal("OK", d.Admin().Init())
        Dim lic As New lorvilin.license(Nothing)
        ' A licence text that does not decrypt yields this fixed default description and marks the
        ' licence as a trial.
        Assert.Equal("D0100P00T1U10CunknownI0Z0END", lic.getlicinfo("NOTALICENCE", "1"))
        Assert.True(lic.bTrial)
        ' checklic reads AppSettings.sLicense, so the bad text is put there. The Finally block
        ' clears it and deletes the REVOKED file so later tests see no revocation.
        lorvilin.AppSettings.sLicense = "NOTALICENCE"
        Try
            Assert.True(lic.checklic(lorvilin.AppSettings.sKey, "1"))
            ' The revocation list is read, the licence text is appended and the list is written
            ' back; checklic must then fail and set the warning.
            Dim rl = lic.GetRevokedLicences()
            rl.Licences.Add("NOTALICENCE")
            lic.WriteRevokedLicences(rl)
            Assert.False(lic.checklic(lorvilin.AppSettings.sKey, "1"))
            Assert.Equal("LICENCE HAS BEEN REVOKED", lic.sWarning)
        Finally
            File.Delete(d.DataDir & "/CONTROL/REVOKED")
            lorvilin.AppSettings.sLicense = ""
        End Try
    End Sub

    <Fact>
    Public Sub DefaultLicenceRefusesTheEleventhUser()
        Assert.Equal("OK", d.Admin().Init())
        Dim ldap As New lorvilin.seldap
        ldap.remoteldap("1")
        Dim data As String = ldap.GetAdminData()
        ' The raw attribute value is saved before the change so the Finally block can write it
        ' back unchanged.
        Dim saved As String = ldap.getoneproperty(ldap.sLdapAdminUser, ldap.sLdapAttribute)
        ldap.sDN = ldap.sLdapAdminUser
        ' Keeps the admin data's first 39 characters, appends "000010", encrypts with seldap's own
        ' key and cuts the result to 64 characters. The eleventh user must then be refused.
        ldap.setldap(Left(New lorvilin.AesCrypto().EncryptASCII7(data.Substring(0, 39) & "000010", ldap.sKey), 64))
        Try
            Dim a = d.Admin()
            a.sUserID = "limittest" : a.sLastName = "Limit" : a.sMobile = "07700900124"
            Assert.Equal("ERROR Maximum User License Exceeded", a.adduser())
        Finally
            ldap.sDN = ldap.sLdapAdminUser
            ldap.setldap(saved)
        End Try
    End Sub

    <Fact>
    Public Sub DomainSettingsUseTheDomainNumberPrefix()
        Assert.Equal("OK", d.Admin().Init())
        ' getconfig("2") reads domain 2's prefixed settings, where the fixture appended
        ' 2PinLength=6. SwitchDomain("1") returns to the sample's value of 4.
        lorvilin.EnvironmentConfig.getconfig("2")
        Assert.Equal(6, lorvilin.EnvironmentConfig.iPinLength)
        lorvilin.EnvironmentConfig.SwitchDomain("1")
        Assert.Equal(4, lorvilin.EnvironmentConfig.iPinLength)
        Assert.True(lorvilin.EnvironmentConfig.bOneTimePreLoadAllowed)
    End Sub

    <Fact>
    Public Sub SeldapSlotsReadBackWhatWasWritten()
        Assert.Equal("OK", d.Admin().Init())
        Dim ldap As New lorvilin.seldap
        ldap.remoteldap("1")
        Dim dn = "cn=carol,cn=Users,dc=example,dc=local"
        ' Two slots of the second attribute are written with different final flags; each must read
        ' back through getonepropertymulti with the same slot and flag.
        Assert.Equal("OK", ldap.setonepropertymulti(dn, ldap.sLdapAttribute2, 5, "slot five", True))
        Assert.Equal("OK", ldap.setonepropertymulti(dn, ldap.sLdapAttribute2, 6, "slot six", False))
        ldap.getonepropertymulti(dn, ldap.sLdapAttribute2, 5, True)
        Assert.Equal("slot five", ldap.LDAPValue)
        ldap.getonepropertymulti(dn, ldap.sLdapAttribute2, 6, False)
        Assert.Equal("slot six", ldap.LDAPValue)
    End Sub

    <Fact>
    Public Sub EncryptionRoundTrips()
        Assert.Equal("OK", d.Admin().Init())
        Dim key = lorvilin.AppSettings.sKey
        Dim aes As New lorvilin.AesCrypto
        Dim record = "1000001234####0E0000000000000000000000000000000000000000000000"
        ' A plain record must come back unchanged through EncryptASCII7 and DecryptASCII7 under
        ' the master key.
        Assert.Equal(record, aes.DecryptASCII7(aes.EncryptASCII7(record, key), key))
        ' Non-ASCII text must survive the round trip through the string functions.
        Assert.Equal("päss wörd", aes.DecryptStrStr(aes.EncryptStrStr("päss wörd", key, True), key, True))
        Dim sc As New lorvilin.scrypt
        Assert.Equal("secret text", sc.Decrypt(sc.Encrypt("secret text", key), key))
        ' With some characters of the key changed, decryption must not give back the original
        ' text.
        Assert.NotEqual("secret text", aes.DecryptStrStr(aes.EncryptStrStr("secret text", key, True), key.Replace("A", "B").Replace("1", "2"), True))
    End Sub

    <Fact>
    Public Sub SoftTokenGivesEightDigitCodesWhenSetTo()
        ' HOTP rather than TOTP, counter 1, this 20-byte ASCII seed and eight digits; ComputeOtp
        ' must give 94287082.
        Dim token As New lorvilin.softtoken(Nothing) With {.bytSeed = Text.Encoding.ASCII.GetBytes("12345678901234567890"), .bTOTP = False, .iCount = 1, .b8DigitCode = True}
        Assert.Equal("94287082", token.ComputeOtp())
    End Sub
End Class
