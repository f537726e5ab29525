Imports System.IO
Imports System.Net
Imports Xunit
Imports lorvilin

''' <summary>getmessage.exe's pickup jobs, each as a CGI run on messages dratavan.exe stored in a copy of the sample install.</summary>
Public Class GetmessageTests
    Implements IClassFixture(Of LorviLinDirectory), IClassFixture(Of DratavanMailSink)

    Private ReadOnly dir As LorviLinDirectory
    Private ReadOnly mail As DratavanMailSink
    Private ReadOnly exe, drat, work, dratWork As String
    Private Shared n As Integer

    ''' <summary>
    ''' xUnit builds the class again for each test, so this setup runs once per test against the one
    ''' install copy that the fixture shares.
    ''' </summary>
    Public Sub New(fixture As LorviLinDirectory, sink As DratavanMailSink)
        dir = fixture : mail = sink
        Dim root = RepoRoot()
        exe = Path.Combine(root, "install/secmail/getmessage.exe")
        drat = Path.Combine(root, "install/secctrl/dratavan.exe")
        work = Path.Combine(dir.InstallDir, "secmail")
        dratWork = Path.Combine(dir.InstallDir, "secctrl")
        Directory.CreateDirectory(work) : Directory.CreateDirectory(dratWork)
        File.AppendAllText(dir.InstallDir & "/server.ini", "MailHost=127.0.0.1:2526" & vbCrLf & "MailTimeout=10000" & vbCrLf)
        dir.Admin().Init() ' the master key, for laying out and reading message files
    End Sub

    ''' <summary>A message dratavan.exe STOREs (or ONETIMEs) for a new recipient with passcode Pw123456, plus the body and files the agent uploads. Returns (mailbox id, message id).</summary>
    Private Function Store(Optional flag As String = "STORE", Optional rcpt As String = Nothing, Optional files As String() = Nothing) As (Mb As String, Id As String)
        ' n is raised before the default recipient is built. A caller that passes rcpt:="gm" & n
        ' has that argument evaluated first, so it names the previous Store's recipient, and the
        ' StartsWith test below then picks KNOWN for it.
        n += 1
        If rcpt Is Nothing Then rcpt = "gm" & n & "@partner.example"
        ' The GETID reply is split on commas, and its second field is taken as the message id.
        Dim id = RunCgi(drat, dratWork, "FLAG=GETID&VERSION=2.1&SENDER=alice@example.local").Split(","c)(1)
        ' a second message to a mailbox keeps its passcode (KNOWN)
        Dim body = String.Join(vbCrLf, "FLAG:" & flag, "VERSION:2.1", "RECIPIENT_MOBILE_LIST:SMTP=" & rcpt & ":MOBILE=" & If(rcpt.StartsWith("gm" & n & "@"), "PASSWORD:Pw123456;", "KNOWN;"), "SENDER:alice@example.local",
                               "RECORDED_DELEVERY:True", "SUBJECT:" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Figures")), "MESSAGEID:" & id, "SENDERMOBILE:", "REPLY:False", "")
        ' The control text goes in the request body with an empty query, and dratavan's reply must
        ' end with OK.
        Assert.EndsWith("OK", RunCgi(drat, dratWork, "", body))
        Dim m = dir.DataDir & "/MESSAGES/" & id & "/"
        ' Each entry "name=content" is split at its first "=", so content may itself hold "=". For
        ' example, "report.txt=numbers" becomes a file report.txt holding "numbers". BODY is
        ' always added and carries a script tag so that display tests can check it is removed.
        For Each f In If(files, {}).Concat({"BODY=<p>Q3 figures</p><script>steal()</script>"})
            File.WriteAllText(m & f.Split("="c)(0), f.Substring(f.IndexOf("="c) + 1))
            ' After encryption, only the *_SECRYPT names are left in the folder, as the attachment
            ' test's file listing shows.
            Call New AesCrypto().EncryptFile(m & f.Split("="c)(0), AppSettings.sKey)
        Next
        ' CONTROL is decrypted with the master key that Init loaded in the constructor.
        Dim control = New scrypt().Decrypt(File.ReadAllText(m & "CONTROL").Trim(), AppSettings.sKey)
        ' A one-time message's mailbox id is taken from the control text: the captured group is
        ' the second colon-separated field after "RECIPIENT_LIST:".
        If flag = "ONETIME" Then Return (Text.RegularExpressions.Regex.Match(control, "RECIPIENT_LIST:[^:]+:(\w+):").Groups(1).Value, id)
        ' Stored messages look the mailbox up in MAILBOXID_LIST instead. That list holds
        ' CRLF-separated "address=id" lines.
        Dim list = New AesCrypto().DecryptStrStr(File.ReadAllText(dir.DataDir & "/CONTROL/MAILBOXID_LIST").Trim(), AppSettings.sKey, True)
        ' First throws if no line starts with the recipient and "=", so a failed store shows up
        ' here.
        Return (list.Split({vbCrLf}, 0).First(Function(l) l.StartsWith(rcpt & "=")).Split("="c)(1), id)
    End Function

    ''' <summary>
    ''' In these tests, parameters in the body act as a POST and parameters in the query as a GET;
    ''' the delete test relies on this difference.
    ''' </summary>
    Private Function Run(query As String, Optional body As String = "", Optional cookie As String = "") As String
        Return RunCgi(exe, work, query, body, cookie)
    End Function

    ''' <summary>The cookies the browser sends back after this page: those it had (jar), updated by the ones the page set.</summary>
    Private Shared Function Cookies(page As String, Optional jar As String = "") As String
        ' The jar is keyed by cookie name, so a Set-cookie from the page replaces an older cookie
        ' of the same name. Duplicate names in the jar make ToDictionary throw.
        Dim c = jar.Split({"; "}, StringSplitOptions.RemoveEmptyEntries).ToDictionary(Function(x) x.Split("="c)(0), Function(x) x)
        ' Only header lines are read, up to the first empty line. Substring(11) skips the 11
        ' characters of "Set-cookie:". For example, "Set-cookie:LorviLinMail=a:12; path=/" becomes
        ' "LorviLinMail=a:12".
        For Each l In page.Split({vbCrLf}, 0).TakeWhile(Function(x) x <> "").Where(Function(x) x.StartsWith("Set-cookie:"))
            Dim v = l.Substring(11).Split(";"c)(0).Trim()
            c(v.Split("="c)(0)) = v
        Next
        Return String.Join("; ", c.Values)
    End Function

    Private Shared Function Nonce(page As String) As String
        ' The nonce is read from the LorviLinMailNonce cookie in the page's headers.
        Return Text.RegularExpressions.Regex.Match(page, "LorviLinMailNonce=(\w+)").Groups(1).Value
    End Function

    Private Function Login(m As (Mb As String, Id As String), Optional passcode As String = "Pw123456") As String
        ' Credentials go in the body with an empty query, like the passcode form's post.
        Return Run("", "mailboxid=" & m.Mb & "&messageid=" & m.Id & "&action=getmess&passcode=" & passcode)
    End Function

    Private Function Ctl(mb As String) As String
        ' The mailbox's control file decrypts with the master key. Tests search it for the
        ' FAILED_AUTH counter and for message ids.
        Return New scrypt().Decrypt(File.ReadAllText(dir.DataDir & "/MAILBOX/" & mb & "_CTL").Trim(), AppSettings.sKey)
    End Function

    <Fact>
    Public Sub LoginByPasscodeCountsFailuresAndLocksAtTheLimit()
        Dim m = Store()
        ' With no cookie and no passcode, a GET for the message only shows the passcode form.
        Assert.Contains("name=""passcode""", Run("mailboxid=" & m.Mb & "&action=getmess&messageid=" & m.Id))
        Assert.Contains("Access denied", Login(m, "wrong"))
        ' One wrong passcode is recorded in the mailbox control file.
        Assert.Contains("FAILED_AUTH 1", Ctl(m.Mb))
        Dim page = Login(m)
        Assert.Contains("Set-cookie:LorviLinMail=" & m.Mb & ":", page)
        Assert.Contains("<p>Q3 figures</p>", page)
        ' A correct passcode sets the counter back to zero.
        Assert.Contains("FAILED_AUTH 0", Ctl(m.Mb))
        ' Five more failures reach the limit, after which even the right passcode is refused.
        For i = 1 To 5 : Login(m, "wrong") : Next ' MaxFailedLogin=5
        Assert.Contains("Access denied", Login(m))
    End Sub

    <Fact>
    Public Sub ViewMessageBySessionShowsTheCleanBodyAndMailsTheRecordedDelivery()
        Dim m = Store(files:={"report.txt=numbers"})
        ' The session cookie from the login stands in for the passcode on the GET.
        Dim page = Run("mailboxid=" & m.Mb & "&action=getmess&messageid=" & m.Id, "", Cookies(Login(m)))
        Assert.Contains("<p>Q3 figures</p>", page)
        Assert.DoesNotContain("steal()", page)
        Assert.Contains("alice@example.local", page)
        ' A 7-byte attachment is listed as "<1Kb", HTML-escaped inside the value attribute.
        Assert.Contains("value=""report.txt (&lt;1Kb)""", page)
        Assert.Contains("document.form1.option2.value = ""report.txt""", page)
        ' Opening a recorded-delivery message mails a notice that the sink writes as a file in
        ' mail.Dir.
        Assert.Contains(Directory.GetFiles(mail.Dir).Select(AddressOf File.ReadAllText), Function(x) x.Contains("Message " & m.Id & " has been opened"))
    End Sub

    <Fact>
    Public Sub AttachmentIsSentDecryptedAndItsCopyWiped()
        Dim m = Store(files:={"report.txt=numbers"})
        Dim page = Run("", "mailboxid=" & m.Mb & "&action=attachment&option1=" & m.Id & "&option2=report.txt", Cookies(Login(m)))
        ' Content-Length 7 matches the byte count of "numbers", the plain content that Store
        ' encrypted.
        Assert.Contains("Content-Disposition: attachment; filename=""report.txt""" & vbCrLf & "Content-Length: 7" & vbCrLf & vbCrLf & "numbers", page)
        ' With the passcode in the request, the answer is the message page alone.
        page = Run("", "mailboxid=" & m.Mb & "&action=attachment&option1=" & m.Id & "&option2=report.txt&passcode=Pw123456")
        ' The page ends with the closing html tag and carries no file content.
        Assert.EndsWith("</body></html>" & vbCrLf, page)
        ' Sorted ordinally, so the uppercase names come before "report.txt_SECRYPT". Only the
        ' three encrypted files remain after both requests.
        Assert.Equal({"BODY_SECRYPT", "CONTROL", "report.txt_SECRYPT"}, Directory.GetFiles(dir.DataDir & "/MESSAGES/" & m.Id).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub AttachmentThroughTheWebServerLeavesNoPlainCopy()
        Dim m = Store(files:={"report.txt=numbers"})
        ' The program and its neighbouring files are copied into the install's secmail folder, so
        ' the web server runs them from there.
        For Each f In Directory.GetFiles(Path.GetDirectoryName(exe))
            File.Copy(f, Path.Combine(work, Path.GetFileName(f)), True)
        Next
        Using web As New WebServer(dir.InstallDir, 8089)
            ' This login goes through the web server, and only its cookies are reused for the
            ' attachment request.
            Dim login = web.Request("/secmail", "mailboxid=" & m.Mb & "&messageid=" & m.Id & "&action=getmess&passcode=Pw123456")
            Assert.EndsWith(vbCrLf & vbCrLf & "numbers", web.Request("/secmail", "mailboxid=" & m.Mb & "&action=attachment&option1=" & m.Id & "&option2=report.txt", Cookies(login)))
        End Using
        ' The program wipes its decrypted copy after the reply.
        Dim left = Function() Directory.GetFiles(dir.DataDir & "/MESSAGES/" & m.Id).Length
        ' Polls up to 50 × 200 ms, about 10 seconds, because the decrypted copy is removed only
        ' after the reply is sent.
        For i = 1 To 50
            If left() = 3 Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Equal(3, left())
    End Sub

    <Fact>
    Public Sub InboxListsTheMailboxMessages()
        Dim m = Store()
        ' "gm" & n is evaluated before Store raises n, so the second message goes to the same
        ' recipient with KNOWN and lands in the same mailbox.
        Dim second = Store(rcpt:="gm" & n & "@partner.example")
        Assert.Equal(m.Mb, second.Mb)
        Dim page = Run("mailboxid=" & m.Mb & "&action=inbox", "", Cookies(Login(m)))
        Assert.Contains("<a href=""/secmail?mailboxid=" & m.Mb & "&amp;action=getmess&amp;messageid=" & m.Id & """>alice@example.local</a>", page)
        Assert.Contains("<INPUT type=checkbox name=" & second.Id & ">", page)
        ' After two Store calls, n - 1 is the first recipient's number. The LorviLin3 cookie pairs
        ' that address with the first message id.
        Assert.Contains("Set-cookie:LorviLin3=gm" & n - 1 & "@partner.example:" & m.Id, page)
    End Sub

    <Fact>
    Public Sub DeleteNeedsAPostWithThePageNonce()
        Dim m = Store()
        Dim page = Login(m)
        Dim c = Cookies(page)
        ' A nonce that does not match the page's is refused before the method is looked at.
        Assert.Contains("Possible CSRF attack", Run("", "mailboxid=" & m.Mb & "&action=delete&option1=" & m.Id & "&csrf=forged", c))
        ' The right nonce sent as a query is still refused because the request is not a POST.
        Assert.Contains("must be performed by a POST", Run("mailboxid=" & m.Mb & "&action=delete&option1=" & m.Id & "&csrf=" & Nonce(page), "", c))
        page = Run("", "mailboxid=" & m.Mb & "&action=delete&option1=" & m.Id & "&csrf=" & Nonce(page), c)
        Assert.DoesNotContain("messageid=" & m.Id, page)
        ' A delete removes the message folder and also drops the id from the mailbox control file.
        Assert.False(Directory.Exists(dir.DataDir & "/MESSAGES/" & m.Id))
        Assert.DoesNotContain(m.Id, Ctl(m.Mb))
    End Sub

    <Fact>
    Public Sub DeleteSelectedRemovesTheTickedMessages()
        Dim m = Store()
        ' Both of these calls reuse the first recipient. Here n is still the first number, and in
        ' the next call n - 1 is, because n is read before Store raises it. All three messages
        ' therefore share one mailbox.
        Dim keep = Store(rcpt:="gm" & n & "@partner.example")
        Dim gone = Store(rcpt:="gm" & n - 1 & "@partner.example")
        Dim jar = Cookies(Login(m))
        Dim page = Run("mailboxid=" & m.Mb & "&action=inbox", "", jar)
        ' The nonce comes from the inbox page, and the jar is updated with that page's cookies.
        ' Each ticked message is posted as "id=on".
        page = Run("mailboxid=" & m.Mb, "csrf=" & Nonce(page) & "&action=Delete+Selected&" & m.Id & "=on&" & gone.Id & "=on", Cookies(page, jar))
        Assert.Contains("messageid=" & keep.Id, page)
        Assert.DoesNotContain("messageid=" & gone.Id, page)
        Assert.False(Directory.Exists(dir.DataDir & "/MESSAGES/" & m.Id))
    End Sub

    <Fact>
    Public Sub LogoffEndsTheSession()
        Dim m = Store()
        Dim page = Run("mailboxid=" & m.Mb & "&action=logoff", "", Cookies(Login(m)))
        ' The session cookie is cleared by sending it empty with an expiry in the past.
        Assert.Contains("Set-cookie: LorviLinMail= ; path=/ ; expires=Fri, 1 Jan 1980", page)
        Assert.Contains("Logged off", page)
    End Sub

    <Fact>
    Public Sub LogoffDeletesAOneTimeMessage()
        ' For ONETIME, Store reads the mailbox id from the message control, not from
        ' MAILBOXID_LIST.
        Dim m = Store("ONETIME")
        Dim page = Login(m)
        Assert.Contains("MESSAGE WILL DELETE AFTER YOU CLOSE THE BROWSER OR LOGOFF", page)
        Assert.Contains("<p>Q3 figures</p>", page)
        ' The logoffmess call gets no passcode, only the cookies set by the login page.
        page = Run("", "mailboxid=" & m.Mb & "&action=logoffmess&option1=" & m.Id, Cookies(page))
        Assert.Contains("Logged off", page)
        Assert.False(Directory.Exists(dir.DataDir & "/MESSAGES/" & m.Id))
    End Sub

    <Fact>
    Public Sub SaveAsEmlCarriesBodyAndAttachments()
        Dim m = Store(files:={"report.txt=numbers"})
        Dim page = Run("", "mailboxid=" & m.Mb & "&action=saveeml&option1=" & m.Id, Cookies(Login(m)))
        Assert.Contains("filename=""MESSAGE.eml""", page)
        Assert.Contains("Q3 figures", page)
        Assert.Contains("name=report.txt", page)
        ' The .eml is built for the reply only and leaves no MESSAGE.eml in the message folder.
        Assert.False(File.Exists(dir.DataDir & "/MESSAGES/" & m.Id & "/MESSAGE.eml"))
    End Sub

    <Fact>
    Public Sub SaveBodyAsText()
        Dim m = Store()
        Dim page = Run("", "mailboxid=" & m.Mb & "&action=savebody&option1=" & m.Id, Cookies(Login(m)))
        Assert.Contains("filename=""ID" & m.Id & "_", page)
        Assert.Contains("From: alice@example.local" & vbCrLf & "Subject: RmlndXJlcw==" & vbCrLf & "<p>Q3 figures</p>", page) ' as stored (SUBJECT:, not SUBJECTB64:)
        ' A subject with quotes, stored as SUBJECTB64:, names the file without them.
        Dim ctl = dir.DataDir & "/MESSAGES/" & m.Id & "/CONTROL"
        Dim lines = New scrypt().Decrypt(File.ReadAllText(ctl).Trim(), AppSettings.sKey).Split({vbCrLf}, 0)
        ' Overwrites the fifth line of the decrypted control, then writes it back encrypted with a
        ' trailing CRLF.
        lines(4) = "SUBJECTB64:" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("The ""Q3"" figures"))
        File.WriteAllText(ctl, New scrypt().Encrypt(String.Join(vbCrLf, lines), AppSettings.sKey) & vbCrLf)
        Assert.Contains("filename=""ID" & m.Id & "_The Q3 figures.txt""" & vbCrLf, Run("", "mailboxid=" & m.Mb & "&action=savebody&option1=" & m.Id, Cookies(Login(m))))
        ' The length counts the bytes sent, so a body with "ü" is not cut short.
        File.WriteAllText(dir.DataDir & "/MESSAGES/" & m.Id & "/BODY", "Zahlen für Q3")
        Call New AesCrypto().EncryptFile(dir.DataDir & "/MESSAGES/" & m.Id & "/BODY", AppSettings.sKey)
        page = Run("", "mailboxid=" & m.Mb & "&action=savebody&option1=" & m.Id, Cookies(Login(m)))
        ' Content-Length must equal the UTF-8 byte count of everything after the header's blank
        ' line. "ü" takes two bytes, so a character count would come out one short.
        Assert.Contains("Content-Length: " & Text.Encoding.UTF8.GetByteCount(page.Substring(page.IndexOf(vbCrLf & vbCrLf) + 4)) & vbCrLf, page)
    End Sub

    <Fact>
    Public Sub SaveForOutlookSendsTheRecipientsMsg()
        ' n + 1 is evaluated before Store raises n, so the file name matches the recipient that
        ' Store makes. After the call, n gives the same name.
        Dim m = Store(files:={"gm" & n + 1 & "@partner.example.msg=MSG-FILE"})
        Dim page = Run("", "mailboxid=" & m.Mb & "&action=saveoutlook&option1=" & m.Id, Cookies(Login(m)))
        ' Content-Length 8 is the length of "MSG-FILE".
        Assert.Contains("filename=""gm" & n & "@partner.example.msg""" & vbCrLf & "Content-Length: 8" & vbCrLf & vbCrLf & "MSG-FILE", page)
    End Sub

    ''' <summary>The reply form, then its post: (form page, post page).</summary>
    Private Function Reply(m As (Mb As String, Id As String)) As (Form As String, Sent As String)
        ' Login and the reply form share one jar, and the post adds the form's cookies to it.
        Dim jar = Cookies(Login(m))
        Dim form = Run("", "mailboxid=" & m.Mb & "&action=reply&option1=" & m.Id, jar)
        Assert.Contains("value=""Re: Figures""", form)
        ' The recipient is copied from the form's recipient field and URL-escaped; the nonce comes
        ' from the form page.
        Dim sent = Run("action=mail&mailboxid=" & m.Mb, "Subject=Re%3A+Figures&Body=Thanks&csrf=" & Nonce(form) &
                       "&sender=alice%40example.local&recipient=" & Uri.EscapeDataString(Text.RegularExpressions.Regex.Match(form, "name=""recipient"" value=""([^""]*)""").Groups(1).Value), Cookies(form, jar))
        Return (form, sent)
    End Function

    <Fact>
    Public Sub ReplyFormGetsAReplyMessageId()
        Dim m = Store()
        Dim form = Reply(m).Form
        ' The reply id is read from the LorviLinReply cookie on the form page and compared as an
        ' integer.
        Dim rid = Text.RegularExpressions.Regex.Match(form, "LorviLinReply=(\d+)").Groups(1).Value
        Assert.True(CInt(rid) > CInt(m.Id))
        Assert.Contains("<p>Q3 figures</p>", form)
    End Sub

    <Fact>
    Public Sub SendReplyBySmtp()
        Dim m = Store()
        Dim before = Directory.GetFiles(mail.Dir).Length
        Assert.Contains("Email Sent OK", Reply(m).Sent)
        ' The reply is taken to be the mail file written last in the sink folder.
        Dim sent = File.ReadAllText(Directory.GetFiles(mail.Dir).OrderBy(Function(f) File.GetLastWriteTime(f)).Last())
        Assert.Contains("gm" & n & "@partner.example", sent)
        Assert.Contains("To: alice@example.local", sent)
    End Sub

    <Fact>
    Public Sub SendReplyHostedStoresItThroughDratavan()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:8931/secctrl/")
        listener.Start()
        ' Relays each request body to dratavan as a CGI post and returns only the part of its
        ' output after the header's blank line.
        Dim serve = Threading.Tasks.Task.Run(Sub()
                                                 Do While listener.IsListening
                                                     Dim ctx = listener.GetContext()
                                                     Dim req = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                                     Dim res = RunCgi(drat, dratWork, "", req)
                                                     Dim b = Text.Encoding.UTF8.GetBytes(res.Substring(res.IndexOf(vbCrLf & vbCrLf) + 4))
                                                     ctx.Response.OutputStream.Write(b, 0, b.Length)
                                                     ctx.Response.Close()
                                                 Loop
                                             End Sub)
        Try
            ' These settings send the reply through the listener above instead of through SMTP.
            File.AppendAllText(dir.InstallDir & "/local.ini", "URL_SecCtrl=http://127.0.0.1:8931/secctrl" & vbCrLf)
            File.AppendAllText(dir.InstallDir & "/server.ini", "HostedService=True" & vbCrLf)
            Dim m = Store()
            Assert.Contains("Email Sent OK", Reply(m).Sent)
            Dim list = New AesCrypto().DecryptStrStr(File.ReadAllText(dir.DataDir & "/CONTROL/MAILBOXID_LIST").Trim(), AppSettings.sKey, True)
            ' Storing the reply through dratavan gives the reply's sender a mailbox entry.
            Assert.Contains("alice@example.local=", list)
        Finally
            ' The non-hosted values are appended again once the test ends, whether it passed or
            ' failed.
            File.AppendAllText(dir.InstallDir & "/local.ini", "URL_SecCtrl=http://127.0.0.1/secctrl" & vbCrLf)
            File.AppendAllText(dir.InstallDir & "/server.ini", "HostedService=False" & vbCrLf)
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SessionCookieMustBeUnchangedAndForThisMailbox()
        Dim m = Store()
        Dim other = Store()
        Dim c = Cookies(Login(m))
        ' A cookie for one mailbox does not open another mailbox's message, so the passcode form
        ' is shown.
        Assert.Contains("name=""passcode""", Run("mailboxid=" & other.Mb & "&action=getmess&messageid=" & other.Id, "", c))
        ' Replaces the two digits right after "LorviLinMail=<id>:" with 23, so the cookie no
        ' longer matches what was issued.
        Dim forged = Text.RegularExpressions.Regex.Replace(c, "(LorviLinMail=\w+:)\d\d", "${1}23")
        Assert.Contains("name=""passcode""", Run("mailboxid=" & m.Mb & "&action=inbox", "", forged))
    End Sub

    <Fact>
    Public Sub MessageOfAnotherMailboxIsRefused()
        Dim m = Store()
        Dim other = Store()
        Dim page = Run("mailboxid=" & m.Mb & "&action=getmess&messageid=" & other.Id, "", Cookies(Login(m)))
        Assert.DoesNotContain("Q3 figures", page)
        ' Only the message id, followed by a line break, is shown; the body is not.
        Assert.Contains(other.Id & "<br>", page)
        ' A passcode login that pairs this mailbox with another mailbox's message also shows no
        ' body.
        Assert.DoesNotContain("Q3 figures", Login((m.Mb, other.Id)))
    End Sub
End Class
