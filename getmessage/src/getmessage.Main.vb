Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Imports HtmlAgilityPack

Partial Module getmessage
    ''' <summary>
    ''' getmessage.exe: the CGI start of secure-mail pickup (/secmail). Reads the settings, the
    ''' request (query, form body, cookies), logs the recipient in by the LorviLinMail cookie or by
    ''' mailbox id + passcode, and runs the handler the action names.
    ''' </summary>
    Sub Main()
        On Error GoTo L0
        RevertToSelf()
        mydebug.sDebugFile = "getmessage.txt"
        ' If the settings cannot be read, a bare HTML response carrying the encoded error text is
        ' sent and nothing else runs.
        If env.getconfig(env.DebugType.Debug_getmessage, "", False) = False Then
            mydebug.message("a", "main.call to env.getconfig failed", "")
            Console.Write("Content-Type: text/html" & vbCrLf & vbCrLf & HttpUtility.HtmlEncode(env.sErrorMessage))
            Exit Sub
        End If
        mydebug.bDebug = env.bDebug
        envm.getconfig("1")
        log.CallingProcess = "getmessage"

        sHtmlDir = env.sDirData & "\SECMAILTEMPLATE"
        sMessageDir = env.sDirData & "\MESSAGES"
        sMailBoxDir = env.sDirData & "\MAILBOX"
        sControlDir = env.sDirData & "\CONTROL"
        sTemplateMail = env.sDirData & "\MAILTEMPLATE\RecordedDelivery.txt"
        sTemplateMail2 = env.sDirData & "\MAILTEMPLATE\PickupLocked.txt"
        ' The value is appended to every Set-cookie header, so cookies are marked secure only over
        ' HTTPS.
        If Environ("HTTPS") = "on" Then sSecure = "secure" Else sSecure = ""
        oMessage.sMessageDir = sMessageDir
        oMessage.sMailBoxDir = sMailBoxDir
        message = oMessage

        ' The form body (a POST) is added to the query, so fields are read from one string
        sQueryString = Environ("QUERY_STRING")
        ' Val of a missing header gives 0, so requests without a body skip the read.
        lContent_Length = Val(Environ("CONTENT_LENGTH"))
        bIsPost = (Environ("REQUEST_METHOD") = "POST")
        If lContent_Length > 0 Then
            ' An upper bound of lContent_Length - 1 sizes the buffer to exactly lContent_Length
            ' bytes.
            Dim bytBody(lContent_Length - 1) As Byte
            Dim iRead As Integer = 0
            Dim stdin As Stream = Console.OpenStandardInput()
            ' Read may return fewer bytes than asked for, so the loop repeats until the whole body
            ' arrives or the stream ends. Decoding then uses only the iRead bytes actually
            ' received.
            Do While iRead < lContent_Length
                Dim n As Integer = stdin.Read(bytBody, iRead, lContent_Length - iRead)
                If n <= 0 Then Exit Do
                iRead += n
            Loop
            sPostData = Encoding.GetEncoding(env.sStringEncoding).GetString(bytBody, 0, iRead)
            ' Because getfield keeps the last match, a form field overrides a query field of the
            ' same name. For example, a query with action=inbox and a body with action=getmess
            ' gives getmess.
            sQueryString = sQueryString & "&" & sPostData
        Else
            sPostData = ""
        End If
        mydebug.message("a", "main.QUERY_STRING and form=" & sQueryString, "")

        ' The mailbox id and action are used as sent, while option2 and the passcode are
        ' URL-decoded.
        sMailBoxID = getfield("mailboxid")
        sAction = getfield("action")
        sOption(1) = getfield("option1")
        ' messageid is accepted as another name for option1 when option1 is absent.
        If sOption(1) = "" Then sOption(1) = getfield("messageid")
        sOption(2) = MyURLDecode(getfield("option2"))
        sPasscode = MyURLDecode(getfield("passcode"))
        sNonce = getfield("csrf")
        mydebug.message("a", "main.mailboxid=" & sMailBoxID & " action=" & sAction & " option1=" & sOption(1) & " option2=" & sOption(2), "")

        ' Cookies: LorviLinMail (session), LorviLin3 (recipient:messageid), LorviLinReply, LorviLinMailNonce
        For Each sPart As String In Split(Environ("HTTP_COOKIE"), ";")
            ' Each cookie is split at its first "=" and both parts are trimmed, and cookies with
            ' other names are ignored.
            If InStr(sPart, "=") > 0 Then
                sTmp = Trim(Mid(sPart, InStr(sPart, "=") + 1))
                Select Case Trim(Left(sPart, InStr(sPart, "=") - 1))
                    Case "LorviLinMail" : sLorviLin = sTmp
                    Case "LorviLin3" : sLorviLin3 = sTmp
                    Case "LorviLinReply" : sMessageIDReply = sTmp
                    Case "LorviLinMailNonce" : sCookieNonce = sTmp
                End Select
            End If
        Next

        ' Any answer other than FALSE from check_cookie is accepted as a live session. Only
        ' without one are the mailbox id and passcode checked.
        If check_cookie(sLorviLin, env.iMailInactive, sMailBoxID) <> "FALSE" Then
            bLoginOK = True
        ElseIf sPasscode <> "" And sMailBoxID <> "" Then
            sTmp = checkpasscode(sMailBoxID, sOption(1), sPasscode)
            mydebug.message("a", "main.checkpasscode returned " & sTmp, "")
            If Left(sTmp, 9) = "OK,AUTHOK" Then
                bAuth = True
                bLoginOK = True
                sLorviLin3 = Mid(sTmp, InStr(sTmp, "REP=") + 4) & ":" & sOption(1)
            Else
                sError = "Access denied"
            End If
        End If
        ' Without a session or a correct passcode the login page is shown again, refilled with the
        ' IDs and any error text.
        If Not bLoginOK Then
            sHTML = getfile(sHtmlDir & "\login.htm")
            sHTML = Replace(sHTML, "$MAILBOXID$", secommon.webdisplay(sMailBoxID))
            sHTML = Replace(sHTML, "$MESSAGEID$", secommon.webdisplay(sOption(1)))
            sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", sError)
            send_data(sHTML)
            Exit Sub
        End If
        ' The recipient is the text before the first colon of LorviLin3.
        If InStr(sLorviLin3, ":") > 0 Then sThisRecipient = Left(sLorviLin3, InStr(sLorviLin3, ":") - 1)
        sCookie = "LorviLin3=" & sLorviLin3

        Select Case sAction
            Case "getmess" : goGETMESS()
            Case "attachment" : goATTACTMENT(sOption(2), True)
            Case "inbox" : goINBOX()
            Case "delete" : goDELETE()
            Case "Delete+Selected" : goDELETESELECTED()
            Case "logoff" : goLOGOFF()
            Case "logoffmess" : goLOGOFFMESS()
            Case "saveeml" : goSAVEEML()
            Case "savebody" : goSAVEBody()
            Case "saveoutlook" : goSAVEOutlook()
            Case "reply" : goREPLY()
            Case "mail" : goMAIL()
            ' An unknown or missing action shows the inbox.
            Case Else : goINBOX()
        End Select
        Exit Sub
' Errors in Main are logged and execution resumes at the following statement.
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "main.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>The last value of a query or form field, as sent (not decoded).</summary>
    Private Function getfield(ByVal sName As String) As String
        getfield = ""
        For Each sPart As String In Split(sQueryString, "&")
            ' The test requires the exact name followed by "=", so mailboxid does not match
            ' mailboxid2=.
            If Left(sPart, Len(sName) + 1) = sName & "=" Then getfield = Mid(sPart, Len(sName) + 2)
        Next
    End Function

    Private Function MyURLDecode(ByVal sText As String) As String
        ' The body was decoded with the same configured encoding, so escaped bytes are read back
        ' consistently.
        Return HttpUtility.UrlDecode(sText, Encoding.GetEncoding(env.sStringEncoding))
    End Function

    ''' <summary>A subject stored as base64 of its UTF-8 text.</summary>
    Private Function seBase64Decode(ByVal sText As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(sText))
    End Function

    ''' <summary>A fresh nonce for each page: sent as the LorviLinMailNonce cookie, and put in the page's forms ($CSRF$).</summary>
    Private Sub SetNonceCookie()
        ' 16 random bytes give a 32-character hex nonce once BitConverter's dashes are removed.
        Dim bytes(15) As Byte
        Using rng As New RNGCryptoServiceProvider
            rng.GetBytes(bytes)
        End Using
        sNonce = BitConverter.ToString(bytes).Replace("-", "")
        ' A header line, so it must be written before the blank line that ends the response
        ' headers.
        Console.Write("Set-cookie: LorviLinMailNonce=" & sNonce & "; path=/; HttpOnly; " & sSecure & vbCrLf)
    End Sub
End Module

''' <summary>Makes a mail body safe to show inside the pickup page: no scripts, frames, plug-ins or script links.</summary>
Friend Class HtmlClean
    Friend Shared Function CleanHTML(ByVal sHTML As String) As String
        Dim doc As New HtmlDocument
        doc.LoadHtml(sHTML)
        ' ToList takes a snapshot so nodes can be removed while they are being walked.
        For Each node In doc.DocumentNode.Descendants.ToList
            ' Removing a node removes everything nested in it, so content inside a script or frame
            ' is dropped too.
            If {"script", "iframe", "frame", "object", "embed"}.Contains(node.Name) Then
                node.Remove()
            Else
                For Each att In node.Attributes.ToList
                    ' Attributes whose names start with on (event handlers) are removed, and so is
                    ' any value that starts with javascript: after trimming and lowercasing.
                    If att.Name.StartsWith("on") OrElse att.Value.Trim.ToLower.StartsWith("javascript:") Then att.Remove()
                Next
            End If
        Next
        Return doc.DocumentNode.OuterHtml
    End Function
End Class
