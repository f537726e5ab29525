Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>The AD FS adapter (LorviLinADFS) as the example host drives it (stubs/adfs/host: pipeline load, begin with the user's
''' claim, each form posted back with the passcode typed), against radius_service.exe on 127.0.0.1 (WebauthRadius).</summary>
Public Class AdfsTests
    Implements IClassFixture(Of WebauthRadius)
    Private ReadOnly s As WebauthRadius
    Private Const Strings = "ADFSString1=Enter your PIN and passcode" & vbCrLf & "ADFSString2=Access denied" & vbCrLf & "ADFSString3=Try again" & vbCrLf & "ADFSString4=Continue"
    Private Const Otp = "claim http://schemas.microsoft.com/ws/2008/06/identity/claims/authenticationmethod = http://schemas.microsoft.com/ws/2012/12/authmethod/otp"

    Public Sub New(radius As WebauthRadius)
        s = radius
        ' xUnit builds a new instance of this class for every test but shares the one
        ' WebauthRadius, so this call and Nas("NOPIN") put the server's state back before each
        ' test; PushApproved and PinForm rewrite the NAS file, and PinForm also calls Manage.
        s.Manage("111111222222333333")
        Nas("NOPIN")
    End Sub

    ''' <summary>The server's client file for the adapter (127.0.0.1): secret testing123, NOPIN/USEPIN, KEY=VALUE lines.</summary>
    Private Sub Nas(pin As String, ParamArray lines() As String)
        ' The lines are the secret, the PIN mode, then the extra lines, each ended by vbCrLf.
        ' Nas("NOPIN") with no lines therefore writes "testing123", "NOPIN" and one empty line
        ' before encryption under the server's key.
        File.WriteAllText(s.DataDir & "/RADIUS/NAS/127.0.0.1", New lorvilin.scrypt().Encrypt("testing123" & vbCrLf & pin & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf, s.Key))
    End Sub

    ''' <summary>SharedSecret256_n as LorviLinADFS reads it: the NAS secret under the key its own pipeline load derives.</summary>
    Private Function Secret(plain As String) As String
        ' The key is taken from the adapter's own field after its pipeline load, so the test
        ' encrypts with whatever key the adapter will later decrypt with.
        Dim adapter As New LorviLin.LorviLinAuthenticationAdapter
        adapter.OnAuthenticationPipelineLoad(Nothing)
        Return New lorvilin.SkinnyAes(True, "UTF-8").EncryptStrStr(plain, CStr(Field(adapter, "sKey")), True)
    End Function

    Private Function Server(n As Integer, port As Integer, Optional secret As String = "testing123") As String
        ' Me is needed because the parameter named secret hides the Secret function. Server(2,
        ' 1812) gives SecurityServer2, RadiusPort2=1812 and SharedSecret256_2 lines, and joining
        ' two calls lists both servers in order.
        Return $"SecurityServer{n}=127.0.0.1{vbCrLf}RadiusPort{n}={port}{vbCrLf}SharedSecret256_{n}={Me.Secret(secret)}{vbCrLf}"
    End Function

    ''' <summary>Writes %windir%\seiis.ini and signs alice in through the example host, typing a passcode at each passcode box.</summary>
    Private Function SignIn(ini As String, ParamArray passcodes() As Func(Of String)) As String
        ' The texts in Strings are the ones the assertions look for, such as "Access denied" and
        ' "Try again" on the denied page.
        File.WriteAllText(s.Windir & "/seiis.ini", "[seiis]" & vbCrLf & "ServerTimeout=1" & vbCrLf & Strings & vbCrLf & ini & vbCrLf)
        Dim psi As New ProcessStartInfo("mono", s.Root & "/stubs/adfs/host/bin/Debug/adfshost.exe alice") With
            {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' MONO_IOMAP lets the host's Windows-style paths, such as %windir%\seiis.ini, resolve to
        ' the files written here.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("windir") = s.Windir
        Dim out As New Text.StringBuilder, n = 0
        Using p = Process.Start(psi)
            ' ReadLine gives Nothing only when the host closes its output, so the loop collects
            ' the whole session.
            Dim line = p.StandardOutput.ReadLine()
            Do Until line Is Nothing
                out.AppendLine(line)
                ' Each passcode function runs only when its box appears, so Passcodes() reads the
                ' server's state at that moment, after earlier requests have used some passcodes.
                ' A box beyond the functions given raises IndexOutOfRangeException, which fails
                ' any test that expects no box.
                If line.Contains("name=""passcode""") Then p.StandardInput.WriteLine(passcodes(n)()) : p.StandardInput.Flush() : n += 1
                line = p.StandardOutput.ReadLine()
            Loop
        End Using
        ' Trim drops the final line break so that EndsWith checks the last printed line.
        Return out.ToString().Trim()
    End Function

    ''' <summary>alice's passcodes as the server keeps them now (her record after status, PIN and counters).</summary>
    Private Function Passcodes() As String
        ' Mid is 1-based, so starting at 18 skips the first 17 characters of the record.
        Return Mid(s.UserData(), 18)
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
        Nas("NOPIN", "GROUPTOTRUST=Security Users")   ' the server accepts begin's request
        Dim out = SignIn(Server(1, s.Port))
        Assert.Contains("<p>Passcode OK<br>", out)
        Assert.Matches("name=""authsessionid"" value=""[0-9a-f]{32}""", out)
        Assert.EndsWith(Otp, out)
    End Sub

    <Fact>
    Public Sub PinFormThenTheRealTimeChallengeIsAnsweredWithItsState()
        Nas("USEPIN")
        s.Manage("R######00000000000")
        File.AppendAllText(s.InstallDir & "/server.ini", vbCrLf & "RealTimeChallenge=Enter the passcode sent to you" & vbCrLf)
        ' Two boxes are expected: the first gets the PIN "1234", and the second gets six
        ' characters starting at the second character of her passcodes.
        Dim out = SignIn("ADFSPIN=True" & vbCrLf & Server(1, s.Port), Function() "1234", Function() Mid(Passcodes(), 2, 6))
        Assert.Contains("Enter your PIN and passcode&nbsp; <input id=""passcode""", out)
        Assert.Contains("Enter the passcode sent to you&nbsp; <input id=""passcode""", out)
        Assert.Matches("name=""state"" value=""SE[^""]+""", out)
        Assert.EndsWith(Otp, out)
    End Sub

    <Fact>
    Public Sub SecondServerIsUsedWhenTheFirstTimesOutAndAnErrorPageShowsWhenBothDo()
        Dim down As Integer
        ' Port 0 makes the system pick a free port, and closing the client leaves nothing
        ' listening there, so requests sent to it get no answer.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) : down = CType(u.Client.LocalEndPoint, IPEndPoint).Port : End Using
        Dim out = SignIn(Server(1, down) & Server(2, s.Port), Function() Left(Passcodes(), 6))
        Assert.EndsWith(Otp, out)
        ' No passcode functions are passed here, because with both servers silent no passcode box
        ' may appear.
        out = SignIn(Server(1, down) & Server(2, down))
        Assert.EndsWith("<p>security server 127.0.0.1 responded with error message ERR,Connection Timed Out<br>Try again</p>", out)
    End Sub

    <Fact>
    Public Sub AWrongSharedSecretAndAHostErrorGiveErrorPages()
        ' The NAS file holds testing123, so the adapter encrypts a different secret from the one
        ' the server expects.
        Dim out = SignIn(Server(1, s.Port, "not-the-secret"))
        Assert.Contains("responded with error message ERR, Shared Secret Does Not Match The Server", out)
        Dim adapter As New LorviLin.LorviLinAuthenticationAdapter
        ' OnError is called directly, without the host, and 1033 is the English (United States)
        ' locale ID.
        Dim page = adapter.OnError(Nothing, New Microsoft.IdentityServer.Web.Authentication.External.ExternalAuthenticationException("The sign-in timed out"))
        Assert.Contains("<p>The sign-in timed out<br>", CType(page, Microsoft.IdentityServer.Web.Authentication.External.IAdapterPresentationForm).GetFormHtml(1033))
    End Sub
End Class
