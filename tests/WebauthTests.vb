Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The directory and install copy of LorviLinDirectory, radius_service.exe run on it by mono-service (a
''' registry of its own, a NAS client file for 127.0.0.1 with secret testing123) and a windir holding the sample
''' seiis.ini/seiis.db pointed at that service.</summary>
Public Class WebauthRadius
    Inherits LorviLinDirectory
    Implements IDisposable

    ''' <summary>
    ''' Repository root, under which the built webauth.exe, the sample windir files and the RADIUS
    ''' build output are found.
    ''' </summary>
    Public ReadOnly Root As String
    Public ReadOnly Windir As String = InstallDir & "/windir"
    Public ReadOnly Exe As String
    ''' <summary>
    ''' A loopback UDP port that was free at construction, given both to the service's registry
    ''' values and to RadiusPort1.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' The shared sKey left by getconfig. It encrypts the NAS file and the user data, and UserData
    ''' decrypts with it.
    ''' </summary>
    Public ReadOnly Key As String
    Private ReadOnly service As Process

    Public Sub New()
        Root = RepoRoot()
        Exe = Root & "/install/LorviLinAuth/webauth.exe"
        Directory.CreateDirectory(Windir)
        File.Copy(Root & "/install/windir/seiis.db", Windir & "/seiis.db", True)
        Dim env As New lorvilin.AppSettings
        env.getconfig(lorvilin.AppSettings.DebugType.Debug_none, InstallDir & "/")
        Key = lorvilin.AppSettings.sKey
        Nas("testing123")
        ' Binding port 0 lets the system pick a free port, which is read back and then released
        ' for the service.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) : Port = CType(u.Client.LocalEndPoint, IPEndPoint).Port : End Using
        ' Each entry is "registry key|values.xml content", written under the file-backed registry
        ' that MONO_REGISTRY_PATH gives the service.
        For Each k In {"security server|<value name=""InstallDir"" type=""string"">" & InstallDir & "/</value>",
                       "radius server|<value name=""port"" type=""int"">" & Port & "</value><value name=""loopbackonly"" type=""int"">1</value>"}
            Dim d = InstallDir & "-reg/LocalMachine/software/lorvilin/" & k.Split("|"c)(0)
            Directory.CreateDirectory(d)
            File.WriteAllText(d & "/values.xml", "<values>" & k.Split("|"c)(1) & "</values>")
        Next
        ' --no-daemon keeps the service in the started process, so Kill stops it. Its lock file
        ' goes in the folder that Dispose deletes.
        Dim psi As New ProcessStartInfo("mono-service", $"--no-daemon -l:{InstallDir}-reg/lock -d:{Root}/radius/src/bin/Debug radius_service.exe") With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = InstallDir & "-reg"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        service = Process.Start(psi)
        ' Binding Port succeeds only while nothing holds it, so the loop waits and retries; a
        ' SocketException means the service has it. After 100 passes, about 20 s, the constructor
        ' goes on anyway.
        For i = 1 To 100   ' until the listener holds the port
            Try
                Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, Port)) : End Using
                Threading.Thread.Sleep(200)
            Catch ex As SocketException
                Exit For
            End Try
        Next
    End Sub

    ''' <summary>The RADIUS server's client file for 127.0.0.1 (as admin.exe writes it): secret, USEPIN.</summary>
    Public Sub Nas(secret As String)
        ' Named after the client address, the file holds the secret and USEPIN on CRLF lines,
        ' encrypted with Key.
        Directory.CreateDirectory(DataDir & "/RADIUS/NAS")
        File.WriteAllText(DataDir & "/RADIUS/NAS/127.0.0.1", New lorvilin.scrypt().Encrypt(secret & vbCrLf & "USEPIN" & vbCrLf, Key))
    End Sub

    ''' <summary>alice managed: enabled, PIN 1234, these passcodes (or "R" + blanks: real-time code by SMS).</summary>
    Public Sub Manage(passcodes As String)
        Dim p As New ProcessStartInfo("ldapmodify", $"-x -H ldap://127.0.0.1:{LdapPort}/ -D CN=Administrator,CN=Users,DC=example,DC=local -w AdminPass1") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using m = Process.Start(p)
            ' The attribute value is the fixed prefix plus the passcodes, encrypted with Key.
            m.StandardInput.Write($"dn: CN=alice,CN=Users,DC=example,DC=local{vbLf}changetype: modify{vbLf}replace: carLicense{vbLf}carLicense: {New lorvilin.AesCrypto().EncryptASCII7("101234####0009000" & passcodes, Key)}{vbLf}")
            m.StandardInput.Close()
            m.StandardOutput.ReadToEnd()
            m.WaitForExit()
        End Using
    End Sub

    Public Function UserData() As String
        ' ldif-wrap=no keeps the value on one line, so the \S+ capture gets all of it.
        Dim p As New ProcessStartInfo("ldapsearch", $"-x -LLL -o ldif-wrap=no -H ldap://127.0.0.1:{LdapPort}/ -b DC=example,DC=local (cn=alice) carLicense") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using m = Process.Start(p)
            Return New lorvilin.AesCrypto().DecryptASCII7(Regex.Match(m.StandardOutput.ReadToEnd(), "carLicense: (\S+)").Groups(1).Value, Key)
        End Using
    End Function

    ''' <summary>
    ''' The service is stopped before its registry folder, which holds the lock file, is deleted.
    ''' </summary>
    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        service.Kill()
        service.WaitForExit()
        Directory.Delete(InstallDir & "-reg", True)
        MyBase.Dispose()
    End Sub
End Class

''' <summary>webauth.exe's jobs, each a CGI run of the built program against the running RADIUS server.</summary>
Public Class WebauthTests
    Implements IClassFixture(Of WebauthRadius), IDisposable
    ''' <summary>
    ''' As an xUnit class fixture, one WebauthRadius is shared by every test here, while this class
    ''' is built anew for each test.
    ''' </summary>
    Private ReadOnly s As WebauthRadius
    Private ReadOnly baseIni As String
    Private Const Back = "http://127.0.0.1/app/page.aspx"

    ''' <summary>
    ''' Runs before each test and undoes what tests change: the environment, seiis.ini, the NAS
    ''' secret and the passcodes.
    ''' </summary>
    Public Sub New(fixture As WebauthRadius)
        s = fixture
        ' Child processes inherit these: windir points at the test seiis files, and HTTPS off
        ' means plain HTTP.
        Environment.SetEnvironmentVariable("windir", s.Windir)
        Environment.SetEnvironmentVariable("HTTPS", "off")
        baseIni = File.ReadAllText(s.Root & "/install/windir/seiis.ini")
        Ini()
        s.Nas("testing123")
        ' A reused code is denied (see the Basic test), so each test gets all three codes back.
        s.Manage("111111222222333333")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("windir", Nothing)
        Environment.SetEnvironmentVariable("HTTPS", Nothing)
    End Sub

    ''' <summary>seiis.ini: the sample's, pointed at the test service and templates, with these key=value changes.</summary>
    Private Sub Ini(ParamArray changes() As String)
        Dim text = baseIni
        ' The fixed changes go first, so a caller's key overrides them; for example,
        ' ServerTimeout=1 rewrites the line already set to 2.
        For Each c In {"WebTemplateDir=" & s.DataDir & "/WEBAUTHTEMPLATE", "RadiusPort1=" & s.Port, "ServerTimeout=2"}.Concat(changes)
            ' Replaces a whole "Key=..." line, and a key with no such line in the sample is not
            ' added. $$ keeps a $ from being read as a group reference.
            text = Regex.Replace(text, "(?m)^" & c.Split("="c)(0) & "=[^\r\n]*", c.Replace("$", "$$"))
        Next
        File.WriteAllText(s.Windir & "/seiis.ini", text)
    End Sub

    Private Function Login(body As String, Optional query As String = "") As String
        ' Posts body with the request cookie that the first page would have set.
        Return RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), query, body, "LorviLin4=userid=alice&ip=127.0.0.1&redirect=" & Back)
    End Function

    <Fact>
    Public Sub LoginPageKeepsTheRequestInACookieAndFillsTheUser()
        Dim page = RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "ip=127.0.0.1&userid=alice&redirect=" & Back)
        Assert.Contains("Set-cookie:LorviLin4=ip=127.0.0.1&userid=alice&redirect=" & Back & "; path=/;", page)
        Assert.Contains("name=""USERID"" value=""alice""", page)
    End Sub

    <Fact>
    Public Sub PinAndPasscodeAcceptedGiveTheLoginCookieAndTheWayBack()
        Dim page = Login("USERID=alice&PIN=1234&PASSCODEONLY=111111&CUSTOM1=c1")
        ' Five colon-separated fields, the last being 32 hex digits. The request cookie is cleared
        ' in the same reply.
        Assert.Matches("Set-cookie:LorviLin=alice:\d{6}:\d{8}:[^:;]+:[0-9A-F]{32}; path=/; HttpOnly;", page)
        Assert.Contains("Set-cookie: LorviLin4= ;", page)
        ' The success page lists the way back, its path, the user and CUSTOM1, each before <br>.
        Assert.Contains(Back & "<br>", page)
        Assert.Contains("/app/page.aspx<br>", page)
        Assert.Contains("alice<br>", page)
        Assert.Contains("c1<br>", page)
    End Sub

    <Fact>
    Public Sub RealTimeUserIsAskedForTheCodeAndLoggedInWithTheSession()
        ' The stored passcodes become R plus blanks, and the code itself is read back later
        ' through UserData.
        s.Manage("R#################")
        ' An empty passcode gets a page with hidden SESSION and ENCRYPTPIN fields for the second
        ' step.
        Dim page = Login("USERID=alice&PIN=1234&PASSCODEONLY=")
        Dim session = Regex.Match(page, "name=""SESSION"" value=""(SE[0-9A-F]+)""").Groups(1).Value
        Dim pin = Regex.Match(page, "name=""ENCRYPTPIN"" value=""([^""]+)""").Groups(1).Value
        Assert.NotEqual("", session)
        Assert.Contains("password<br>", page)
        ' The prefix is 17 characters and R is the 18th, so characters 19 to 24 are the six that
        ' follow R.
        Dim code = Mid(s.UserData(), 19, 6)
        ' The encrypted PIN is escaped so that characters such as + or & survive form decoding.
        page = Login("USERID=alice&SESSION=" & session & "&ENCRYPTPIN=" & Uri.EscapeDataString(pin) & "&PASSCODEONLY=" & code)
        Assert.Contains("Set-cookie:LorviLin=alice:", page)
        ' The PIN comes back although only its encrypted form was sent.
        Assert.Contains("1234<br>", page)
    End Sub

    <Fact>
    Public Sub WrongPasscodeIsDenied()
        Dim page = Login("USERID=alice&PIN=1234&PASSCODEONLY=999999")
        Assert.Contains("Access denied", page)
        Assert.DoesNotContain("LorviLin=", page)
    End Sub

    <Fact>
    Public Sub SecondServerIsAskedWhenTheFirstTimesOut()
        Dim dead As Integer
        ' Bound and released, so nothing listens here and a request can only time out.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) : dead = CType(u.Client.LocalEndPoint, IPEndPoint).Port : End Using
        Dim secret = Regex.Match(baseIni, "SharedSecret1=([^\r\n]*)").Groups(1).Value
        ' Server 2 is the real service, using the sample's first secret.
        Ini("ServerTimeout=1", "RadiusPort1=" & dead, "SecurityServer2=127.0.0.1", "RadiusPort2=" & s.Port, "SharedSecret2=" & secret)
        Assert.Contains("Set-cookie:LorviLin=alice:", Login("USERID=alice&PIN=1234&PASSCODEONLY=111111"))
        ' Starting again from baseIni drops the server 2 lines, and a fresh code keeps reuse out
        ' of the result.
        Ini("ServerTimeout=1", "RadiusPort1=" & dead)
        Assert.Contains("ERR,Connection Timed Out", Login("USERID=alice&PIN=1234&PASSCODEONLY=222222"))
    End Sub

    <Fact>
    Public Sub BasicAuthRelayAcceptsOrDeniesWithARetry()
        ' The password is the PIN followed by the passcode, for example 1234 + 111111.
        Dim basic = Function(pw As String) "redirect=" & Back & "&authbasic&auth=Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("alice:" & pw))
        Dim page = RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), basic("1234111111"))
        Assert.Contains("Set-cookie:LorviLin=alice:", page)
        Assert.Contains(Back & "<br>", page)
        ' The same passcode again is denied, but the reply still leads back to the page.
        page = RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), basic("1234111111"))
        Assert.Contains("Set-cookie:LorviLin4=AccessDenied;", page)
        Assert.Contains(Back & "<br>", page)
        Assert.Contains("Your Browser Must only Send", RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "authbasic&auth=Digest x"))
    End Sub

    <Fact>
    Public Sub LogoutClearsTheLoginCookie()
        Dim page = RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "action=logout")
        Assert.Contains("Set-cookie: LorviLin= ; path=/ ; expires=Fri, 1 Jan 1980", page)
        Assert.Contains("Logged out", page)
    End Sub

    <Fact>
    Public Sub PlainHttpIsRedirectedOrRefusedWhenNotAllowed()
        ' With HTTPS off, RedirectHttp True redirects and RedirectHttp False refuses.
        Ini("Allow_http=False", "RedirectHttp=True")
        Dim page = RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "ip=127.0.0.1&redirect=" & Back)
        Assert.Contains("Redirecting To HTTPS", page)
        Assert.Contains("<a href=""" & Back & """>", page)
        Ini("Allow_http=False", "RedirectHttp=False")
        Assert.Contains("You must only connect via https", RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "ip=127.0.0.1&redirect=" & Back))
        Environment.SetEnvironmentVariable("HTTPS", "on")
        Assert.Contains("name=""USERID""", RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "ip=127.0.0.1&redirect=" & Back))
    End Sub

    <Fact>
    Public Sub TemplateFolderComesFromDirButNotFromOutside()
        ' OTHERAUTH sits beside the configured WEBAUTHTEMPLATE folder under DataDir.
        Directory.CreateDirectory(s.DataDir & "/OTHERAUTH")
        File.WriteAllText(s.DataDir & "/OTHERAUTH/auth.htm", "other login")
        File.WriteAllText(s.DataDir & "/OTHERAUTH/passcodeok.htm", "other ok $USERID$")
        Assert.Contains("other login", RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "ip=1&dir=OTHERAUTH&redirect=" & Back))
        ' A dir with a parent-folder step is ignored, and the default form comes back.
        Assert.Contains("name=""USERID""", RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "ip=1&dir=../data/OTHERAUTH&redirect=" & Back))
        ' dir travels in the request cookie, so success uses OTHERAUTH's passcodeok.htm.
        Dim page = RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "", "USERID=alice&PIN=1234&PASSCODEONLY=111111", "LorviLin4=ip=1&dir=OTHERAUTH&redirect=" & Back)
        Assert.Contains("other ok alice", page)
    End Sub

    <Fact>
    Public Sub SecretOrKeyThatDoesNotMatchIsAnError()
        ' The next test's constructor restores testing123.
        s.Nas("another-secret")
        Assert.Contains("Shared Secret Does Not Match", Login("USERID=alice&PIN=1234&PASSCODEONLY=111111"))
        ' Finally restores seiis.db even if the assertion fails.
        File.Move(s.Windir & "/seiis.db", s.Windir & "/seiis.db.x")
        Try
            Assert.Contains("Failed to get IIS agent key", RunCgi(s.Exe, Path.GetDirectoryName(s.Exe), "ip=1&redirect=" & Back))
        Finally
            File.Move(s.Windir & "/seiis.db.x", s.Windir & "/seiis.db")
        End Try
    End Sub

    <Fact>
    Public Sub PinPasscodeFieldDomainsAndHostCheckShapeTheLogin()
        Dim page = Login("USERID=alice&PINPASSCODE=1234111111")
        Assert.Contains("Set-cookie:LorviLin=alice:", page)
        Assert.Contains("1234<br>", page)
        Assert.Contains("Set-cookie:LorviLin=alice%40example.local:", Login("USERID=alice&PIN=1234&PASSCODEONLY=222222&DOMAIN=example.local"))
        Ini("DefaultDomain=example.local", "SkipHostCheck=False")
        ' The unknown domain becomes the default, and with host checking on, the fourth cookie
        ' field is the client address.
        Assert.Matches("Set-cookie:LorviLin=alice%40example.local:\d{6}:\d{8}:127\.0\.0\.1:", Login("USERID=alice&PIN=1234&PASSCODEONLY=333333&DOMAIN=other"))
    End Sub

    <Fact>
    Public Sub BadInputIsDeniedWithoutAsking()
        ' A semicolon in the user id, a 65-character PIN and a 41-character CUSTOM3 are each
        ' denied.
        For Each body In {"USERID=al%3Bice&PIN=1234&PASSCODEONLY=111111", "USERID=alice&PIN=" & New String("1"c, 65) & "&PASSCODEONLY=111111",
                          "USERID=alice&PIN=1234&PASSCODEONLY=111111&CUSTOM3=" & New String("x"c, 41)}
            Assert.Contains("Access denied", Login(body))
        Next
        ' 111111 still works here, so none of the denied requests used it up.
        Assert.Contains("Set-cookie:LorviLin=alice:", Login("USERID=alice&PIN=1234&PASSCODEONLY=111111"))
    End Sub
End Class
