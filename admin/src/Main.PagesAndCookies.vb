Imports System.Threading
Imports System.Web
Imports System.IO
Imports System.Collections.Specialized

Partial Module Main
    ''' <summary>
    ''' Returns True when the key is absent or its value is empty or only whitespace, so callers can
    ''' test one condition before reading a query value.
    ''' </summary>
    Function IsNullOrBlank(ByVal nvc As NameValueCollection, ByVal param As String) As Boolean
        If nvc(param) Is Nothing OrElse String.IsNullOrWhiteSpace(nvc(param)) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds the page shell that screen handlers wrap around their own content through $CONTENT$.
    ''' It joins the shared container, header, nav and footer, fills the licence or version fields,
    ''' the menu, the help link, the pending status message and the new-version banner, and returns
    ''' the HTML with $CONTENT$ and $SENONCE$ still unfilled.
    ''' </summary>
    Public Function GetTemplate(ByVal ActivePage As String, Optional ByVal bCheckLicence As Boolean = True) As String
        On Error GoTo ErrorHandler
        mydebug.message("a", "getTemplate.started", "")
        Dim sHTML As String
        sHTML = ""
        Dim sContainer As String
        mydebug.message("a", "getTemplate.getting container html", "")
        ' Each shared piece is fetched for the current template set and administrator, so a
        ' template can differ per domain.
        sContainer = secommon.GetMultiDomainTemplate(sTemplate, "shared\container.html", sAdministrator)
        Dim sHeader As String
        mydebug.message("a", "getTemplate.getting header html", "")
        sHeader = secommon.GetMultiDomainTemplate(sTemplate, "shared\header.html", sAdministrator)
        Dim sFooter As String
        mydebug.message("a", "getTemplate.getting footer html", "")
        sFooter = secommon.GetMultiDomainTemplate(sTemplate, "shared\footer.html", sAdministrator)
        Dim sNav As String
        mydebug.message("a", "getTemplate.getting nav html", "")
        sNav = secommon.GetMultiDomainTemplate(sTemplate, "shared\nav.html", sAdministrator)
        ' Header, nav and footer are markup, so they go in with plain String.Replace. Values
        ' filled later go through secommon.SafeHTMLReplace instead.
        sHTML = sContainer
        sHTML = sHTML.Replace("$HEADER$", sHeader)
        sHTML = sHTML.Replace("$NAV$", sNav)
        sHTML = sHTML.Replace("$FOOTER$", sFooter)
        sHTML = sHTML.Replace("$BASEURL$", "/secadmin/")

        ' With the check on, dolicense fills the licence placeholders. Without it, each
        ' placeholder it would fill is blanked here and only $VERSION$ gets a value, so no raw
        ' $...$ token is left on pages such as the error screen.
        If bCheckLicence = True Then
            mydebug.message("a", "getTemplate.calling dolicense", "")
            sHTML = dolicense(sHTML, True, "1")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$WARNING$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$CUSTOMERID$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$USED$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICU$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$MUSED$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICE$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$ICEUSED$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICICE$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$ICEDAYS$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICD$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$VERSION$", AppEnvironment.sVersion)
        End If

        ' The menu is built after the licence step and is given ActivePage so it can mark the
        ' current screen.
        sHTML = ConstructMenu(sHTML, ActivePage)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$HELPURL$", sHelpURL)

        mydebug.message("a", "getTemplate.sMessage = " & sMessage, "")

        ' The message prefix picks the alert style. "OK saved" gives success, "$SUCCESS$Saved"
        ' gives success with the token removed, "Warning: low" gives warning in any case, any
        ' other text gives danger, and a blank message gives none.
        Dim sMessageType As String
        sMessageType = "none"
        If Not String.IsNullOrWhiteSpace(sMessage) Then
            If sMessage.StartsWith("OK") Then
                sMessageType = "success"
            ElseIf sMessage.StartsWith("$SUCCESS$") Then
                sMessageType = "success"
                sMessage = secommon.SafeHTMLReplace(sMessage, "$SUCCESS$", "")
            ElseIf sMessage.ToLower.StartsWith("warning") Then
                sMessageType = "warning"
            Else
                sMessageType = "danger"
            End If
        End If

        sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", sMessage.Trim)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE2$", sMessage2.Trim)
        mydebug.message("a", "goCONFIG.sMessageType = " & sMessageType, "")
        sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGETYPE$", sMessageType)

        sHTML = secommon.SafeHTMLReplace(sHTML, "$USERNAME$", sAdministrator)
        ' Both messages are cleared once placed. A later send_data therefore finds sMessage empty
        ' and sends the expiring message cookie rather than carrying the same text to the next
        ' page.
        sMessage = ""
        sMessage2 = ""
        Dim LatestVersion As secommon.LatestVersion

        ' The banner is shown only when the version recorded in the data folder is newer than the
        ' running one. Otherwise its container gets the "hidden" class.
        LatestVersion = secommon.ReadLatestVersion(AppEnvironment.sDirData)
        Dim bNewVersion As Boolean
        bNewVersion = secommon.IsVersionNewer(AppEnvironment.sVersion, LatestVersion.Version)
        If bNewVersion = True Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$NEWVERSIONDOWNLOAD$", LatestVersion.DownloadURL)
            sHTML = secommon.SafeHTMLReplace(sHTML, "$NEWVERSIONSHOW$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$NEWVERSION$", LatestVersion.Version)
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$NEWVERSIONSHOW$", "hidden")
        End If

        Return sHTML


