Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>admin.exe's jobs, each as a CGI run on a copy of the sample install (LorviLinDirectory), logged in as a full admin.</summary>
Public Class AdminTests
    Implements IClassFixture(Of LorviLinDirectory)

    Private ReadOnly dir As LorviLinDirectory
    Private ReadOnly exe As String
    Private ReadOnly work As String
    Private Shared loggedIn As String

    Public Sub New(fixture As LorviLinDirectory)
        dir = fixture
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "Security.sln"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        exe = Path.Combine(root, "install/secadmin/admin.exe")
        work = Path.Combine(dir.InstallDir, "secadmin")
        Directory.CreateDirectory(work)
        ' The portal's two-step login checks the PIN first, then asks for the passcode.
        If Not File.ReadAllText(dir.InstallDir & "/server.ini").Contains("RealTimePINFirst=True") Then File.AppendAllText(dir.InstallDir & "/server.ini", "RealTimePINFirst=True" & vbCrLf)
    End Sub

    Private Function Run(query As String, Optional body As String = "", Optional cookie As String = "") As String
        Return RunCgi(exe, work, query, body, cookie)
    End Function

    ''' <summary>A managed user with the PIN 1234, a static passcode and the given admin role.</summary>
    Private Sub AdminUser(id As String, role As lorvilin.admin.eAdmin)
        If dir.Admin().GetDn(id).StartsWith("ERR") Then dir.NewUser(id)
        Assert.StartsWith("OK", dir.Edit(dir.Admin().GetDn(id), Sub(a)
                                                                     a.Mode = lorvilin.admin.eMode.STATICPW
                                                                     a.sPassword = "Static1234"
                                                                     a.Admin = role
                                                                 End Sub))
    End Sub

    Private Shared Function CookieOf(page As String, name As String) As String
        Return Regex.Match(page, "Set-cookie: " & name & "=([^;]*);").Groups(1).Value
    End Function

    ''' <summary>User ID, then PIN (answered by the real-time challenge), then the passcode with the session key.</summary>
    Private Function LogIn(id As String, passcode As String) As String
        Assert.Contains("name=""PASSWORD""", Run("", "userid=" & id & "&step=1"))
        Dim challenge = Run("", "userid=" & id & "&PASSWORD=1234")
        Dim key = Regex.Match(challenge, "name=""SESSION"" value=""([^""]+)""").Groups(1).Value
        Assert.NotEqual("", key)
        Return Run("", "userid=" & id & "&SESSION=" & key & "&PASSCODE=" & passcode)
    End Function

    ''' <summary>Logs in as a full admin once; returns the cookie header and sets the nonce to send.</summary>
    Private Function Session(ByRef nonce As String) As String
        If loggedIn Is Nothing Then
            AdminUser("adm1", lorvilin.admin.eAdmin.FULL)
            Dim page = LogIn("adm1", "Static1234")
            loggedIn = "LorviLinAdmin=" & CookieOf(page, "LorviLinAdmin") & "; LorviLinNonce=" & CookieOf(page, "LorviLinNonce")
        End If
        nonce = Regex.Match(loggedIn, "LorviLinNonce=(\w*)").Groups(1).Value
        Return loggedIn
    End Function

    ''' <summary>A logged-in request: the action and its fields, the nonce added.</summary>
    Private Function Page(query As String, Optional body As String = "") As String
        Dim nonce As String = ""
        Dim cookie = Session(nonce)
        Return Run(query & "&senonce=" & nonce, body, cookie)
    End Function

    <Fact>
    Public Sub LoginPinThenPasscodeSetsSessionAndRedirectsByRole()
        AdminUser("adm2", lorvilin.admin.eAdmin.CONFIG)
        Dim page = LogIn("adm2", "Static1234")
        Assert.Contains("Set-cookie: LorviLinAdmin=adm2", page)
        Assert.Matches("Location: .*action=config&senonce=" & CookieOf(page, "LorviLinNonce"), page)
        Assert.Contains("Access Denied", LogIn("adm2", "Wrong9999"))
    End Sub

    <Fact>
    Public Sub Dashboard()
        Dim p = Page("action=DASHBOARD")
        Console.WriteLine(p)
    End Sub
End Class
