Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The SafeGuard tools' jobs through their programs' starts, on a SafeGuard stand-in store of their own
''' (stubs/safeguard) and the directory (stubs/ldap) with the sample install.
''' </summary>
Public Class SafeGuardToolsTests

    Private Const Store As String = "<safeguard><officer name='SO1' password='SO1Pass1'/>" &
        "<user name='alice' path='CN=alice,CN=Users,DC=example,DC=local'><computer name='PC1' path='CN=PC1' LastServerContact='2026-03-07T09:05:00'/>" &
        "<certificate id='c1' subject='CN=alice' issuer='CN=SO1' serial='7' password='old'/></user>" &
        "<user name='bob' path='CN=bob,CN=Users,DC=example,DC=local'><computer name='PC2' path='CN=PC2' LastServerContact='2026-11-30T17:45:00'/>" &
        "<computer name='PC3' path='CN=PC3' LastServerContact='2026-12-01T08:00:00'/></user></safeguard>"

    Private ReadOnly root As String = RepoRoot()
    Private ReadOnly storeFile As String = Path.GetTempFileName()
    Private ReadOnly install As String = Path.Combine(Path.GetTempPath(), "safeguard-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        File.WriteAllText(storeFile, Store)
    End Sub

    ''' <summary>Runs a program with the given input and environment; returns what it wrote.</summary>
    Private Function Run(exe As String, args As String, Optional input As String = "", Optional registry As String = "") As String
        Dim p As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        p.EnvironmentVariables("SAFEGUARD_STORE") = storeFile
        p.EnvironmentVariables("MONO_IOMAP") = "all"
        If registry <> "" Then p.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        Using proc = Process.Start(p)
            proc.StandardInput.Write(input)
            proc.StandardInput.Close()
            Dim s = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return s
        End Using
    End Function

    Private Function SetSophosPassword(ParamArray args As String()) As String
        Return Run("mono", """" & Path.Combine(root, "install/sophos/setsophospassword.exe") & """ " & String.Join(" ", args))
    End Function

    Private Function CertificatePassword() As String
        Return XDocument.Load(storeFile).Descendants("certificate").Single().@password
    End Function

    <Fact>
    Public Sub SetSophosPasswordReplacesTheUsersCertificate()
        Dim cn = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("alice"))
        Assert.Equal("OK", SetSophosPassword(cn, """new pw""", "SO1", """SO1Pass1"""))
        Assert.Equal("new pw", CertificatePassword())
        Assert.Equal("OK", SetSophosPassword(cn, "second", "SO1", "SO1Pass1", "DC=example"))
        Assert.Equal("second", CertificatePassword())
    End Sub

    <Fact>
    Public Sub SetSophosPasswordReplacesEveryCertificateAndGivesOneToAUserWithNone()
        Dim store = XDocument.Load(storeFile)
        store.Descendants("user").First().Add(New XElement("certificate", New XAttribute("id", "c2"), New XAttribute("password", "older")))
        store.Save(storeFile)
        Assert.Equal("OK", SetSophosPassword(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("alice")), "new", "SO1", "SO1Pass1"))
        Assert.Equal("new", CertificatePassword())
        Assert.Equal("OK", SetSophosPassword(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("bob")), "bobs", "SO1", "SO1Pass1"))
        Assert.Equal("bobs", XDocument.Load(storeFile).Descendants("user").Last().Element("certificate").@password)
    End Sub

    <Fact>
    Public Sub SetSophosPasswordWithTooFewArgumentsAnswersItsUsage()
        Assert.StartsWith("Error Usage: setsophospassword", SetSophosPassword("a", "b", "c"))
    End Sub

    <Fact>
    Public Sub SetSophosPasswordWithAWrongOfficerPasswordAnswersError()
        Dim cn = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("alice"))
        Assert.StartsWith("ERROR Security Office Authentication Failed", SetSophosPassword(cn, "x", "SO1", "wrong"))
        Assert.Equal("old", CertificatePassword())
    End Sub

    ''' <summary>Runs testlogin's Main (officer and password from the sample install) and returns its message box text.</summary>
    Private Function TestLogin() As String
        Dim shown As String = Nothing
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Modal Then
                                       shown = CStr(Field(f, "msgbox_text"))
                                       t.Stop()
                                       f.Close()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Environment.SetEnvironmentVariable("SAFEGUARD_STORE", storeFile)
        ConsoleApplication1.Module1.Main({})
        t.Dispose()
        Return shown
    End Function

    <Fact>
    Public Sub TestLoginShowsWhetherTheOfficerLogsIn()
        Assert.Equal("OK", TestLogin())
        File.WriteAllText(storeFile, Store.Replace("SO1Pass1", "other"))
        Assert.StartsWith("ERROR Security Office Authentication Failed", TestLogin())
    End Sub

    ''' <summary>
    ''' Runs updatelastsync on a copy of the sample install with its own registry (install/setup.sh), alice and
    ''' bob as day-code users (their token in LdapAttribute) in domains 1 and 2; gives their LdapAttribute2 records after the run
    ''' and puts the directory back.
    ''' </summary>
    Private Function UpdateLastSync(args As String, ByRef records As String, Optional ldapServer As String = "127.0.0.1") As String
        Directory.CreateDirectory(install & "/windir")
        For Each f In {"local.ini", "server.ini", "config.db", "setup.sh", "windir/seiis.ini"}
            File.Copy(Path.Combine(root, "install", f), Path.Combine(install, f), True)
        Next
        ' Domain 2 is a copy of domain 1 on the live directory; domain 1's server is ldapServer.
        Dim ini = Regex.Replace(File.ReadAllText(install & "/server.ini"), "(?m)^(Ldap[^\r\n]*)", "$1" & vbCrLf & "2$1")
        File.WriteAllText(install & "/server.ini", Regex.Replace(ini, "(?m)^(LdapServer1|LdapActiveServer)=[^\r\n]*", "$1=" & ldapServer))
        Run("sh", install & "/setup.sh", registry:=install & "/registry")
        Dim env As New lorvilin.AppSettings
        env.getconfig(lorvilin.AppSettings.DebugType.Debug_none, install)
        Dim token = New lorvilin.AesCrypto().EncryptASCII7(New String("0"c, 17) & "D" & New String("0"c, 46), lorvilin.AppSettings.sKey)
        Dim ldif = ""
        For Each u In {"alice", "bob"}
            ldif &= "dn: CN=" & u & ",CN=Users,DC=example,DC=local" & vbLf & "changetype: modify" & vbLf & "replace: carLicense" & vbLf & "carLicense: " & token & vbLf & "-" & vbLf & "replace: employeeType" & vbLf & vbLf
        Next
        Ldap("ldapmodify", ldif)
        Try
            Dim output = Run("mono", """" & Path.Combine(root, "updatelastsync/src/bin/Debug/updatelastsync.exe") & """ " & args, registry:=install & "/registry")
            records = Ldap("ldapsearch", "", "-LLL -b CN=Users,DC=example,DC=local (carLicense=*) employeeType")
            Return output
        Finally
            Ldap("ldapmodify", ldif.Replace("carLicense: " & token & vbLf, ""))
        End Try
    End Function

    Private Function Ldap(tool As String, input As String, Optional args As String = "") As String
        Return Run(tool, "-x -H ldap://127.0.0.1/ -D CN=Administrator,CN=Users,DC=example,DC=local -w AdminPass1 " & args, input)
    End Function

    <Fact>
    Public Sub UpdateLastSyncCopiesTheLastServerContactOfDayCodeUsers()
        Dim records As String = Nothing
        Assert.Equal("OK", UpdateLastSync("", records))
        Assert.Contains("dn: cn=alice,cn=Users,dc=example,dc=local" & vbLf & "employeeType: SE007032609050000000000,", records)
        File.WriteAllText(storeFile, Store.Replace("2026-03-07T09:05", "2026-12-24T23:59"))
        Assert.Equal("OK", UpdateLastSync("2 batch", records, "127.0.0.1:1"))
        Assert.Contains("employeeType: SE024122623590000000000,", records)
    End Sub

    <Fact>
    Public Sub UpdateLastSyncWarnsOfAUserWithTwoComputersAndTakesTheFirst()
        Dim records As String = Nothing
        Assert.Equal("OK", UpdateLastSync("", records))
        Assert.Contains("dn: cn=bob,cn=Users,dc=example,dc=local" & vbLf & "employeeType: SE030112617450000000000,", records)
        Assert.Contains(",Batch Server,Warning,bob,This user has 2 computers registered", File.ReadAllText(install & "/data/LOG/LOG"))
    End Sub

    <Fact>
    Public Sub UpdateLastSyncAnswersErrorWhenTheDirectoryDoesNotAnswer()
        Dim records As String = Nothing
        Assert.StartsWith("ERROR Connecting to Domain example.local Error getting data from LDAP Server 127.0.0.1:1 ", UpdateLastSync("", records, "127.0.0.1:1"))
    End Sub

End Class