' On error the handler logs and resumes after the failing statement, so the page is still returned
' with whatever was filled so far.
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "getTemplate.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Writes a CGI response to standard output: headers as plain console text, a blank line, then
    ''' the body in the configured encoding. A blank sHTML with a non-blank sRedirectLocation sends
    ''' a redirect. Otherwise sHTML is sent as the page, with $SENONCE$ filled in.
    ''' </summary>
    Public Sub send_data(ByRef sHTML As String, Optional ByVal sRedirectLocation As String = "")
        On Error GoTo ErrorHandler
        Dim sThreadId As String
        sThreadId = "[" & Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim outputEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)

        mydebug.message("a", sThreadId & "send_data.Redirect location = " & sRedirectLocation, "")
        Dim sCookie As String

        sCookie = ""
        ' A pending status message travels to the next request in an encrypted, URL-encoded,
        ' HttpOnly cookie. The secure flag is left off only when the HTTPS server variable is
        ' exactly "off".
        If Not String.IsNullOrWhiteSpace(sMessage) Then

            If Environ("HTTPS") = "off" Then
                sSecure = ""
            Else
                sSecure = " secure"
            End If
            Dim sEMESSAGE As String
            Dim sEMESSAGEURL As String
            sEMESSAGE = _aesCipher.EncryptStrStr(sMessage, AppEnvironment.sKey, True)
            sEMESSAGEURL = seURLEncode(sEMESSAGE)
            sCookie = "LorviLinMessage=" & sEMESSAGEURL & "; path=/secadmin; HttpOnly; " & sSecure
        Else
            ' With no message, an empty value and an expiry in the past tell the browser to drop
            ' any earlier message cookie.
            sCookie = "LorviLinMessage= ; path=/secadmin ; expires=Fri, 1 Jan 1980 1:00:00"
        End If
        ' The redirect branch has to run before any body is written, because the Location header
        ' must come before the blank line that ends the headers.
        If String.IsNullOrWhiteSpace(sHTML) And Not String.IsNullOrWhiteSpace(sRedirectLocation) Then
            Console.Write("Location: " & sRedirectLocation & vbCrLf)
            Console.Write("Content-Type: text/html; charset=" & AppEnvironment.sStringEncoding & vbCrLf)
            ' bDelCookie clears the session and nonce cookies, as on logout. Otherwise
            ' create_cookie writes a fresh session cookie stamped with the current time, which is
            ' what restarts the inactivity timer on every response.
            If bDelCookie = True Then
                Console.Write("Set-cookie: LorviLinAdmin= ; path=/secadmin ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)
                Console.Write("Set-cookie: LorviLinNonce= ; path=/secadmin ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)
            Else
                create_cookie(sAdministrator)
            End If

            Console.Write("Set-cookie: " & sCookie & vbCrLf)
            Console.Write(vbCrLf & vbCrLf)
            ' The short link body is for clients that do not follow the Location header.
            Dim sw2 = New StreamWriter(Console.OpenStandardOutput(), outputEnc)
            sw2.Write("<a href=""" & sRedirectLocation & """>Moved</a>")
            sw2.Close()
        Else
            ' The nonce is placed into the page so that forms and links can send it back with the
            ' next request.
            sHTML = secommon.SafeHTMLReplace(sHTML, "$SENONCE$", sCookieNonce)
            If bDelCookie = True Then
                Console.Write("Set-cookie: LorviLinAdmin= ; path=/secadmin ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)
                Console.Write("Set-cookie: LorviLinNonce= ; path=/secadmin ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)
            Else
                create_cookie(sAdministrator)
            End If

            Console.Write("Set-cookie: " & sCookie & vbCrLf)
            ' These headers keep the admin pages out of foreign frames and out of caches.
            Console.Write("X-Frame-Options: SAMEORIGIN" & vbCrLf)
            Console.Write("Content-Type: text/html; charset=" & AppEnvironment.sStringEncoding & vbCrLf)
            Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf & vbCrLf)

            Dim sw = New StreamWriter(Console.OpenStandardOutput(), outputEnc)
            sw.Write(sHTML)
            sw.Close()
        End If

        Exit Sub
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadId & "send_data.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Sends a fragment for a script request. It fills the nonce and writes only framing, type and
    ''' cache headers, with no session or message cookies, so the session timestamp is not renewed
    ''' here.
    ''' </summary>
    Public Sub send_ajax_data(ByRef sHTML As String)
        On Error GoTo ErrorHandler
        Dim sThreadId As String
        sThreadId = "[" & Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim outputEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$SENONCE$", sCookieNonce)

        Console.Write("X-Frame-Options: SAMEORIGIN" & vbCrLf)
        Console.Write("Content-Type: text/html; charset=" & AppEnvironment.sStringEncoding & vbCrLf)
        Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf & vbCrLf)

        Dim sw = New StreamWriter(Console.OpenStandardOutput(), outputEnc)
        sw.Write(sHTML)
        sw.Close()

        Exit Sub
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadId & "send_ajax_data.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' sMobile is ByRef, but it is only read here.
    ''' </summary>
    Public Function sendauthcode3(ByRef sMobile As String) As String
        'Sends a new passcode by SMS to the mobile number passed in
        'returns the random 6 digit code, or ###### if the SMS could not be queued
        On Error GoTo ErrorHandler
        Dim strcode As String
        strcode = oCrypt.Random(6)
        mydebug.message("a", "sendauthcode3.Authentication Code generated", "")
        Dim sSmsMessage As String
        ' sMailboxID is module state and must be set before this call.
        sSmsMessage = "KEEP THIS PASSCODE! Your MailBoxID (" & sMailboxID & ") has a new Passcode: " & strcode
        Dim sSMS As String
        sSMS = "FLAG AUTH" & vbCrLf
        sSMS = sSMS & "MOBILE_NUMBER " & sMobile & vbCrLf
        sSMS = sSMS & "MESSAGE " & sSmsMessage & vbCrLf
        Dim sSMSId As String
        ' The request is a CRLF-separated block with FLAG, MOBILE_NUMBER and MESSAGE lines.
        ' secommon.writesmsid hands it on and returns "ERROR" when it cannot be queued.
        sSMSId = secommon.writesmsid(sSMS)
        If sSMSId = "ERROR" Then
            Return "######"
        End If
        mydebug.message("a", "sendauthcode3.returning code", "")
        Return strcode
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "sendauthcode3.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Reads the whole file with StreamReader's default encoding detection, not
    ''' AppEnvironment.sStringEncoding. It has no handler, so a missing file raises into the
    ''' caller's error handler.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        'returns a file
        Dim sr2 As StreamReader = New StreamReader(sFile)
        mydebug.message("a", "getfile.opening file " & sFile, "")
        getfile = sr2.ReadToEnd()
        sr2.Close()
    End Function
    Private Sub putfile(ByRef sFile As String, ByRef sData As String)
        'writes a file
        Dim outputEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        ' The second argument True opens the file for appending, so sData is added after any
        ' existing content rather than replacing it.
        Dim objWriter As New System.IO.StreamWriter(sFile, True, outputEnc)
        objWriter.Write(sData)
        objWriter.Close()
    End Sub
    ''' <summary>
    ''' Shows the error screen and then ends the process, so no code after a Senderror call runs in
    ''' that request.
    ''' </summary>
    Private Sub Senderror(ByRef sError As String, Optional ByRef bCheckLicense As Boolean = False)
        On Error GoTo ErrorHandler
        mydebug.message("a", "Senderror.Called", "")
        mydebug.message("a", "Senderror.Check licence = " & bCheckLicense, "")
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "error.html", sAdministrator)
        PageHtml = dolicense(PageHtml, bCheckLicense, "1")
        ' When dolicense returns "ERROR", this sub exits without sending anything or ending the
        ' process.
        If PageHtml = "ERROR" Then Exit Sub
        ' The error template marks the insertion point with the "<!$ERROR$>" token.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "<!$ERROR$>", sError)
        Dim sScreenHTML As String
        sScreenHTML = GetTemplate("error", bCheckLicense)
        PageHtml = sScreenHTML.Replace("$CONTENT$", PageHtml)
        send_data(PageHtml)
        ' Environment.Exit stops the program once the response is written, so callers need no
        ' further checks.
        Environment.Exit(0)
        Exit Sub
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "Senderror.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    Function seURLDecode(ByRef StringToDecode As String) As String
        On Error GoTo ErrorHandler
        'decodes a URL
        Dim outputEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        ' Decoding uses the configured encoding, so percent-escaped bytes map to characters the
        ' same way the pages were encoded.
        seURLDecode = HttpUtility.UrlDecode(StringToDecode, outputEnc)
        Exit Function
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "seURLDecode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    Function seURLEncode(ByRef StringToEncode As String) As String
        On Error GoTo ErrorHandler
        'encodes a URL
        Dim outputEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        ' HttpUtility.UrlEncode turns spaces into "+" and other reserved characters into lowercase
        ' escapes. For example "a b:c" becomes "a+b%3ac", which keeps ":" from splitting cookie
        ' values.
        seURLEncode = HttpUtility.UrlEncode(StringToEncode, outputEnc)
        Exit Function
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "seURLEncode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Checks a session cookie value of the form user:hhmmss:ddMMyyyy:status:ip:data:hash. It is
    ''' valid when it is within iInactive minutes of its timestamp, was issued to the same remote
    ''' address (unless bSkipHostCheck is set), and its hash matches. Each failure writes an
    ''' AccessDenied audit entry and returns False, and an empty value returns False with no entry.
    ''' </summary>
    Private Function check_cookie(ByVal sLorviLin As String, ByVal iInactive As Integer) As Boolean
        On Error GoTo ErrorHandler
        mydebug.message("a", "Check_cookie.Running check_cookie Function", "")
        Dim bCheck_cookie As Boolean
        bCheck_cookie = False
        If sLorviLin <> "" Then
            Dim sSplitCookie() As String
            sSplitCookie = Split(sLorviLin, ":")
            ' This local sAdministrator shadows the module-level one, so the cookie's user name is
            ' used only for the audit entries.
            Dim sAdministrator As String
            sAdministrator = sSplitCookie(0)
            ' UBound 6 means exactly seven fields, the layout create_cookie writes.
            If UBound(sSplitCookie) = 6 Then

                Dim dDateNow As Date = DateTime.Now()
                mydebug.message("a", "Check_cookie.Current Time=" & dDateNow.ToString(), "")
                ' The date field is read as day, month and year from positions 0, 2 and 4, and the
                ' time field as hour, minute and second. The substrings are converted to integers
                ' when passed to the Date constructor.
                Dim dDateCook As New Date(sSplitCookie(2).Substring(4, 4), sSplitCookie(2).Substring(2, 2), _
                                          sSplitCookie(2).Substring(0, 2), sSplitCookie(1).Substring(0, 2), _
                                          sSplitCookie(1).Substring(2, 2), sSplitCookie(1).Substring(4, 2))
                mydebug.message("a", "Check_cookie.Cookie Time=" & dDateCook.ToString(), "")
                ' For example, a cookie stamped "093000" with iInactive 20 is accepted until just
                ' before 09:50 on its date.
                Dim dDateCookPlus As Date = dDateCook.AddMinutes(iInactive)
                mydebug.message("a", "Check_cookie.Cookie Time Plus Timeout=" & dDateCookPlus.ToString(), "")
                If dDateNow < dDateCookPlus Then
                    mydebug.message("a", "Check_cookie.Session cookie hasn't timed out", "")
                    mydebug.message("a", "Check_cookie.RemoteIP in cookie=" & secommon.seURLDecode(sSplitCookie(4)), "")
                    mydebug.message("a", "Check_cookie.RemoteIP from IIS=" & secommon.seURLDecode(sRemote_IP), "")
                    mydebug.message("a", "Check_cookie.env.bSkipHostCheck=" & AppEnvironment.bSkipHostCheck, "")
                    ' The address is compared exactly as stored. bSkipHostCheck lets a cookie pass
                    ' from a changed address.
                    If sSplitCookie(4) = sRemote_IP Or AppEnvironment.bSkipHostCheck Then
                        mydebug.message("a", "Check_cookie.RemoteIP Address is OK", "")
                        ' The admin data field is copied into AppEnvironment.sAdminDataEnc, from
                        ' where create_cookie puts it into the next cookie.
                        AppEnvironment.sAdminDataEnc = sSplitCookie(5)
                        mydebug.message("a", "Check_cookie.Data to ReHash=" & sSplitCookie(0) & ":" & sSplitCookie(1) & ":" & sSplitCookie(2) & ":" & sSplitCookie(3) & ":" & sSplitCookie(4) & ":" & sSplitCookie(5), "")
                        Dim reHash As String
                        ' The hash is rebuilt over the first six fields joined by ":", with the
                        ' key appended and no separator. This is the same string create_cookie
                        ' hashed.
                        reHash = oCrypt.HashSha1(sSplitCookie(0) & ":" & sSplitCookie(1) & ":" & sSplitCookie(2) & ":" & sSplitCookie(3) & ":" & sSplitCookie(4) & ":" & sSplitCookie(5) & AppEnvironment.sKey)
                        mydebug.message("a", "Check_cookie.Rehash computed", "")
                        If reHash = sSplitCookie(6) Then
                            mydebug.message("a", "Check_cookie.Hash checked out OK", "")
                            bCheck_cookie = True
                        Else
                            mydebug.message("a", "Check_cookie.Hash failed!, cookie has been changed!", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "LorviLin Cookie Has Been Tampered With!", AuditLog.AlertType.None)
                            bCheck_cookie = False
                        End If
                    Else
                        mydebug.message("a", "Check_cookie.IP Address changed, cookie has been stolen!", "")
                        log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "LorviLin Cookie Has Been Stolen!", AuditLog.AlertType.None)
                        bCheck_cookie = False
                    End If
                Else
                    mydebug.message("a", "Check_cookie.Session cookie timed out!", "")
                    log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "LorviLin Cookie Timed Out", AuditLog.AlertType.None)
                    bCheck_cookie = False
                End If
            Else
                mydebug.message("a", "Check_Cookie.Cookie has been Truncated, there should be 4 fields", "")
                log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "LorviLin Cookie Truncated", AuditLog.AlertType.None)
                bCheck_cookie = False
            End If
        End If

        mydebug.message("a", "Check_cookie.Returning " & bCheck_cookie, "")
        check_cookie = bCheck_cookie
        Exit Function

ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "Check_cookie.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' A shorter variant for cookies of the form user:hhmmss:ddMMyyyy:status:hash. It has no
    ''' address or admin data fields, so it runs only the timeout and hash checks.
    ''' </summary>
    Private Function check_cookie_local(ByVal sLorviLin As String, ByVal iInactive As Integer) As Boolean
        On Error GoTo ErrorHandler
        mydebug.message("a", "check_cookie_local.Running check_cookie Function", "")
        Dim bCheck_cookie As Boolean
        bCheck_cookie = False
        If sLorviLin <> "" Then
            Dim sSplitCookie() As String
            sSplitCookie = Split(sLorviLin, ":")
            Dim sAdministrator As String
            sAdministrator = sSplitCookie(0)
            ' UBound 4 means exactly five fields.
            If UBound(sSplitCookie) = 4 Then

                Dim dDateNow As Date = DateTime.Now()
                mydebug.message("a", "check_cookie_local.Current Time=" & dDateNow.ToString(), "")
                Dim dDateCook As New Date(sSplitCookie(2).Substring(4, 4), sSplitCookie(2).Substring(2, 2), _
                                          sSplitCookie(2).Substring(0, 2), sSplitCookie(1).Substring(0, 2), _
                                          sSplitCookie(1).Substring(2, 2), sSplitCookie(1).Substring(4, 2))
                mydebug.message("a", "check_cookie_local.Cookie Time=" & dDateCook.ToString(), "")
                Dim dDateCookPlus As Date = dDateCook.AddMinutes(iInactive)
                mydebug.message("a", "check_cookie_local.Cookie Time Plus Timeout=" & dDateCookPlus.ToString(), "")
                If dDateNow < dDateCookPlus Then
                    mydebug.message("a", "check_cookie_local.Session cookie hasn't timed out", "")

                    mydebug.message("a", "check_cookie_local.Hash in cookie=" & sSplitCookie(4), "")
                    mydebug.message("a", "check_cookie_local.Data to ReHash=" & sSplitCookie(0) & ":" & sSplitCookie(1) & ":" & sSplitCookie(2) & ":" & sSplitCookie(3), "")
                    Dim reHash As String
                    ' The hash covers the first four fields joined by ":" followed by the key.
                    reHash = oCrypt.HashSha1(sSplitCookie(0) & ":" & sSplitCookie(1) & ":" & sSplitCookie(2) & ":" & sSplitCookie(3) & AppEnvironment.sKey)
                    mydebug.message("a", "check_cookie_local.Rehash computed", "")

                    If reHash = sSplitCookie(4) Then
                        mydebug.message("a", "check_cookie_local.Hash checked out OK", "")
                        bCheck_cookie = True
                    Else
                        mydebug.message("a", "check_cookie_local.Hash failed!, cookie has been changed!", "")
                        log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "LorviLin Cookie Has Been Tampered With!", AuditLog.AlertType.None)
                        bCheck_cookie = False
                    End If
                Else
                    mydebug.message("a", "check_cookie_local.Session cookie timed out!", "")
                    log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "LorviLin Cookie Timed Out", AuditLog.AlertType.None)
                    bCheck_cookie = False
                End If
            Else
                mydebug.message("a", "check_cookie_local.Cookie has been Truncated, there should be 4 fields", "")
                log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "LorviLin Cookie Truncated", AuditLog.AlertType.None)
                bCheck_cookie = False
            End If
        End If

        mydebug.message("a", "check_cookie_local.Returning " & bCheck_cookie, "")
        check_cookie_local = bCheck_cookie
        Exit Function

ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "check_cookie_local.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Writes the session cookie header straight to the console and returns no value. It must
    ''' therefore be called while headers are still being written, as send_data does.
    ''' </summary>
    Private Function create_cookie(ByVal sUserID As String) As String
        On Error GoTo ErrorHandler
        Dim sCookie As String
        sCookie = ""
        Dim sCookieData As String
        Dim dDateTime As DateTime = DateTime.Now()
        Dim sHourDate As String
        ' Each part is zero-padded to two digits. For example 9:05 gives "0905", and seconds are
        ' always "00", so the timeout counts from the start of the minute.
        sHourDate = dDateTime.Hour
        If sHourDate < 10 Then
            sHourDate = "0" & sHourDate
        End If
        Dim sMinDate As String
        sMinDate = dDateTime.Minute
        If sMinDate < 10 Then
            sMinDate = "0" & sMinDate
        End If
        Dim sTimeDate As String
        sTimeDate = sHourDate & sMinDate & "00"
        mydebug.message("a", "create_cookie.Time=" & sTimeDate, "")
        Dim sMonthDate As String
        sMonthDate = dDateTime.Month
        If sMonthDate < 10 Then
            sMonthDate = "0" & sMonthDate
        End If
        Dim sDayDate As String
        sDayDate = dDateTime.Day
        If sDayDate < 10 Then
            sDayDate = "0" & sDayDate
        End If
        Dim sDateDate As String
        ' The date field is ddMMyyyy, the layout check_cookie reads back.
        sDateDate = sDayDate & sMonthDate & dDateTime.Year
        mydebug.message("a", "create_cookie.Date=" & sDateDate, "")

        ' The first matching role wins: full admin gives "ADMIN", helpdesk gives "HELPDESK" plus
        ' the domain number, log admin gives "LOG" plus the domain number, and anything else gives
        ' "CONFIG".
        If bFullAdmin Then
            sAdminStatus = "ADMIN"
        Else
            If bHelpDeskAdmin Then
                sAdminStatus = "HELPDESK" & sHelpdeskAdmin_DomainNumber
            Else
                If bLogAdmin Then
                    sAdminStatus = "LOG" & sHelpdeskAdmin_DomainNumber
                Else
                    sAdminStatus = "CONFIG"
                End If
            End If
        End If

        ' The remote address and admin data are included so that check_cookie can test the address
        ' and restore the data.
        sCookieData = sUserID & ":" & sTimeDate & ":" & sDateDate & ":" & sAdminStatus & ":" & sRemote_IP & ":" & AppEnvironment.sAdminDataEnc
        mydebug.message("a", "create_cookie.Cookie Data =" & sCookieData, "")

        'to add a integrity to the cookie and to seal it we create a signature
        Dim sCookieHash As String
        ' The hash is taken over the data with AppEnvironment.sKey appended. A change to any field
        ' without the key no longer matches in check_cookie.
        sCookieHash = oCrypt.HashSha1(sCookieData & AppEnvironment.sKey)
        'add the hash to the cookie and URL encode it
        Dim sCookieValue As String
        ' The whole value, hash included, is URL-encoded, so its ":" separators travel as "%3a" in
        ' the header.
        sCookieValue = seURLEncode(sCookieData & ":" & sCookieHash)
        If (Environ("HTTPS") = "off") Then
            sSecure = ""
        Else
            sSecure = " secure"
        End If
        sCookie = "LorviLinAdmin=" & sCookieValue & "; path=/secadmin; HttpOnly; " & sSecure
        mydebug.message("a", "create_cookie.Cookie created", "")
        ' The secure flag follows the same HTTPS test as the message cookie in send_data.
        Console.Write("Set-cookie: " & sCookie & vbCrLf)

        Exit Function
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "create_cookie.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
End Module
