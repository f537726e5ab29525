Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' enrol.exe (enrol): the soft-token phone app's requests (OneswipeOnline= / OneswipeNfc=), each a CGI run on a
''' copy of the sample install, for users the admin API manages, signed as the app signs them.
''' </summary>
Public Class EnrolTests
    Implements IClassFixture(Of LorviLinDirectory)

    Private ReadOnly dir As LorviLinDirectory
    Private ReadOnly exe As String
    Private ReadOnly work As String

    Public Sub New(fixture As LorviLinDirectory)
        dir = fixture
        Dim root = RepoRoot()
        exe = Path.Combine(root, "install/secenrol/enrol.exe")
        work = Path.Combine(dir.InstallDir, "secenrol")
        Directory.CreateDirectory(work)
    End Sub

    Private Function Run(query As String) As String
        Return RunCgi(exe, work, query)
    End Function

    Private Function Ldap(dn As String) As lorvilin.seldap
        Return Field(dir.List(dn), "seldap")
    End Function

    ''' <summary>The query with SIGNATURE appended, as CheckSignature computes it from the seed.</summary>
    Private Shared Function Signed(query As String, seed As Byte(), Optional seed32 As String = "") As String
        Dim params = query.Substring(query.IndexOf("&") + 1) & lorvilin.softtoken.GenerateSeedHash(seed, seed32, 83, 73) & lorvilin.softtoken.GenerateSeedHash(seed, seed32, 71, 78)
        Dim hash = Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(params))
        Return query & "&SIGNATURE=" & lorvilin.byteutils.ByteArrayToHexString(hash)
    End Function

    ''' <summary>
    ''' What the browser enrolment (a page this suite does not hold) leaves for the app: the administrator sets the user
    ''' to soft-token enrolment, the enrolment page gives a new seed, whose root is kept in the enrolment slot. The app completes the
    ''' seed with 20 bits of its own and sends them after its current passcode as the check code.
    ''' </summary>
    Private Function StartEnrolment(user As String, ByRef dn As String, ByRef fullSeed As Byte(), ByRef checkCode As String) As String
        dn = dir.NewUser(user)
        Dim a = dir.List(dn)
        a.Mode = lorvilin.admin.eMode.SOFTTOKEN
        a.sEmail = user & "@example.local"
        Assert.StartsWith("OK", a.edituser())
        Dim url = New lorvilin.softtoken(New lorvilin.EnvironmentConfig).CreateSeedURL(user, "")
        Dim seedRoot = lorvilin.softtoken.GetSeedFromSoftTokenURL(url)
        Dim l = Ldap(dn)
        l.setonepropertymulti(dn, l.sLdapAttribute2, CShort(enrol.Module1.Register.ComEnrolmentSeed), seedRoot, True)

        Dim secommon As New lorvilin.secommon(Nothing)
        Dim ext As Byte() = {&H5, &HA7, &H3C}
        fullSeed = secommon.Base32Decode(seedRoot)
        ReDim Preserve fullSeed(9)
        fullSeed(7) = fullSeed(7) And 240 Or ext(0)
        fullSeed(8) = ext(1) : fullSeed(9) = ext(2)
        Dim pass = CInt(New lorvilin.softtoken(Nothing) With {.bytSeed = fullSeed}.ComputeOtp())
        checkCode = secommon.Base32Encode({CByte(pass >> 12), CByte((pass >> 4) And 255), CByte(((pass And 15) << 4) Or ext(0)), ext(1), ext(2)})
        Return url
    End Function

    Private Shared Function EnrolQuery(user As String, url As String, checkCode As String) As String
        Return "OneswipeOnline=8000&ACTION=ENROL&USERID=" & user & "&SOFTTOKENURL=" & lorvilin.softtoken.SoftTokenUrlEncode(url) & "&CHECKCODE=" & checkCode
    End Function

    ''' <summary>A user whose app has enrolled (ENROL through enrol.exe); returns the seed app and server share.</summary>
    Private Function Enrolled(user As String, ByRef dn As String) As Byte()
        Dim seed As Byte() = Nothing, code As String = Nothing
        Dim url = StartEnrolment(user, dn, seed, code)
        Dim full32 = lorvilin.softtoken.GetFullSeed(lorvilin.softtoken.GetSeedFromSoftTokenURL(url), code)
        Assert.Contains("RESULT:OK", Run(Signed(EnrolQuery(user, url, code), Nothing, full32)))
        Assert.StartsWith("S", dir.Record(dn).Substring(17))
        Return seed
    End Function

    ''' <summary>A user whose app has enrolled and registered an Android phone for push logins.</summary>
    Private Function Registered(user As String, ByRef dn As String) As Byte()
        Dim seed = Enrolled(user, dn)
        Assert.Contains("RESULT:OK", Run(Signed("OneswipeOnline=8000&ACTION=REGISTER&USERID=" & user & "&PLATFORM=ANDROID:9&DATA=push-" & user, seed)))
        Return seed
    End Function

    ''' <summary>A login that waits for the phone: admin's PushInit, as the login checks start it, from a remote address.</summary>
    Private Sub PushLogin(dn As String, Optional remote As String = "")
        Dim auth As New lorvilin.Authenticator(New lorvilin.EnvironmentConfig) With {.seldap = Ldap(dn), .UserDn = dn, .sRemoteID = remote}
        auth.seldap.sDN = dn
        Assert.True(auth.PushInit(dir.Record(dn).Substring(17)))
    End Sub

    <Fact>
    Public Sub Enrol_StoresTheAppsSeedAndRefusesABadSignature()
        Dim dn As String = Nothing, seed As Byte() = Nothing, code As String = Nothing
        Dim url = StartEnrolment("enr1", dn, seed, code)
        Dim full32 = lorvilin.softtoken.GetFullSeed(lorvilin.softtoken.GetSeedFromSoftTokenURL(url), code)

        Assert.Contains("RESULT:ERR Bad request", Run(Signed(EnrolQuery("enr1", url, code), Nothing, "AAAAAAAAAAAAAAAA")))
        Assert.Contains("RESULT:OK", Run(Signed(EnrolQuery("enr1", url, code), Nothing, full32)))

        Dim tok As New lorvilin.softtoken(Nothing) With {.sPasscodes = dir.Record(dn).Substring(17)}
        tok.GetInfo()
        Assert.Equal(seed, tok.bytSeed)
    End Sub

    <Fact>
    Public Sub Register_StoresThePushTokenAndSendsTheAppsMissingResources()
        Dim dn As String = Nothing
        Dim seed = Enrolled("enr2", dn)
        ' The app holds an up-to-date strings.txt and a file the server no longer has.
        Dim hash = lorvilin.byteutils.ByteArrayToHexString(Security.Cryptography.SHA256.Create().ComputeHash(File.ReadAllBytes(dir.DataDir & "/PUSH/Android/strings.txt")))
        Dim reply = Run(Signed("OneswipeOnline=8000&ACTION=REGISTER&USERID=enr2&PLATFORM=ANDROID:9&DATA=push-token-1&NFC=1&HASHES=strings.txt:" & hash & ",old.png:00", seed))
        Assert.Contains("RESULT:OK", reply)
        Assert.Contains("RESOURCE:app_strings.txt%3a", reply)
        Assert.DoesNotContain("RESOURCE:strings.txt", reply)
        Assert.Contains("RESOURCE:old.png%3aDELETE", reply)
        Assert.Contains("_nfc_sample.png%3a", reply)
        Assert.Equal("push-token-1", Ldap(dn).getpushdata(dn, False))
        ' A token holding the directory's separator (OpenLDAP: ",") reads back whole.
        Assert.Contains("RESULT:OK", Run(Signed("OneswipeOnline=8000&ACTION=REGISTER&USERID=enr2&PLATFORM=ANDROID:9&DATA=push,token-2&NFC=1", seed)))
        Assert.Equal("push,token-2", Ldap(dn).getpushdata(dn, False))
        Assert.Equal("Android", dir.List(dn).sOneSwipePushType)
    End Sub

    <Fact>
    Public Sub GetPending_ShowsAPendingPushLoginAndOtherwiseNone()
        Dim dn As String = Nothing
        Dim seed = Registered("enr3", dn)
        Dim query = Signed("OneswipeOnline=8000&ACTION=GETPENDING&USERID=enr3", seed)
        Assert.Contains("MESSAGE:No+pending+authentications", Run(query))

        PushLogin(dn, "10.1.2.3")
        Dim reply = Run(query)
        Assert.Matches("CHALLENGE:[0-9A-F]{32}", reply)
        Assert.Contains("login+attempt+from+10.1.2.3", reply)
    End Sub

    <Fact>
    Public Sub AcceptAndDeny_AnswerThePendingPushLogin()
        Dim dn As String = Nothing
        Dim seed = Registered("enr4", dn)
        PushLogin(dn)
        Dim challenge = Text.RegularExpressions.Regex.Match(Run(Signed("OneswipeOnline=8000&ACTION=GETPENDING&USERID=enr4", seed)), "CHALLENGE:(\w+)").Groups(1).Value

        Assert.Contains("RESULT:OK", Run(Signed("OneswipeOnline=8000&ACTION=ACCEPT&USERID=enr4&CHALLENGE=" & challenge & "&CHALLENGERESPONSE=S1%20H1", seed)))
        Dim l = Ldap(dn)
        l.getonepropertymulti(dn, l.sLdapAttribute2, 12, True)
        Assert.Equal("S1 H1", l.LDAPValue)

        Run(Signed("OneswipeOnline=8000&ACTION=DENY&USERID=enr4&CHALLENGE=" & challenge, seed))
        l.getonepropertymulti(dn, l.sLdapAttribute2, 12, True)
        Assert.Equal("DENY", l.LDAPValue)
    End Sub

    <Fact>
    Public Sub Nfc_FillsTheAppsTemplateFromTheEncryptedData()
        Dim dn As String = Nothing
        Dim seed = Enrolled("enr5", dn)
        Dim iv = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim aes As New lorvilin.AesCrypto
        aes.SetIV256(iv)
        Dim key = lorvilin.byteutils.ByteArrayToHexString(Security.Cryptography.SHA256.Create().ComputeHash(seed))
        Dim nfc = Function(content As String) Run(Signed("OneswipeNfc=9000&USERID=enr5&DATA=" & lorvilin.byteutils.ByteArrayToHexString(iv.Concat(aes.EncryptBinInBinOut(Encoding.UTF8.GetBytes(content), key)).ToArray()), seed))

        Dim page = nfc("A=sample&P=pw1&p1=123456&p2=654321")
        Assert.Contains("Content-Type: text/html", page)
        Assert.Contains("value=""enr5""", page)
        Assert.Contains("value=""pw1""", page)
        Assert.Contains("value=""123456""", page)
        ' An application the control file does not name gets the error page.
        page = nfc("A=other&P=pw1")
        Assert.StartsWith("Content-Type: text/html", page)
        Assert.Contains("Application other not found", page)
    End Sub

    <Fact>
    Public Sub Debug_KeepsTheAppsTextInItsOwnFile()
        ' The program's c:\DEBUG folder is, under Mono, "c:/DEBUG" in its working directory.
        Directory.CreateDirectory(work & "/c:/DEBUG")
        Run("OneswipeOnline=8000&ACTION=DEBUG&USERID=enr6&DATA=app-log-line")
        Assert.Contains("app-log-line", File.ReadAllText(work & "/c:/DEBUG/softtokenapp_enr6.txt"))
    End Sub

    <Fact>
    Public Sub RequestsSignedWithAnotherSeedGetNothing()
        Dim dn As String = Nothing, seed As Byte() = Nothing, code As String = Nothing
        Dim url = StartEnrolment("enr7", dn, seed, code)
        ' An enrolment URL whose seed is not the one the user was given is refused.
        Dim otherUrl = url.Replace(lorvilin.softtoken.GetSeedFromSoftTokenURL(url), "AAAAAAAAAAAAA")
        Assert.Contains("RESULT:ERR Bad request", Run(Signed(EnrolQuery("enr7", otherUrl, code), Nothing, lorvilin.softtoken.GetFullSeed("AAAAAAAAAAAAA", code))))

        Registered("enr8", dn)
        PushLogin(dn)
        Dim reply = Run(Signed("OneswipeOnline=8000&ACTION=GETPENDING&USERID=enr8", seed)) ' enr7's seed
        Assert.DoesNotContain("CHALLENGE:", reply)
        Assert.Contains("MESSAGE:" & vbCrLf, reply)
        ' A request with no signature at all gets nothing either.
        Assert.DoesNotContain("CHALLENGE:", Run("OneswipeOnline=8000&ACTION=GETPENDING&USERID=enr8"))
    End Sub

End Class
