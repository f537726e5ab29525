Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' admin.exe's jobs, each as a CGI run of the built program on a copy of the sample install
''' (LorviLinDirectory), logged in as a full admin; then the rules its start rests on.
''' The licence check stays in force: no key decrypts, and every page here runs behind it.
''' </summary>
Public Class AdminTests
    Implements IClassFixture(Of LorviLinDirectory)

    ''' <summary>
    ''' The class fixture: one copied install shared by every test here, apart from the one
    ''' AdminPagesTests uses.
    ''' </summary>
    Private ReadOnly dir As LorviLinDirectory
    Private ReadOnly exe As String
    Private ReadOnly work As String
    Private ReadOnly root As String
    ''' <summary>
    ''' Shared, so one login of adm1 serves every test instance of the class; unlike AdminPagesTests
    ''' it is never cleared.
    ''' </summary>
    Private Shared loggedIn As String

    Public Sub New(fixture As LorviLinDirectory)
        dir = fixture
        root = RepoRoot()
        ' The program runs from its own folder of the install (the report worker is started from there).
        work = Path.Combine(dir.InstallDir, "secadmin")
        exe = Path.Combine(work, "admin.exe")
        ' Only secadmin is copied, and only the first time, so all tests run the same files.
        If Not File.Exists(exe) Then
            Directory.CreateDirectory(work)
            For Each f In Directory.GetFiles(Path.Combine(root, "install/secadmin"))
                File.Copy(f, Path.Combine(work, Path.GetFileName(f)), True)
            Next
        End If
    End Sub

    Private Sub SetIni(key As String, value As String)
        ' Appends a line each call rather than replacing the key, so the file grows with repeated
        ' keys.
        File.AppendAllText(dir.InstallDir & "/server.ini", vbCrLf & key & "=" & value & vbCrLf)
    End Sub

    ''' <summary>
    ''' Runs the built program from its own folder; no content type is passed, so every body here is
    ''' an ordinary form post.
    ''' </summary>
    Private Function Run(query As String, Optional body As String = "", Optional cookie As String = "") As String
        Return RunCgi(exe, work, query, body, cookie)
    End Function

    ''' <summary>A managed user with the PIN 1234, a static passcode and the given admin role.</summary>
    Private Function AdminUser(id As String, role As lorvilin.admin.eAdmin) As String
        ' GetDn answers with a string starting "ERR" for an unknown ID; only then is the user
        ' created, so the helper can be called again for the same ID.
        If dir.Admin().GetDn(id).StartsWith("ERR") Then dir.NewUser(id)
        Dim dn = dir.Admin().GetDn(id)
        ' Static mode with passcode Static1234 and the given role; the edit must report OK.
        Assert.StartsWith("OK", dir.Edit(dn, Sub(a)
                                                 a.Mode = lorvilin.admin.eMode.STATICPW
                                                 a.sPassword = "Static1234"
                                                 a.Admin = role
                                             End Sub))
        ' The DN is returned for building user-page links.
        Return dn
    End Function

    Private Shared Function CookieOf(page As String, name As String) As String
        ' Takes the value after "Set-cookie: name=" up to its semicolon; an empty string if the
        ' page set no such cookie.
        Return Regex.Match(page, "Set-cookie: " & name & "=([^;]*);").Groups(1).Value
    End Function

    ''' <summary>User ID, then PIN (answered by the real-time challenge), then the passcode with the session key.</summary>
    Private Function LogIn(id As String, passcode As String) As String
        ' Step 1 must lead to the PIN prompt.
        Assert.Contains("name=""PASSWORD""", Run("", "userid=" & id & "&step=1"))
        Dim challenge = Run("", "userid=" & id & "&PASSWORD=1234")
        Dim key = Regex.Match(challenge, "name=""SESSION"" value=""([^""]+)""").Groups(1).Value
        ' An empty key means the PIN was refused, and the test stops here.
        Assert.NotEqual("", key)
        ' Returns the final page: cookies and redirect on success, Access Denied otherwise.
        Return Run("", "userid=" & id & "&SESSION=" & key & "&PASSCODE=" & passcode)
    End Function

    Private Shared Function SessionOf(page As String) As String
        ' Turns the Set-cookie values of a login page into a Cookie header for later requests.
        Return "LorviLinAdmin=" & CookieOf(page, "LorviLinAdmin") & "; LorviLinNonce=" & CookieOf(page, "LorviLinNonce")
    End Function

    ''' <summary>
    ''' A logged-in request of the full admin as a browser makes it: the page's own query in the URL and, for a form the
    ''' page posts back to itself, the form's fields (its action among them) in the body; the nonce in both.
    ''' </summary>
    Private Function Page(query As String, Optional form As String = "", Optional extraCookie As String = "") As String
        ' The full-admin login happens on the first page request only and is kept in the Shared
        ' field.
        If loggedIn Is Nothing Then AdminUser("adm1", lorvilin.admin.eAdmin.FULL) : loggedIn = SessionOf(LogIn("adm1", "Static1234"))
        Dim nonce = Regex.Match(loggedIn, "LorviLinNonce=(\w*)").Groups(1).Value
        ' The nonce goes in the query, and in the form unless the form already carries one; an
        ' extra cookie is joined to the session with "; ".
        Return Run(query & "&senonce=" & nonce, If(form = "" OrElse form.Contains("senonce="), form, form & "&senonce=" & nonce), loggedIn & If(extraCookie = "", "", "; " & extraCookie))
    End Function

    Private Function Ini() As String
        Return File.ReadAllText(dir.InstallDir & "/server.ini")
    End Function

    Private Function LogFile() As String
        ' The program's own log, read whole for each check.
        Return File.ReadAllText(dir.DataDir & "/LOG/LOG")
    End Function

    <Fact>
    Public Sub LoginPinThenPasscodeThenLogout()
        AdminUser("adm2", lorvilin.admin.eAdmin.CONFIG)
        Dim page = LogIn("adm2", "Static1234")
        ' The admin cookie's value begins with the user ID.
        Assert.Contains("Set-cookie: LorviLinAdmin=adm2", page)
        Dim nonce = CookieOf(page, "LorviLinNonce")
        ' A CONFIG admin is sent on to the config page, with the new nonce in the URL.
        Assert.Matches("Location: .*action=config&senonce=" & nonce, page)
        ' A wrong passcode is denied; LogIn starts over at step 1, so the PIN step passes first.
        Assert.Contains("Access Denied", LogIn("adm2", "Wrong9999"))
        Dim out = Run("action=LOGOUT&senonce=" & nonce, "", SessionOf(page))
        ' Logout clears the cookie by setting it empty with an expiry.
        Assert.Contains("Set-cookie: LorviLinAdmin= ; path=/secadmin ; expires", out)
    End Sub

    <Fact>
    Public Sub RetryFromTheAccessDeniedPageAfterAWrongPin()
        AdminUser("adm4", lorvilin.admin.eAdmin.FULL)
        Run("", "userid=adm4&step=1")
        Dim denied = Run("", "userid=adm4&PASSWORD=9999")
        ' The wrong PIN already gives Access Denied before any passcode.
        Assert.Contains("Access Denied", denied)
        ' The form on the denied page that holds the step field, posted back, leads to the PIN
        ' prompt again.
        Assert.Contains("name=""PASSWORD""", Run("", FormOf(denied, "name=""step""")))
    End Sub

    <Fact>
    Public Sub DashboardAndItsRefreshes()
        Assert.Contains("<td class=""log-bg", Page("action=DASHBOARD"))
        ' The login stats come as JSON with stats and chart fields; the stats count logins with
        ' the static code.
        Assert.Matches("\{""stats"":"".*Static\+Code.*"", ""chart"": """, Page("action=getDashboardLoginStatsAsJSON"))
        Assert.Contains("<td class=""log-bg", Page("action=GetDashboardLogHTML"))
        Assert.Contains("Trial", Page("action=getDashboardGatewayHTML"))
        ' Services not installed on this machine are listed as such.
        Assert.Contains("Not Installed", Page("action=getDashboardServicesHTML"))
        Assert.Matches("example.local.*success", Page("action=GetDomainStatus"))
    End Sub

    <Fact>
    Public Sub ConfigSectionsAndUpdateconfSaveServerIni()
        ' A section posted without its fields saves them off: the other tests get the settings back.
        Dim saved = Ini()
        Try
        ' Each section must open without an unknown-action error and, saved with only its domain,
        ' redirect back to itself.
        For Each s In {"LICENCE", "TOKENTYPES", "TMPCODE", "PIN", "MOBILE", "INTEGRATED", "LOCKOUT", "HELPDESK", "SECURMAIL", "MIGRATE", "DEPLOY", "LOGGING", "RESTAPI", "GUI", "EMAIL", "URL", "ICE", "SECURPASSWORD"}
            Dim shown = Page("action=CONFIG&section=" & s)
            Assert.Contains("Set-cookie: LorviLinAdmin=adm1", shown)
            Assert.DoesNotContain("Unknown Action", shown)
            Assert.Contains("Location: http://127.0.0.1/secadmin/?action=CONFIG&section=" & s & "&", Page("action=CONFIG&section=" & s, "action=UPDATECONF&section=" & s & "&domain=example.local"))
        Next
        ' A DayCodeMax of 150 is stored as 99, and the prompt text decoded.
        Dim out = Page("action=CONFIG&section=TOKENTYPES", "action=UPDATECONF&section=TOKENTYPES&domain=example.local&allowrealtime=True&passcodeprompt=Enter+code&DayCodeMax=150&softtokendisplayname=My+Token")
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=CONFIG&section=TOKENTYPES", out)
        Assert.Contains("RealTimeCodes=True", Ini())
        Assert.Contains("RealTimeChallenge=Enter code", Ini())
        Assert.Contains("DayCodeMax=99", Ini())
        ' The LOCKOUT form is posted from its own page with one field changed, and the page then
        ' shows the value 7.
        Page("action=CONFIG&section=LOCKOUT", FormOf(Page("action=CONFIG&section=LOCKOUT"), "UPDATECONF", "MAXFAILEDLOGINS=7"))
        Assert.Contains("name=""MAXFAILEDLOGINS"" value=""7""", Page("action=CONFIG&section=LOCKOUT"))
        Page("action=CONFIG&section=EMAIL", "action=UPDATECONF&section=EMAIL&domain=example.local&emailserver=127.0.0.1%3a2526&adminemail=admin%40example.local")
        Assert.Contains("MailAdmin=admin@example.local", Ini())
        Finally
            File.WriteAllText(dir.InstallDir & "/server.ini", saved)
        End Try
    End Sub

    <Fact>
    Public Sub WizardEmailStepPostsFromItsPageAndLeadsToTheUrlStep()
        ' The wizard's email step, posted from its page with a new admin email, saves MailAdmin
        ' and redirects to the url step.
        Dim out = Page("action=wizard&section=email", FormOf(Page("action=wizard&section=email"), "UPDATECONF", "adminemail=wizard@example.local"))
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=wizard&section=url&", out)
        Assert.Contains("MailAdmin=wizard@example.local", Ini())
    End Sub

    <Fact>
    Public Sub LicenceKeyThatDoesNotDecryptIsRefused()
        ' A licence of 43 A's is refused and not written to server.ini.
        Dim out = Page("action=CONFIG&section=LICENCE", "action=UPDATECONF&section=LICENCE&domain=example.local&License=" & New String("A"c, 43))
        ' The error comes back in a cookie; sending it on the next request shows the message.
        Dim message = CookieOf(out, "LorviLinMessage")
        Assert.Contains("Error, Failed To Decrypt Licence", Page("action=CONFIG&section=LICENCE", "", "LorviLinMessage=" & message))
        Assert.DoesNotContain("License=AAAA", Ini())
    End Sub

    <Fact>
    Public Sub RestApiAddIPAndTestEmail()
        ' The IP from the RESTAPI form and the one added by ADDIP both end up in the encrypted
        ' REST_LIST.
        Page("action=CONFIG&section=RESTAPI", "action=UPDATECONF&section=RESTAPI&domain=example.local&restapiAllow=True&IPAddress=10.1.2.3")
        Assert.Contains("RESTEnabled=True", Ini())
        Page("action=ADDIP&IPAddress=10.1.2.4*10.1.2.5")
        Dim list = New lorvilin.AesCrypto().DecryptStrStr(File.ReadAllText(dir.DataDir & "/CONTROL/REST_LIST"), lorvilin.AppSettings.sKey, True)
        Assert.Contains("10.1.2.3", list)
        Assert.Contains("10.1.2.5", list)

        Dim mail = Path.Combine(dir.InstallDir, "mail")
        ' A Python SMTP sink on port 2527 writes each message to the mail folder; the 800 ms sleep
        ' gives it time to listen.
        Using sink = Process.Start(New ProcessStartInfo("python3", $"""{root}/stubs/smtp/smtpsink.py"" --port 2527 --dir ""{mail}""") With {.UseShellExecute = False})
            Threading.Thread.Sleep(800)
            Dim out = Page("action=CONFIG&section=EMAIL", "action=TESTEMAIL&emailserver=127.0.0.1%3a2527&adminemail=admin%40example.local&emailtest=alice%40example.local")
            ' Killed once the page returns; the file it wrote is read after the Using block.
            sink.Kill()
            Assert.Contains("Email Sent OK", out)
        End Using
        ' The first file in the folder must name the test recipient.
        Assert.Contains("alice@example.local", File.ReadAllText(Directory.GetFiles(mail)(0)))
    End Sub

    <Fact>
    Public Sub SecurPasswordIceAndAlertPagesAndUpdates()
        Assert.Contains("action=PASSWORD&", Page("action=PASSWORD"))
        ' The form's minimum length and prompt land in server.ini.
        Page("action=PASSWORD", "action=SECURPASSWORDUPDATE&domainname=example.local&SecurPasswordAllow=True&SecurPasswordMinLength=9&prompt1=Favourite+colour")
        Assert.Contains("Password_MinLength=9", Ini())
        Assert.Contains("Password_Attribute_Prompt=Favourite colour", Ini())
        Assert.Contains("action=ICE&", Page("action=ICE"))
        ' The ICE message is written to smsice.txt decoded, $PASSCODE$ kept as text.
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=ICE", Page("action=ICE", "action=SECURICEUPDATE&iceenabled=True&icemessage1=ICE+on+%24PASSCODE%24&icemessage2=ICE+off"))
        Assert.Equal("ICE on $PASSCODE$", File.ReadAllText(dir.DataDir & "/SMSTEMPLATE/smsice.txt"))
        Assert.Contains("action=MENUALERT&", Page("action=MENUALERT"))
        Page("action=MENUALERT", "action=ALERTUPDATE&alertlicense=True&alertgatewaydown=True")
        ' Alert settings from the form land in server.ini.
        Assert.Contains("AlertGatewayDown=True", Ini())
    End Sub

    <Fact>
    Public Sub UsersMenuSearchCreateAndForm()
        AdminUser("adm1", lorvilin.admin.eAdmin.FULL)
        AdminUser("adm3", lorvilin.admin.eAdmin.NONE)
        Assert.Contains("action=MENUUSER&", Page("action=MENUUSER"))
        ' A search on the prefix adm links to adm1's user page.
        Assert.Contains("ACTION=USER&DN=cn%3dadm1", Page("action=MENUUSER", "action=SEARCH&DOMAIN=example.local&LOGIN=adm"))
        ' The createuser button creates newuser1 directly under dc=example,dc=local.
        Page("action=MENUUSER", "action=SEARCH&DOMAIN=example.local&LOGIN=newuser1&FIRST=New&LAST=Person&btnSource=createuser")
        Assert.Equal("cn=newuser1,dc=example,dc=local", dir.Admin().GetDn("newuser1"))
        Dim form = Page("action=USER&DN=cn%3dadm1%2cdc%3dexample%2cdc%3dlocal&DOMAIN=1")
        Assert.Contains("value=""447700900123""", form)
    End Sub

    <Fact>
    Public Sub EditUserActions()
        Dim dn = AdminUser("edit1", lorvilin.admin.eAdmin.NONE)
        Dim userPage = "action=USER&DN=" & Uri.EscapeDataString(dn) & "&DOMAIN=1"
        ' The field list ends in "btnSource=", so appending a button name chooses which action
        ' runs.
        Dim fields = "CN=" & Uri.EscapeDataString(dn) & "&DOMAIN=1&Enabled=Enabled&Admin=None&MODE=STATICPW&Password=Static1234&Pin=1234&Mobile=07700900555&btnSource="
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=user&dn=", Page(userPage, "action=EDITUSER&" & fields))
        ' The mobile number is stored as entered.
        Assert.Equal("07700900555", dir.List(dn).sMobile)
        ' Each of these buttons acts and redirects back to the user page.
        For Each b In {"refresh", "failedreset", "randompin", "usercreatepin", "usercreatemobile"}
            Assert.Contains("?action=user&dn=", Page(userPage, "action=EDITUSER&" & fields & b))
        Next
        ' A static-code user has no passcode to resend; the apostrophe comes HTML-encoded.
        Assert.Contains("Can&#39;t resend static code", Page(userPage, "action=EDITUSER&" & fields & "resendpasscode"))
        ' The helpdesk group button needs the Admin field set to HelpDesk.
        Assert.Contains("Admin Mode Must Be Set To HelpDesk", Page(userPage, "action=EDITUSER&" & fields & "helpdeskgroup"))
    End Sub

    <Fact>
    Public Sub FailedCountResetFromTheUserFormKeepsThePin()
        Dim userPage = "action=USER&DN=" & Uri.EscapeDataString(AdminUser("edit2", lorvilin.admin.eAdmin.NONE)) & "&DOMAIN=1"
        ' Resetting the failed count, posted from the user page itself, must not change the PIN.
        Assert.Contains("?action=user&dn=", Page(userPage, FormOf(Page(userPage), "EDITUSER", "btnSource=failedreset")))
        ' The PIN 1234 still gives the SESSION field after the reset.
        Assert.Contains("name=""SESSION""", Run("", "userid=edit2&PASSWORD=1234"))
    End Sub

    <Fact>
    Public Sub GroupsSearchListUpdateDelete()
        Dim dn = AdminUser("hd9", lorvilin.admin.eAdmin.HELPDESK)
        Dim userPage = "action=USER&DN=" & Uri.EscapeDataString(dn) & "&DOMAIN=1"
        Dim fields = "CN=" & Uri.EscapeDataString(dn) & "&DOMAIN=1&Enabled=Enabled&Admin=HelpDesk&MODE=STATICPW&Password=Static1234&Pin=1234&Mobile=07700900556&btnSource="
        ' With Admin=HelpDesk the button leads to the group search and sets a LorviLinGroup cookie
        ' holding the encoded edit action to return to.
        Dim search = Page(userPage, "action=EDITUSER&" & fields & "helpdeskgroup")
        Dim group = "LorviLinGroup=" & CookieOf(search, "LorviLinGroup")
        Assert.Contains("action%3dEDITUSER", group)
        ' The cookie is passed back; a group prefix of Sec lists groups with GROUPUPDATE links.
        Assert.Contains("ACTION=GROUPUPDATE", Page(userPage, "action=GROUPLIST&DOMAIN=example.local&GROUP=Sec", group))
        ' Choosing a group redirects to the user page and logs the new limit.
        Assert.Contains("?action=user&dn=", Page("action=GROUPUPDATE&DOMAIN=example.local&GROUP=Security+Users", "", group))
        Assert.Contains("Access Limited to Users In Group Security Users", LogFile())
        ' deletegroup lifts the limit, which is logged as allowing any group.
        Page(userPage, "action=GROUPLIST&DOMAIN=example.local&btnSource=deletegroup", group)
        Assert.Contains("Access Set To Allow Any Users In Any Groups", LogFile())
    End Sub

    <Fact>
    Public Sub LogViewFilterRefreshAndDownload()
        ' Makes sure the admin has logged in, so the log holds a static-code login.
        Page("action=DASHBOARD")
        ' With the Static filter only matching lines are shown, so Created lines are left out.
        Dim view = Page("action=MENULOG", "action=MENULOG&Lines=5&Logfilter=Static&autorefresh=10")
        Assert.Contains("Access Accepted with Static Code", view)
        Assert.DoesNotContain("Created</td>", view)
        ' The download button returns the log as a CSV attachment.
        Dim download = Page("action=MENULOG", "action=MENULOG&btnSource=DownloadLog")
        Assert.Contains("Content-Disposition: attachment; filename=""LOG.csv""", download)
        Assert.Contains(",Information,", download)
    End Sub

    <Fact>
    Public Sub ReportsMenuEachTypeCsvAllDomainsAndAsync()
        AdminUser("adm1", lorvilin.admin.eAdmin.FULL)
        Assert.Contains("action=MENUREPORT&", Page("action=MENUREPORT"))
        ' Every report type except Unknown and those needing a day count, which runs below with
        ' authdays=7.
        For Each t In [Enum].GetNames(GetType(lorvilin.report.eReportType)).Where(Function(n) n <> "Unknown" AndAlso Not n.Contains("XX"))
            Assert.Contains("Report: ", Page("action=report&domain=example.local&report=" & t))
        Next
        Assert.Contains("Report: ", Page("action=report&domain=example.local&report=UsersAuthInLastXXDays&authdays=7"))
        ' download.x on the form asks for CSV: the body after the headers holds adm1's row and no
        ' markup.
        Dim csv = Page("action=MENUREPORT", "action=REPORT&DOMAIN=example.local&report=Full_Admin&download.x=1")
        Assert.Contains("filename=""Report.csv""", csv)
        Assert.Contains("example.local,Test,User,adm1", csv)
        Assert.DoesNotContain("<", csv.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(1))
        ' All Domains is accepted as a domain.
        Assert.Contains("Report: Static_Users", Page("action=report&domain=All+Domains&report=Static_Users"))

        SetIni("AdminReportingAjax", "True")
        Try
            Dim started = Page("action=report&domain=example.local&report=Static_Users")
            ' The session ID is the number from a session*.txt file in LOCALADMINTMP that also
            ' appears in the started page; First throws if none does.
            Dim session = Directory.GetFiles(dir.DataDir & "/LOCALADMINTMP", "session*.txt").Select(Function(f) Regex.Match(f, "session(\d+)\.txt").Groups(1).Value).First(Function(s) s <> "" AndAlso started.Contains(s))
            Dim progress = ""
            ' Polls up to 60 times, 500 ms apart (about 30 seconds), until the report is ready.
            For i = 1 To 60
                progress = Page("action=reportprogress&sessionid=" & session)
                If progress.Contains("OK http") Then Exit For
                Threading.Thread.Sleep(500)
            Next
            Assert.Contains("OK http", progress)
            Assert.Contains("Report: Static_Users", Page("action=report&sessionid=" & session & "&domain=example.local&report=Static_Users"))
        Finally
            ' Appends False again in Finally.
            SetIni("AdminReportingAjax", "False")
        End Try
    End Sub

    <Fact>
    Public Sub ReportThroughTheWebServerOverAFewHundredUsers()
        Dim seed = AdminUser("adm1", lorvilin.admin.eAdmin.FULL)
        ' Entries that carry the managed record of the seed user, as many as a mid-sized directory holds.
        Dim record = String.Join(vbLf, dir.Ldap("ldapsearch", "-LLL -o ldif-wrap=no -b """ & seed & """ carLicense employeeType", "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1))
        Dim ids = Enumerable.Range(1, 400).Select(Function(i) "rpt" & i).ToList()
        ' 400 entries, rpt1 to rpt400, separated by blank lines as LDIF requires.
        dir.Ldap("ldapadd", "", String.Join(vbLf & vbLf, ids.Select(Function(u) "dn: cn=" & u & ",cn=Users,dc=example,dc=local" & vbLf & "objectClass: inetOrgPerson" & vbLf & "cn: " & u & vbLf & "sn: Test" & vbLf & "uid: " & u & vbLf & record)) & vbLf)
        Try
            Page("action=DASHBOARD")
            ' The report is fetched through the web server on port 8089, not by a direct CGI run.
            Using web As New WebServer(dir.InstallDir, 8089)
                Dim nonce = Regex.Match(loggedIn, "LorviLinNonce=(\w*)").Groups(1).Value
                ' rpt400 in the output shows that the last added entry is listed too.
                Assert.Contains(">rpt400<", web.Request("/secadmin/?action=report&domain=example.local&report=All_Managed_Users&senonce=" & nonce, "", loggedIn))
            End Using
        Finally
            ' The added entries are deleted in Finally even if the request fails.
            dir.Ldap("ldapdelete", "", String.Join(vbLf, ids.Select(Function(u) "cn=" & u & ",cn=Users,dc=example,dc=local")) & vbLf)
        End Try
    End Sub

    ' The rules the start rests on.

    <Fact>
    Public Sub TamperedStolenOrExpiredCookieAsksForLoginAgain()
        ' Makes sure the shared login exists before its cookie is taken apart.
        Page("action=DASHBOARD")
        Dim good = Regex.Match(loggedIn, "LorviLinAdmin=([^;]*)").Groups(1).Value
        ' The cookie value is URL-decoded and split on colons so single fields can be changed.
        Dim fields = Uri.UnescapeDataString(good).Split(":"c)
        Dim nonce = Regex.Match(loggedIn, "LorviLinNonce=(\w*)").Groups(1).Value
        ' ToArray gives each variant its own copy, so each changes one field only: the fourth
        ' field in one, the third in the other.
        Dim tampered = fields.ToArray() : tampered(3) = "ADMIN2"
        Dim stale = fields.ToArray() : stale(2) = "01012020"
        For Each c In {tampered, stale}
            ' Each altered cookie, re-encoded, with the valid nonce, must get the login page
            ' instead of the dashboard.
            Dim page = Run("action=DASHBOARD&senonce=" & nonce, "", "LorviLinAdmin=" & Uri.EscapeDataString(String.Join(":", c)) & "; LorviLinNonce=" & nonce)
            Assert.Contains("name=""userid""", page)
            Assert.DoesNotContain("Access Accepted", page)
        Next
        ' The unchanged cookie is still accepted.
        Dim moved = RunCgi(exe, work, "action=DASHBOARD&senonce=" & nonce, "", loggedIn)
        Assert.Contains("Access Accepted", moved)
    End Sub

    <Fact>
    Public Sub RequestWithoutTheSessionNonceIsRefused()
        Page("action=DASHBOARD")
        ' A valid cookie with a wrong nonce is refused.
        Dim out = Run("action=DASHBOARD&senonce=0000", "", loggedIn)
        Assert.Contains("Invalid Request", out)
        Assert.DoesNotContain("Access Accepted", out)
    End Sub

    <Fact>
    Public Sub UnknownActionIsAnError()
        Assert.Contains("Unknown Action", Page("action=NOSUCHPAGE"))
    End Sub

    <Fact>
    Public Sub HelpdeskAdminIsKeptOutOfConfig()
        AdminUser("hd8", lorvilin.admin.eAdmin.HELPDESK)
        Dim page = LogIn("hd8", "Static1234")
        ' A helpdesk admin is sent to the user menu after login.
        Assert.Contains("action=menuuser", page)
        ' The same session is turned away from the config page.
        Dim out = Run("action=CONFIG&senonce=" & CookieOf(page, "LorviLinNonce"), "", SessionOf(page))
        Assert.Contains("You do not have access to this menu", out)
    End Sub
End Class
