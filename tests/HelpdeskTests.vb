Imports System.IO
Imports Xunit

''' <summary>helpdesk.exe's jobs, each as a CGI run on a copy of the sample install, for users the admin API manages.</summary>
Public Class HelpdeskTests
    Implements IClassFixture(Of LorviLinDirectory)

    Private ReadOnly dir As LorviLinDirectory
    Private ReadOnly exe As String
    Private ReadOnly work As String

    Public Sub New(fixture As LorviLinDirectory)
        dir = fixture
        Dim root = RepoRoot()
        exe = Path.Combine(root, "install/sechelpdesk/helpdesk.exe")
        work = Path.Combine(dir.InstallDir, "sechelpdesk")
        Directory.CreateDirectory(work)
        ' Helpdesk_Tmpcode_Max=5 sets the top of the days list in the menu and the limit that
        ' DAYS=6 goes past.
        SetIni("Helpdesk_Enabled", "True") : SetIni("Helpdesk_Require_Passcode", "True") : SetIni("Helpdesk_Require_Password", "True")
        SetIni("Helpdesk_Allow_Mobile", "True") : SetIni("Helpdesk_Allow_Email", "True") : SetIni("Helpdesk_Tmpcode_Max", "5")
        SetIni("Helpdesk_Require_SecretQuestion", "False")
    End Sub

    ''' <summary>Sets a server.ini key of the install copy, as the portal's configuration pages do.</summary>
    Private Sub SetIni(key As String, value As String)
        Dim ini = dir.InstallDir & "/server.ini"
        ' Drops empty lines and every line for the key, then appends the new value. Repeated calls
        ' therefore leave one line per key. The prefix includes "=", so longer keys that share the
        ' start stay.
        Dim lines = File.ReadAllText(ini).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.StartsWith(key & "=")).ToList()
        lines.Add(key & "=" & value)
        File.WriteAllText(ini, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Unlike the mail tests' Run, the body comes first here; the query is passed by name.
    ''' </summary>
    Private Function Run(Optional body As String = "", Optional cookie As String = "", Optional query As String = "") As String
        Return RunCgi(exe, work, query, body, cookie)
    End Function

    ''' <summary>A managed user with a static passcode and the PIN 1234; returns its DN.</summary>
    Private Function StaticUser(id As String) As String
        Dim dn = dir.NewUser(id)
        ' STATICPW makes "Static1234" the passcode that Login sends.
        Assert.StartsWith("OK", dir.Edit(dn, Sub(a)
                                                 a.Mode = lorvilin.admin.eMode.STATICPW
                                                 a.sPassword = "Static1234"
                                             End Sub))
        Return dn
    End Function

    ''' <summary>Logs in with PIN and passcode and returns the session cookie the helpdesk set.</summary>
    Private Function Login(id As String, ByRef page As String) As String
        ' Step 2 posts the PIN and passcode together. The cookie value is read up to its first
        ' ";", and the method returns an empty result when no cookie was set.
        page = Run("userid=" & id & "&PASSWORD=1234&PASSCODE=Static1234&step=2")
        Dim m = Text.RegularExpressions.Regex.Match(page, "Set-cookie:LorviLinHelpDesk=([^;]*);")
        Return If(m.Success, "LorviLinHelpDesk=" & m.Groups(1).Value, "")
    End Function

    <Fact>
    Public Sub GetResourceServesFilesOfTheResourcesFolderOnly()
        File.WriteAllText(dir.DataDir & "/resources/logo.css", "body{}")
        Dim page = Run(query:="action=getresource&filepath=resources/logo.css")
        Assert.Contains("Content-Type: text/css", page)
        Assert.EndsWith("body{}", page)
        ' A path that leaves the resources folder gets a 404 status.
        Assert.StartsWith("Status: 404", Run(query:="action=getresource&filepath=../server.ini"))
    End Sub

    <Fact>
    Public Sub StepOneAsksForPinAndPasscode()
        Assert.Contains("name=""userid""", Run())
        ' Step 1 with a user id asks for the PIN and the passcode on one form.
        Dim page = Run("step=1&userid=alice")
        Assert.Contains("LorviLin Pin:", page)
        Assert.Contains("name=""PASSCODE""", page)
    End Sub

    <Fact>
    Public Sub LoginWithPinAndPasscodeShowsTheMenuAndAWrongPinIsCounted()
        StaticUser("hd1")
        Dim page As String = Nothing
        Dim cookie = Login("hd1", page)
        ' The colon after the user id arrives URL-encoded as "%3a".
        Assert.StartsWith("LorviLinHelpDesk=hd1%3a", cookie)
        Assert.Contains("name=""MOBILE"" value=""447700900123""", page)
        Assert.Contains("<OPTION value=""5"">5</OPTION>", page)

        page = Run("userid=hd1&PASSWORD=9999&PASSCODE=Static1234&step=2")
        Assert.Contains("Access denied", page)
        Assert.DoesNotContain("Set-cookie:LorviLinHelpDesk=hd1", page)
        ' Character 10 of the user record holds the failure count, which is 1 after one wrong PIN.
        Assert.Equal("1", dir.Record(dir.Admin().GetDn("hd1")).Substring(10, 1))
        page = Run("userid=hd1&PASSWORD=1234&PASSCODE=000000&step=2")
        Assert.Contains("Access denied", page)
    End Sub

    <Fact>
    Public Sub SecretQuestionIsAskedAndItsAnswerChecked()
        Dim dn = StaticUser("hd2")
        Dim api = dir.Admin()
        api.listuser(dn)
        ' listuser runs first so that the private seldap object reads back the user just created.
        Dim ldap As lorvilin.seldap = Field(api, "seldap")
        Assert.Equal("OK", ldap.setonepropertymulti(dn, ldap.sLdapAttribute2, 3, "0101004", True))
        Assert.Equal("OK", ldap.setonepropertymulti(dn, ldap.sLdapAttribute2, 4, "2Smith", True))
        SetIni("Helpdesk_Require_SecretQuestion", "True")
        Try
            Dim page As String = Nothing
            Dim cookie = Login("hd2", page)
            Assert.Contains("maiden name?", page)
            Assert.Contains("Access denied", Run("DOMAIN=1&ANSWER=Jones", cookie))
            ' A lowercase answer is accepted for a stored "2Smith" value, as shown by this check.
            page = Run("DOMAIN=1&ANSWER=smith", cookie)
            Assert.Contains("name=""TMPCODE""", page)
        Finally
            SetIni("Helpdesk_Require_SecretQuestion", "False")
        End Try
    End Sub

    <Fact>
    Public Sub UpdateSetsMobileEmailAndTemporaryCode()
        StaticUser("hd3")
        Dim page As String = Nothing
        Dim cookie = Login("hd3", page)
        page = Run("action=UPDATE&DOMAIN=1&MOBILE=07700900999&EMAIL=hd3%40example.local&TMPCODE=583920&DAYS=3", cookie)
        Assert.Contains("<html>", page)
        Dim a = dir.List(dir.Admin().GetDn("hd3"))
        ' The mobile sent as 07700900999 is stored as 447700900999: the leading 0 is replaced by
        ' 44.
        Assert.Equal("447700900999", a.sMobile)
        Assert.Equal("hd3@example.local", a.sEmail)
        Assert.Equal(lorvilin.admin.eMode.TemporaryPassword, a.Mode)
        Assert.Equal(3, a.iTmpDays)
    End Sub

    <Fact>
    Public Sub UpdateRefusesWeakCodesTooManyDaysAndWeakPins()
        StaticUser("hd4")
        Dim page As String = Nothing
        Dim cookie = Login("hd4", page)
        ' Each code is rejected for its own rule: 12345 has five digits, 345678 rises, 987654
        ' falls, 777777 repeats one digit, and DAYS=6 is above Tmpcode_Max 5.
        Assert.Contains("Passcode length must be 6", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&TMPCODE=12345&DAYS=2", cookie))
        Assert.Contains("raising sequence", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&TMPCODE=345678&DAYS=2", cookie))
        Assert.Contains("falling sequence", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&TMPCODE=987654&DAYS=2", cookie))
        Assert.Contains("all the same characters", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&TMPCODE=777777&DAYS=2", cookie))
        Assert.Contains("higher than the maximum", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&TMPCODE=583920&DAYS=6", cookie))
        SetIni("Helpdesk_Allow_Pin", "True")
        Try
            Assert.Contains("pin must be 4 long", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&PIN=12345", cookie))
            Assert.Contains("raising sequence", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&PIN=1234", cookie))
            Assert.Contains("<html>", Run("action=UPDATE&DOMAIN=1&MOBILE=447700900123&PIN=8351", cookie))
            ' Characters 2 to 5 of the user record hold the PIN that was just set.
            Assert.Equal("8351", dir.Record(dir.Admin().GetDn("hd4")).Substring(2, 4))
        Finally
            SetIni("Helpdesk_Allow_Pin", "False")
        End Try
        ' The new PIN logs in (the PIN is checked when the helpdesk does not set PINs itself).
        Assert.Contains("Set-cookie:LorviLinHelpDesk=hd4", Run("userid=hd4&PASSWORD=8351&PASSCODE=Static1234&step=2"))
    End Sub

    <Fact>
    Public Sub TheSessionCookieExpiresAfterFiveMinutes()
        StaticUser("hd5")
        Dim page As String = Nothing
        ' The cookie is unescaped and split on ":". Field 1 holds the time as HHmmss and field 2
        ' the date as ddMMyyyy.
        Dim cookie = Uri.UnescapeDataString(Login("hd5", page).Substring("LorviLinHelpDesk=".Length))
        Dim f = cookie.Split(":"c)
        ' The fresh cookie still reaches the menu, so a later refusal comes from the age alone.
        Assert.Contains("name=""TMPCODE""", Run("", "LorviLinHelpDesk=" & Uri.EscapeDataString(cookie)))
        Dim old = Date.Now.AddMinutes(-6)
        f(1) = old.ToString("HHmmss") : f(2) = old.ToString("ddMMyyyy")
        Dim data = String.Join(":", f.Take(5))
        ' The first five fields, now dated six minutes back, are signed again with SHA-1 over the
        ' data plus the master key. The stale cookie is therefore valid in form, and the helpdesk
        ' sends it back to step 1.
        Dim stale = data & ":" & New lorvilin.scrypt().HashSha1(data & lorvilin.AppSettings.sKey)
        Assert.Contains("name=""step"" value=""1""", Run("", "LorviLinHelpDesk=" & Uri.EscapeDataString(stale)))
    End Sub

End Class
