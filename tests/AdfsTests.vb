Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>radius_service.exe (012) under mono-service on the LorviLinDirectory install, as RadiusTests starts it.</summary>
Public Class AdfsRadius
    Inherits LorviLinDirectory
    Implements IDisposable
    Public ReadOnly Port As Integer
    Public ReadOnly Key As String
    Private ReadOnly service As Process

    Public Sub New()
        File.AppendAllText(InstallDir & "/server.ini", "RealTimeChallenge=Enter the passcode sent to you" & vbCrLf)
        Dim env As New lorvilin.AppSettings
        env.getconfig(lorvilin.AppSettings.DebugType.Debug_none, InstallDir & "/")
        Key = lorvilin.AppSettings.sKey
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) : Port = CType(u.Client.LocalEndPoint, IPEndPoint).Port : End Using
        For Each k In {"security server|<value name=""InstallDir"" type=""string"">" & InstallDir & "/</value>",
                       "radius server|<value name=""port"" type=""int"">" & Port & "</value><value name=""loopbackonly"" type=""int"">1</value>"}
            Directory.CreateDirectory(InstallDir & "/reg/LocalMachine/software/lorvilin/" & k.Split("|"c)(0))
            File.WriteAllText(InstallDir & "/reg/LocalMachine/software/lorvilin/" & k.Split("|"c)(0) & "/values.xml", "<values>" & k.Split("|"c)(1) & "</values>")
        Next
        Dim psi As New ProcessStartInfo("mono-service", $"--debug -l:{InstallDir}/lock -d:{AppDomain.CurrentDomain.BaseDirectory} radius_service.exe") With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = InstallDir & "/reg"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        service = Process.Start(psi)
        For i = 1 To 100   ' until the listener holds the port
            If File.ReadAllText("/proc/net/udp").Contains(":" & Port.ToString("X4") & " ") Then Exit For
            Threading.Thread.Sleep(200)
        Next
    End Sub

    ''' <summary>The NAS client file for the adapter's requests (from 127.0.0.1): secret testing123, NOPIN/USEPIN, KEY=VALUE lines.</summary>
    Public Sub Nas(pin As String, ParamArray lines() As String)
        Directory.CreateDirectory(DataDir & "/RADIUS/NAS")
        File.WriteAllText(DataDir & "/RADIUS/NAS/127.0.0.1", New lorvilin.scrypt().Encrypt("testing123" & vbCrLf & pin & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf, Key))
    End Sub

    ''' <summary>Writes alice's encrypted user record (LdapAttribute carLicense) into the directory.</summary>
    Public Sub Seed(plain As String)
        Dim psi As New ProcessStartInfo("ldapmodify", $"-x -H ldap://127.0.0.1:{LdapPort}/ -D CN=Administrator,CN=Users,DC=example,DC=local -w AdminPass1") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            p.StandardInput.Write($"dn: CN=alice,CN=Users,DC=example,DC=local{vbLf}changetype: modify{vbLf}replace: carLicense{vbLf}carLicense: {New lorvilin.AesCrypto().EncryptASCII7(plain, Key)}{vbLf}")
            p.StandardInput.Close() : p.StandardOutput.ReadToEnd() : p.WaitForExit()
        End Using
    End Sub

    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        service.Kill()
        MyBase.Dispose()
    End Sub
End Class

