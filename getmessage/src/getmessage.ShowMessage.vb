' Builds the CGI response for one stored message and streams its attachments, all from files in a
' per-message folder under sMessageDir. goGETMESS decrypts the CONTROL file, reads its key:value
' lines, and may mail a recorded-delivery notice and rewrite CONTROL. It then fills the
' placeholders in message.htm, adds a button and a script function per attachment, and appends the
' decrypted, cleaned BODY and message2.htm. send_data writes the headers and page to standard
' output. goATTACTMENT sends one file as a download, decrypting it first when asked.
Imports System.IO
Imports System.Text
Partial Module getmessage
    Dim message As Message
    ''' <summary>
    ''' Filters the names Dir returns for a message folder: the dot entries, the CONTROL, SUBJECT,
    ''' BODY and MESSAGE.msg files with their _SECRYPT forms, and temporary decrypted copies are not
    ''' offered as attachments.
    ''' </summary>
    Private Function IsAttachment(ByVal f As String) As Boolean
        If f = "." Then Return False
        If f = ".." Then Return False
        If f = "CONTROL" Then Return False
        If f = "CONTROL_SECRYPT" Then Return False
        If f = "SUBJECT" Then Return False
        If f = "SUBJECT_SECRYPT" Then Return False
        If f = "BODY" Then Return False
        If f = "BODY_SECRYPT" Then Return False
        If f = "MESSAGE.msg" Then Return False
        If f = "MESSAGE.msg_SECRYPT" Then Return False
        If f.EndsWith(".msg_SECRYPT") Then Return False '2014/09/06
        If Microsoft.VisualBasic.Right(f, 11) = "tmplorvilin" Then Return False 'OK its a duplicated attachment, so remove it !
        Return True
    End Function
    Private Sub goGETMESS()
        On Error GoTo L0
        mydebug.message("a", "goGETMESS.----- Processing Action getmess ------------")

        ' An unknown or invalid ID skips the page and goes to message_missing.
        If CheckID(sOption(1)) = True Then
            sHTML = getfile(sHtmlDir & "\message.htm")
            ' Errors are ignored only while CONTROL is read, so a missing file falls back to the
            ' inbox rather than reaching the general handler.
            On Error Resume Next
            'Read CONTROL file in order to extract Date & Days to live for message
            sFileBuffer = getfile(sMessageDir & "\" & sOption(1) & "\" & "CONTROL")
            If Err.Number <> 0 Then
                On Error GoTo L0
                mydebug.message("a", "goGETMESS.Error getting this messsageID, Displaying inbox")
                goINBOX()
                Exit Sub
            Else
                On Error GoTo L0
            End If

            ' CONTROL is stored encrypted with env.sKey and must be decrypted before it is split
            ' into lines.
            sFileBuffer = oCrypt.Decrypt(sFileBuffer, env.sKey)
            FileLine = Split(sFileBuffer, vbCrLf)
            'CHECK if request for recorded delivery
            sTmp = Mid(FileLine(3), InStr(FileLine(3), ":") + 1)
            mydebug.message("a", "goGETMESS.Recorded Delivery=" & Left(sTmp, 4))

            If Left(sTmp, 4) = "True" And InStr(FileLine(3), sThisRecipient) = 0 Then
                'Send email to sender to let them know this message has been opened.
                Dim sEmailAddress As String = Mid(FileLine(2), InStr(FileLine(2), ":") + 1)
                mydebug.message("a", "goGETMESS.Sending RECORDED_DELIVERY email to " & sEmailAddress)
                sTemplate = getfile(sTemplateMail)
                ' The template's first line holds the subject and the rest holds the body; each
                ' keeps only the text after its first colon.
                Dim sEmailSubject As String = Left(sTemplate, InStr(sTemplate, vbCrLf) - 1)
                sEmailSubject = Mid(sEmailSubject, InStr(sEmailSubject, ":") + 1)
                Dim sEmailBody As String = Mid(sTemplate, InStr(sTemplate, vbCrLf) + 2)
                sEmailBody = Mid(sEmailBody, InStr(sEmailBody, ":") + 1)
                sEmailSubject = Replace(sEmailSubject, "$MESSAGEID$", secommon.webdisplay(sOption(1)))
                sEmailBody = Replace(sEmailBody, "$RECIPIENT$", secommon.webdisplay(sThisRecipient))
                sEmailBody = Replace(sEmailBody, "$DATE$", Today)
                sEmailBody = Replace(sEmailBody, "$TIME$", TimeOfDay)
                secommon.SendEmailMessage(env.sMailAdmin, sEmailAddress, sEmailSubject, sEmailBody, Nothing, False)
                ' The updated CONTROL is joined, re-encrypted with the same key and written back
                ' over the old file.
                FileLine(3) = FileLine(3) & " " & sThisRecipient
                sFileBuffer = Join(FileLine, vbCrLf)
                sFileBuffer = oCrypt.Encrypt(sFileBuffer, env.sKey)
                Dim intFileNumber As Integer = FreeFile()
                FileOpen(intFileNumber, sMessageDir & "\" & sOption(1) & "\" & "CONTROL", OpenMode.Output)
                PrintLine(intFileNumber, sFileBuffer)
                FileClose(intFileNumber)
            End If
            'CHECK end

            Dim sDateMailSent As String
            ' The sent date is split on "/" as day/month/year. Only the first four characters of
            ' the year part are kept, so trailing characters after the year are ignored.
            sDateMailSent = Mid(FileLine(5), InStr(FileLine(5), ":") + 1)
            mydebug.message("a", "goGETMESS.Date message sent=" & sDateMailSent)
            Dim sDay As String
            Dim sMonth As String
            Dim sYear As String
            Dim Part() As String = Split(sDateMailSent, "/")
            sDay = Part(0)
            sMonth = Part(1)
            sYear = Part(2).Substring(0, 4) ' Modified 20161119 to Allow other characters after the Year (Eg. $ could get added to stop aggressive removal of dots (filter="aes")
            mydebug.message("a", "goGETMESS.Day=" & sDay)
            mydebug.message("a", "goGETMESS.Month=" & sMonth)
            mydebug.message("a", "goGETMESS.Year=" & sYear)

            'Determine if FLAG for ONETIME is set
            sFlag = Mid(FileLine(0), InStr(FileLine(0), ":") + 1)
            mydebug.message("a", "goGETMESS.FLAG from MessageID " & sOption(1) & "=" & sFlag)
            ' A ONETIME message gets no Delete or Go to inbox button, and the recipient is taken
            ' from the LorviLin3 cookie value before its colon.
            If sFlag = "ONETIME" Then
                sFlag = ("Passcode entered is only relevant for this message<BR>")
                sFlag = sFlag & "<BR>WARNING:<BR>MESSAGE WILL DELETE AFTER YOU CLOSE THE BROWSER OR LOGOFF"
                sHTML = Replace(sHTML, "$DELETE$", "")
                sHTML = Replace(sHTML, "$GOTOINBOX$", "")
                sThisRecipient = Left(sLorviLin3, InStr(sLorviLin3, ":") - 1)
                mydebug.message("a", "goGETMESS.This Recipient for LorviLin3 Cookie=" & sThisRecipient)
            Else
                Dim dtExpiryDate As Date
                ' The expiry shown is the sent date plus env.iMailStoredTimeToLive days, built
                ' from the parsed day, month and year strings.
                dtExpiryDate = New Date(sYear, sMonth, sDay)
                dtExpiryDate = dtExpiryDate.AddDays(env.iMailStoredTimeToLive)
                mydebug.message("a", "goGETMESS.Expiry Date=" & dtExpiryDate.ToString)
                sFlag = "This message will be stored until " & dtExpiryDate.Day & " " & dtExpiryDate.ToString("MMM") & " " & dtExpiryDate.Year ' MM=Month(Integer), MMM=Month(Text)
                sTmp = "<input type=""image"" name=""button4"" id=""button4"" value=""Delete"" src=""images/buttons/delete.png"" alt=""Delete"" onClick=""doButton4()"">"
                sHTML = Replace(sHTML, "$DELETE$", sTmp)
                sTmp = "<input type=""image"" name=""button3"" id=""button3"" value=""Go to inbox"" src=""images/buttons/gotoinbox.png"" alt=""Go to inbox"" onClick=""doButton3()"">"
                sHTML = Replace(sHTML, "$GOTOINBOX$", sTmp)
            End If
            ' The Reply button is added unless env.sMailReply is "NONE".
            If env.sMailReply <> "NONE" Then
                sTmp = "<input type=""image"" name=""button2"" id=""button2"" value=""Reply"" src=""images/buttons/reply.png"" alt=""Reply"" onClick=""doButton2()"">"
                sHTML = Replace(sHTML, "$REPLY$", sTmp)
            Else
                sHTML = Replace(sHTML, "$REPLY$", "")
            End If
            sHTML = Replace(sHTML, "$MAILBOXID$", secommon.webdisplay(sMailBoxID))
            sHTML = Replace(sHTML, "$MESSAGEID$", secommon.webdisplay(sOption(1)))
            ' Values from CONTROL go through SafeHTMLReplace, while the fixed button markup above
            ' uses plain Replace.
            sHTML = secommon.SafeHTMLReplace(sHTML, "$FLAG$", sFlag)
            Dim dtDateSent As Date
            dtDateSent = New Date(sYear, sMonth, sDay)
            sHTML = secommon.SafeHTMLReplace(sHTML, "$DATE$", dtDateSent.Day & " " & dtDateSent.ToString("MMM") & " " & dtDateSent.Year) 'MM=Month(Integer), MMM=Month(Text)

            sHTML = secommon.SafeHTMLReplace(sHTML, "$SENDER$", Mid(FileLine(2), InStr(FileLine(2), ":") + 1))

            ' modified 20160509 for utf8 VB_Automation_Server_xxx support. Subject base64 encoded to avoid htmlagility pack removing some lines
            If Left(FileLine(4), InStr(FileLine(4), ":") - 1) = "SUBJECTB64" Then
                sSubjectB64 = Mid(FileLine(4), InStr(FileLine(4), ":") + 1)
                mydebug.message("a", "goGETMESS.SUBJECT Base64=" & sSubjectB64)
                sSubject = seBase64Decode(sSubjectB64)
                mydebug.message("a", "goGETMESS.SUBJECT=" & sSubject)
            Else
                sSubject = Mid(FileLine(4), InStr(FileLine(4), ":") + 1)
            End If
            sHTML = secommon.SafeHTMLReplace(sHTML, "$SUBJECT$", sSubject)

            'List of attachments
            sAttachNameList = ""
            ' With the Directory attribute Dir also returns subfolders and the dot entries, which
            ' IsAttachment removes.
            sTempName = Dir(sMessageDir & "\" & sOption(1) & "\", FileAttribute.Directory) 'FileAttribute.Directory - Optional, A constant or value that represents the file's attributes
            Do While Len(sTempName)
                If IsAttachment(sTempName) = True Then
                    ' Names are joined with a backslash, a character a file name cannot contain,
                    ' so the later Split recovers them exactly.
                    If sAttachNameList <> "" Then sAttachNameList = sAttachNameList & "\"
                    sAttachNameList = sAttachNameList & sTempName
                End If
                sTempName = Dir() ' Get next directory or file
            Loop
            mydebug.message("a", "goGETMESS.Adding Attachment buttons for " & sAttachNameList)

            If sAttachNameList = "" Then
                mydebug.message("a", "goGETMESS.No Attachments found")
                sAttachmentReplace = "None"
            Else
                AttachName = Split(sAttachNameList, "\")
                sAttachmentReplace = ""
                For x = 0 To UBound(AttachName)
                    Dim sTempAttachName As String = ""
                    ' The label and the download request drop everything from "_SECRYPT" on. For
                    ' example "report.pdf_SECRYPT" shows as "report.pdf".
                    If InStr(AttachName(x), "_SECRYPT") > 0 Then sTempAttachName = Left(AttachName(x), InStr(AttachName(x), "_SECRYPT") - 1) Else sTempAttachName = AttachName(x)
                    ' Functions are numbered from 1 (do1, do2, ...) to match each button's
                    ' onClick.
                    sJscript = "function do" & x + 1 & "()" & vbCrLf _
                             & "   {" & vbCrLf _
                             & "document.form1.mailboxid.value = """ & secommon.webdisplay(sMailBoxID) & """" & vbCrLf _
                             & "document.form1.action.value = ""attachment""" & vbCrLf _
                             & "document.form1.option1.value = " & secommon.webdisplay(sOption(1)) & vbCrLf _
                             & "document.form1.option2.value = """ & secommon.webdisplay(sTempAttachName) & """" & vbCrLf _
                             & "document.form1.submit" & vbCrLf _
                             & "   }" & vbCrLf _
                             & "</script>"
                    ' Replace puts the new function before every "</script>" in the page, and the
                    ' function text ends with a fresh "</script>" for the next pass.
                    sHTML = Replace(sHTML, "</script>", sJscript)
                    Dim FI As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(sMessageDir & "\" & sOption(1) & "\" & AttachName(x))
                    sFileSize = FI.Length
                    ' Sizes use decimal units and are cut down to whole numbers. For example, 999
                    ' bytes shows "(<1Kb)", 45,600 shows "(45Kb)" and 2,500,000 shows "(2Mb)".
                    If sFileSize < 1000 Then
                        sFileSize = " (<1Kb)"
                    Else
                        If sFileSize < 1000000 Then
                            sFileSize = Int(sFileSize / 1000)
                            sFileSize = " (" & sFileSize & "Kb)"
                        Else
                            sFileSize = Int(sFileSize / 1000000)
                            sFileSize = " (" & sFileSize & "Mb)"
                        End If
                    End If
                    mydebug.message("a", "goGETMESS." & AttachName(x) & " size=" & FI.Length)
                    sAttachmentReplace = sAttachmentReplace & "<INPUT type=submit value=""" & secommon.webdisplay(sTempAttachName) & secommon.webdisplay(sFileSize) & """ onClick=""do" & x + 1 & "()"" style=""BACKGROUND-COLOR: #1b426a; COLOR: white;"">&nbsp"
                Next
                mydebug.message("a", "goGETMESS.UBound(AttachName)=" & UBound(AttachName))
            End If
            sHTML = Replace(sHTML, "$ATTACHMENT$", sAttachmentReplace)
            '----------------------------- add save to outlook button on condition 20140906 start
            If System.IO.File.Exists(sMessageDir & "\" & sOption(1) & "\" & "MESSAGE.msg") Or System.IO.File.Exists(sMessageDir & "\" & sOption(1) & "\" & "MESSAGE.msg_SECRYPT") Then
                Dim sTmpHTML As String = "<tr><td width=""20%"" align=""right"" class=""message"">"
                sTmpHTML = sTmpHTML & "<input type=""image"" name=""button6"" id=""button4"" value=""Save To Outlook"" src=""images/buttons/savetooutlook.png"" alt=""Select this option if you want to move this message into Outlook"" onClick=""doButton6()""></td>"
                sTmpHTML = sTmpHTML & "<td width=""80%"" align=""left"" class=""message"">open this file with outlook then press send to add to your inbox</td></tr>"
                sHTML = Replace(sHTML, "$SAVETOOUTLOOK$", sTmpHTML)
            Else
                sHTML = Replace(sHTML, "$SAVETOOUTLOOK$", "") ' 20160319 recipient will not receieve a copy if no previous sender code has been executed, so hide option to avoid mail loops
            End If
            '----------------------------- add save to outlook button on condition 20140906 end

            '-----------------------------Decrypt Body
            mydebug.message("a", "goGETMESS.Adding sBody to sHTML")

            ' BODY is decrypted into BODYtmplorvilin, read and then wiped. IsAttachment also skips
            ' such names if one is left behind.
            lReturn = aes.DecryptFile(sMessageDir & "\" & sOption(1) & "\" & "BODY", sMessageDir & "\" & sOption(1) & "\" & "BODYtmplorvilin", env.sKey)
            mydebug.message("a", "goGETMESS.--- DecryptFile returned " & lReturn.ToString)
            sBody = getfile(sMessageDir & "\" & sOption(1) & "\" & "BODYtmplorvilin")
            secommon.WipeFile(sMessageDir & "\" & sOption(1) & "\" & "BODYtmplorvilin")
            sTmp = getfile(sHtmlDir & "\message2.htm")
            ' The page is message.htm with placeholders filled, then the cleaned body, then
            ' message2.htm.
            sHTML = sHTML & CleanHTML(sBody) & sTmp

            'Send data back to Browser
            mydebug.message("a", "goGETMESS.Sending to Browser")
            ' Cookie headers are written before send_data writes Content-Type and the blank line
            ' that ends the headers.
            create_cookie(sMailBoxID)
            ' The recipient part of LorviLin3 is kept, and the part after the colon becomes the
            ' message now being viewed.
            sCookie = "LorviLin3=" & Left(sLorviLin3, InStr(sLorviLin3, ":") - 1) & ":" & sOption(1)
            mydebug.message("a", "goGETMESS.Updating LorviLin3 Cookie with " & sCookie)
            Console.Write("Set-cookie:" & sCookie & "; path=/; " & sSecure & vbCrLf)
            send_data(sHTML)
        Else 'Valid MesssageID
            On Error GoTo L0
            message_missing(sOption(1))
        End If

' Errors elsewhere in the method are logged here, and Resume Next continues with the statement
' after the one that failed. On the normal path Err.Number is 0, so control falls through and
' leaves.
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "goGETMESS.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Logs the body before and after it passes through HtmlClean.CleanHTML, and returns the
    ''' cleaned text.
    ''' </summary>
    Public Function CleanHTML(ByVal sHTML As String) As String
        mydebug.message("a", "CleanHTML.sHTML = " & sHTML)
        sHTML = HtmlClean.CleanHTML(sHTML)
        mydebug.message("a", "CleanHTML.Cleaned sHTML = " & sHTML)
        Return sHTML
    End Function
    ''' <summary>
    ''' Ends the CGI header block and writes the page. sHTML is ByRef, so the caller's string also
    ''' gets the $CSRF$ replacement.
    ''' </summary>
    Public Sub send_data(ByRef sHTML As String)
        On Error GoTo L0

        ' SetNonceCookie must run first so that sNonce holds the value to put into $CSRF$.
        SetNonceCookie()
        sHTML = secommon.SafeHTMLReplace(sHTML, "$CSRF$", sNonce)

        Console.Write("Content-Type: text/html; charset=" & env.sStringEncoding & vbCrLf)
        Console.Write("X-Frame-Options: DENY" & vbCrLf)
        Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf) ' Use for all secure pages
        ' The empty line ends the headers, and everything after it is the body.
        Console.Write(vbCrLf)
        Dim enc As Encoding = Encoding.GetEncoding(env.sStringEncoding)
        ' The body goes through a StreamWriter on the raw output stream so it uses
        ' env.sStringEncoding, the charset named in Content-Type. Close flushes it.
        Dim sw As New StreamWriter(Console.OpenStandardOutput(), enc)
        sw.Write(sHTML)
        sw.Close()

        Exit Sub
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "send_data.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If 'Err.Number = 0Then
    End Sub
    ''' <summary>
    ''' When bDecrypt is True the file is decrypted into a "tmplorvilin" copy, which is sent and
    ''' then wiped. Otherwise the stored file itself is sent and then wiped.
    ''' </summary>
    Private Sub goATTACTMENT(ByRef sFileName As String, ByRef bDecrypt As Boolean)
        On Error GoTo L0
        mydebug.message("a", "goATTACTMENT.----- Processing Action Attachment ------------")
        If CheckID(sOption(1)) = True Then
            ' A passcode sent with the request logs in and answers with the message page; the
            ' file is then fetched from that page.
            If bAuth = True Then goGETMESS() : Exit Sub
            ' Only the last segment after either slash is kept, so "a/b\c.pdf" becomes "c.pdf" and
            ' the file is looked up directly in the message folder.
            Dim bits() As String = sFileName.Split(New String() {"/", "\"}, StringSplitOptions.None)
            sFileName = bits.Last()
            mydebug.message("a", "goATTACTMENT.file name=" & sFileName)
            Dim sTargetFile As String = ""

            If bDecrypt = True Then
                mydebug.message("a", "goATTACTMENT.Decrypting " & sMessageDir & "\" & sOption(1) & "\" & sFileName)
                lReturn = aes.DecryptFile(sMessageDir & "\" & sOption(1) & "\" & sFileName, sMessageDir & "\" & sOption(1) & "\" & sFileName & "tmplorvilin", env.sKey)
                mydebug.message("a", "goATTACTMENT.Decrypt returned " & lReturn)
                sTargetFile = sFileName & "tmplorvilin"
            Else
                sTargetFile = sFileName
            End If
            Dim FI As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(sMessageDir & "\" & sOption(1) & "\" & sTargetFile)
            sFileSize = FI.Length
            mydebug.message("a", "goATTACTMENT.File Size=" & sFileSize)
            create_cookie(sMailBoxID)

            ' Content-Length is the size of the file actually sent, which is the decrypted copy
            ' when decrypting.
            Console.Write("Content-Type: octet-stream" & vbCrLf)
            Console.Write("Content-Disposition: attachment; filename=""" & sFileName & """" & vbCrLf)
            Console.Write("Content-Length: " & sFileSize & vbCrLf & vbCrLf)

            ' The file is read in 2,000,000-character blocks until the remainder fits in one
            ' block.
            lblocksize = 2000000
            Dim intFileNumber As Integer = FreeFile()
            FileOpen(intFileNumber, sMessageDir & "\" & sOption(1) & "\" & sTargetFile, OpenMode.Binary)
            bLoop = True
            Do While bLoop = True
                'METHOD WHICH WORKS RELIABLY - 2mb blocks
                lFilePos = Seek(intFileNumber) 'assign the current position in the file
                ' Seek is 1-based, so the bytes left are Length - position + 1. With a
                ' 5,000,000-byte file, the third pass starts at 4,000,001 and sends 1,000,000,
                ' then stops. An empty file sends 0.
                If lFilePos + lblocksize > FI.Length Then
                    lSendBlock = FI.Length - lFilePos + 1
                    bLoop = False
                Else
                    lSendBlock = lblocksize
                End If
                mydebug.message("a", "goATTACTMENT.Sending the follow block size:" & lSendBlock)
                ' FileGet fills a string only up to its current length, so the buffer is pre-sized
                ' to the block.
                sAttachment = New String(" ", lSendBlock)
                FileGet(intFileNumber, sAttachment)
                mydebug.message("a", "goATTACTMENT.Sending Data to StdOut")
                Console.Write(sAttachment)
                mydebug.message("a", "goATTACTMENT.Data Send Complete")
            Loop
            mydebug.message("a", "goATTACTMENT.Closing File handler")
            FileClose(intFileNumber)
            'delete original file

            mydebug.message("a", "goATTACTMENT.Deleting " & sMessageDir & "\" & sOption(1) & "\" & sTargetFile)
            ' The served file is overwritten and removed once streaming ends.
            secommon.WipeFile(sMessageDir & "\" & sOption(1) & "\" & sTargetFile)

        Else 'Valid MesssageID
            On Error GoTo L0
            message_missing(sOption(1))
        End If

' As in goGETMESS, an error is logged and execution resumes after the failing statement.
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "goATTACTMENT.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Sub
    End Sub

End Module