''' <summary>The AD FS adapter (006) as the example host drives it (stubs/adfs/host: pipeline load, begin with the user's
''' claim, each form posted back with the passcode typed), against radius_service.exe on 127.0.0.1.</summary>
Public Class AdfsTests
    Implements IClassFixture(Of AdfsRadius)
    Private ReadOnly s As AdfsRadius
    Private ReadOnly windir As String
    Private Const Strings = "ADFSString1=Enter your PIN and passcode" & vbCrLf & "ADFSString2=Access denied" & vbCrLf & "ADFSString3=Try again" & vbCrLf & "ADFSString4=Continue"
    Private Const Otp = "claim http://schemas.microsoft.com/ws/2008/06/identity/claims/authenticationmethod = http://schemas.microsoft.com/ws/2012/12/authmethod/otp"

    Public Sub New(radius As AdfsRadius)
        s = radius
        windir = s.InstallDir & "/windir"
        Directory.CreateDirectory(windir)
        s.Seed("101234####0009000111111222222333333")
        s.Nas("NOPIN")
    End Sub

    ''' <summary>SharedSecret256_n as 006 reads it: the NAS secret under the key its own pipeline load derives.</summary>
    Private Function Secret(plain As String) As String
        Dim adapter As New LorviLin.LorviLinAuthenticationAdapter
        adapter.OnAuthenticationPipelineLoad(Nothing)
        Return New lorvilin.SkinnyAes(True, "UTF-8").EncryptStrStr(plain, CStr(Field(adapter, "sKey")), True)
    End Function

    Private Function Server(n As Integer, port As Integer, Optional secret As String = "testing123") As String
        Return $"SecurityServer{n}=127.0.0.1{vbCrLf}RadiusPort{n}={port}{vbCrLf}SharedSecret256_{n}={Me.Secret(secret)}{vbCrLf}"
    End Function

    ''' <summary>Writes %windir%\seiis.ini and signs alice in through the example host, typing a passcode at each passcode box.</summary>
    Private Function SignIn(ini As String, ParamArray passcodes() As Func(Of String)) As String
        File.WriteAllText(windir & "/seiis.ini", "[seiis]" & vbCrLf & "ServerTimeout=1" & vbCrLf & Strings & vbCrLf & ini & vbCrLf)
        Dim repo = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(repo, "Security.sln")) : repo = Path.GetDirectoryName(repo.TrimEnd("/"c)) : Loop
        Dim psi As New ProcessStartInfo("mono", repo & "/stubs/adfs/host/bin/Debug/adfshost.exe alice") With
            {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("windir") = windir
        Dim out As New Text.StringBuilder, n = 0
        Using p = Process.Start(psi)
            Dim line = p.StandardOutput.ReadLine()
            Do Until line Is Nothing
                out.AppendLine(line)
                If line.Contains("name=""passcode""") Then p.StandardInput.WriteLine(passcodes(n)()) : p.StandardInput.Flush() : n += 1
                line = p.StandardOutput.ReadLine()
            Loop
        End Using
        Return out.ToString().Trim()
    End Function

    ''' <summary>alice's passcodes as the server keeps them now (her record after status, PIN and counters).</summary>
    Private Function Passcodes() As String
        Dim psi As New ProcessStartInfo("ldapsearch", $"-x -LLL -o ldif-wrap=no -H ldap://127.0.0.1:{LorviLinDirectory.LdapPort}/ -b DC=example,DC=local (cn=alice) carLicense") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            Return Mid(New lorvilin.AesCrypto().DecryptASCII7(Text.RegularExpressions.Regex.Match(p.StandardOutput.ReadToEnd(), "carLicense: (\S+)").Groups(1).Value, s.Key), 18)
        End Using
    End Function

    <Fact>
    Public Sub PasscodeFormThenARightPasscodeGivesTheOtpClaim()
        ' Begin's request without a passcode is refused as a failed try, which uses up alice's first passcode.
        Dim out = SignIn(Server(1, s.Port), Function() Left(Passcodes(), 6))
        Assert.Contains("Enter Your 6 Digit Passcode&nbsp; <input id=""passcode""", out)
        Assert.EndsWith(Otp, out)
    End Sub

    <Fact>
    Public Sub AWrongPasscodeGivesTheDeniedPage()
        Dim out = SignIn(Server(1, s.Port), Function() "999999")
        Assert.EndsWith("<p>Access denied<br>Try again</p>", out)
        Assert.DoesNotContain("claim", out)
    End Sub

    <Fact>
    Public Sub PushApprovedSignsInWithoutAPasscode()
        s.Nas("NOPIN", "GROUPTOTRUST=Security Users")   ' the server accepts begin's request
        Dim out = SignIn(Server(1, s.Port))
        Assert.Contains("<p>Passcode OK<br>", out)
        Assert.Matches("name=""authsessionid"" value=""[0-9a-f]{32}""", out)
        Assert.EndsWith(Otp, out)
    End Sub

    <Fact>
    Public Sub PinFormThenTheRealTimeChallengeIsAnsweredWithItsState()
        s.Nas("USEPIN")
        s.Seed("101234####0009000R######00000000000")
        Dim out = SignIn("ADFSPIN=True" & vbCrLf & Server(1, s.Port), Function() "1234", Function() Mid(Passcodes(), 2, 6))
        Assert.Contains("Enter your PIN and passcode&nbsp; <input id=""passcode""", out)
        Assert.Contains("Enter the passcode sent to you&nbsp; <input id=""passcode""", out)
        Assert.Matches("name=""state"" value=""SE[^""]+""", out)
        Assert.EndsWith(Otp, out)
    End Sub

    <Fact>
    Public Sub SecondServerIsUsedWhenTheFirstTimesOutAndAnErrorPageShowsWhenBothDo()
        Dim down As Integer
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) : down = CType(u.Client.LocalEndPoint, IPEndPoint).Port : End Using
        Dim out = SignIn(Server(1, down) & Server(2, s.Port), Function() Left(Passcodes(), 6))
        Assert.EndsWith(Otp, out)
        out = SignIn(Server(1, down) & Server(2, down))
        Assert.EndsWith("<p>security server 127.0.0.1 responded with error message ERR,Connection Timed Out<br>Try again</p>", out)
    End Sub

    <Fact>
    Public Sub AWrongSharedSecretAndAHostErrorGiveErrorPages()
        Dim out = SignIn(Server(1, s.Port, "not-the-secret"))
        Assert.Contains("responded with error message ERR, Shared Secret Does Not Match The Server", out)
        Dim adapter As New LorviLin.LorviLinAuthenticationAdapter
        Dim page = adapter.OnError(Nothing, New Microsoft.IdentityServer.Web.Authentication.External.ExternalAuthenticationException("The sign-in timed out"))
        Assert.Contains("<p>The sign-in timed out<br>", CType(page, Microsoft.IdentityServer.Web.Authentication.External.IAdapterPresentationForm).GetFormHtml(1033))
    End Sub
End Class
