Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mime.MediaTypeNames
Imports HtmlAgilityPack
Imports System.Security.Principal
Imports Microsoft.VisualBasic
Imports System.DirectoryServices.AccountManagement
Imports System.Security.AccessControl
Partial Module getmessage
    Private Sub goSAVEEML()
        ' With On Error GoTo L0 and Resume Next at L0, a failing statement is logged and then
        ' skipped, so later steps still run on whatever state the failed step left. When nothing
        ' fails, control falls into L0 with Err.Number 0 and the sub ends.
        On Error GoTo L0
        mydebug.message("a", "goSAVEEML.----- Processing Action Save As EML ------------")
        ' CheckID must accept the message id in sOption(1) before any file under sMessageDir\id is
        ' touched; a rejected id goes to message_missing instead.
        If CheckID(sOption(1)) Then
            ' When bAuth is set, the request is handed to goGETMESS and no EML is built.
            If bAuth Then
                goGETMESS()
                Exit Sub
            End If
            sFileBuffer = getfile(sMessageDir + "\" + sOption(1) + "\CONTROL")
            sFileBuffer = oCrypt.Decrypt(sFileBuffer, env.sKey)
            FileLine = Split(sFileBuffer, Chr(13) + Chr(10))
            Dim sFrom As String = Mid(FileLine(5), InStr(FileLine(5), ":") + 1)
            Dim sTo As String = Mid(FileLine(2), InStr(FileLine(2), ":") + 1)
            If Left(FileLine(4), InStr(FileLine(4), ":") - 1) = "SUBJECTB64" Then
                sSubjectB64 = Mid(FileLine(4), InStr(FileLine(4), ":") + 1)
                mydebug.message("a", "goSAVE.SUBJECT Base64=" & sSubjectB64)
                sSubject = seBase64Decode(sSubjectB64)
            Else
                sSubject = Mid(FileLine(4), InStr(FileLine(4), ":") + 1)
            End If
            'BODY
            lReturn = aes.DecryptFile(sMessageDir + "\" + sOption(1) + "\BODY", sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin", env.sKey)
            ' The body is decrypted into a temporary file, read, then wiped at once, so the
            ' plaintext copy exists on disk only briefly.
            sBody = getfile(sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin")
            secommon.WipeFile(sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin")

            Dim Mail As MailMessage = New MailMessage(sTo, sThisRecipient, sSubject, sBody)
            Mail.IsBodyHtml = True
            Dim s As String
            ' LORVILINTMPDIR holds the decrypted attachment copies and the EML subfolder; all of
            ' it is wiped at the end.
            Directory.CreateDirectory(sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR")
            ' Dir with vbDirectory starts an enumeration of the message folder, and each Dir()
            ' call continues it. No other Dir call may run inside this loop, because that would
            ' restart the shared enumeration.
            s = Dir(sMessageDir + "\" + sOption(1) + "\", vbDirectory)
            Do While Len(s)
                If IsAttachment(s) Then
                    ' The "_SECRYPT" suffix is cut off and the shorter name is used for decryption
                    ' and for the attachment, e.g. "report.pdf_SECRYPT" becomes "report.pdf".
                    If InStr(s, "_SECRYPT") > 0 Then
                        sFileName = Left(s, InStr(s, "_SECRYPT") - 1)
                    Else
                        sFileName = s
                    End If
                    mydebug.message("a", "goSaveEML.Decrypting " + sMessageDir + "\" + sOption(1) + "\" + sFileName)
                    lReturn = aes.DecryptFile(sMessageDir + "\" + sOption(1) + "\" + sFileName, sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR\" + sFileName, env.sKey)
                    ' The attachment is added by file path, so the decrypted copy must stay in
                    ' LORVILINTMPDIR until the message is disposed.
                    Mail.Attachments.Add(New System.Net.Mail.Attachment(sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR\" + sFileName))
                End If
                s = Dir()
            Loop
            Directory.CreateDirectory(sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR\EML")
            mydebug.message("a", "goSaveEML.creating eml file")
            Dim smtp As SmtpClient = New SmtpClient()
            ' With SpecifiedPickupDirectory, SmtpClient.Send makes no network connection; it
            ' writes the message as a .eml file with a generated name into
            ' PickupDirectoryLocation.
            smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
            smtp.PickupDirectoryLocation = sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR\EML"
            smtp.Send(Mail)
            ' Disposing the message also disposes its attachments, which releases their open files
            ' before WipeDir removes the temporary folder.
            Mail.Dispose

            ' The EML folder was just created and only Send wrote into it, so the first entry Dir
            ' returns is taken as the generated file.
            Dim s2 As String = Dir(sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR\EML\", vbDirectory)
            mydebug.message("a", "goSaveEML.renaame " + s2 + " to Message.eml")
            ' The file is moved out of LORVILINTMPDIR as MESSAGE.eml, so it survives the wipe
            ' below and goATTACTMENT can serve it.
            System.IO.File.Move(sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR\EML\" + s2, sMessageDir + "\" + sOption(1) + "\MESSAGE.eml")
            Directory.Delete(sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR\EML")
            goATTACTMENT("MESSAGE.eml", False)
            secommon.WipeDir(sMessageDir + "\" + sOption(1) + "\LORVILINTMPDIR")
        Else
            message_missing(sOption(1))
        End If
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "goSAVEEML.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Private Sub goSAVEBody()
        On Error GoTo L0
        mydebug.message("a", "goSAVEBody.----- Processing Action save body ------------")
        ' Unlike goSAVEEML, the bAuth hand-off to goGETMESS happens here before the id is checked.
        If bAuth Then
            goGETMESS()
            Exit Sub
        End If
        If CheckID(sOption(1)) Then
            If IO.File.Exists(sMessageDir + "\" + sOption(1) + "\CONTROL") Then
                On Error GoTo L0
                sFileBuffer = getfile(sMessageDir + "\" + sOption(1) + "\CONTROL")
                sFileBuffer = oCrypt.Decrypt(sFileBuffer, env.sKey)
                FileLine = Split(sFileBuffer, Chr(13) + Chr(10))
                sBody = "Date: " + Mid(FileLine(5), InStr(FileLine(5), ":") + 1) + Chr(13) + Chr(10)
                sBody = sBody + "From: " + Mid(FileLine(2), InStr(FileLine(2), ":") + 1) + Chr(13) + Chr(10)
                If Left(FileLine(4), InStr(FileLine(4), ":") - 1) = "SUBJECTB64" Then
                    sSubjectB64 = Mid(FileLine(4), InStr(FileLine(4), ":") + 1)
                    mydebug.message("a", "goSAVE.SUBJECT Base64=" & sSubjectB64)
                    sSubject = seBase64Decode(sSubjectB64)
                Else
                    sSubject = Mid(FileLine(4), InStr(FileLine(4), ":") + 1)
                End If
                sBody = sBody + "Subject: " + sSubject + Chr(13) + Chr(10)
                'BODY
                lReturn = aes.DecryptFile(sMessageDir + "\" + sOption(1) + "\BODY", sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin", env.sKey)
                sBody2 = getfile(sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin")
                secommon.WipeFile(sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin")
                sBody = sBody + sBody2
                ' The file name is "ID" + id + "_" + subject, with double quotes, CR and LF
                ' removed so the name cannot end the quoted filename or break the header line. For
                ' example, id 1234 and subject Hi give ID1234_Hi.txt.
                sFileName = "ID" + sOption(1) + "_" + sSubject.Replace(Chr(34), "").Replace(Chr(13), "").Replace(Chr(10), "") + ".txt"
                ' The response headers are written straight to the console, and the empty line
                ' after Content-Length ends them.
                Console.Write("Content-Type: octet-stream" + Chr(13) + Chr(10))
                Console.Write("Content-Disposition: attachment; filename=" + Chr(34) + sFileName + Chr(34) + Chr(13) + Chr(10))
                ' Content-Length counts bytes in the console output encoding, not characters, so
                ' it stays correct for multi-byte text.
                Console.Write("Content-Length: " & Console.OutputEncoding.GetByteCount(sBody) & Chr(13) + Chr(10) + Chr(13) + Chr(10))
                Console.Write(sBody)
            Else
                ' do message error page
                sHTML = getfile(sHtmlDir + "\messageerror.htm")
                mydebug.message("a", "goSAVE.Sending to Browser")
                create_cookie(sMailBoxID)
                send_data(sHTML)
            End If
        Else
            message_missing(sOption(1))
        End If
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "goSAVE.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Private Sub goSAVEOutlook()
        On Error GoTo L0
        mydebug.message("a", "goSAVEBody.----- Processing Action save for outlook ------------")
        If CheckID(sOption(1)) Then
            ' A per-recipient file named sThisRecipient.msg_SECRYPT is preferred; without one, the
            ' shared message.msg is served.
            If IO.File.Exists(sMessageDir + "\" + sOption(1) + "\" + sThisRecipient + ".msg_SECRYPT") Then
                goATTACTMENT(sThisRecipient + ".msg", True)
            Else
                goATTACTMENT("message.msg", True)
            End If
        Else
            message_missing(sOption(1))
        End If
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "goSAVEOutlook.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Private Sub goREPLY()
        On Error GoTo L2
        mydebug.message("a", "goREPLY.----- Processing Action reply ------------")
        If CheckID(sOption(1)) Then
            If IO.File.Exists(sMessageDir + "\" + sOption(1) + "\CONTROL") Then
                sFileBuffer = getfile(sMessageDir + "\" + sOption(1) + "\CONTROL")
                sFileBuffer = oCrypt.Decrypt(sFileBuffer, env.sKey)
                FileLine = Split(sFileBuffer, Chr(13) + Chr(10))
                sHTML = getfile(sHtmlDir + "\reply.htm")
                sHTML = Replace(sHTML, "$MAILBOXID$", secommon.webdisplay(sMailBoxID))
                sHTML = secommon.SafeHTMLReplace(sHTML, "$SENDER$", Mid(FileLine(2), InStr(FileLine(2), ":") + 1))
                ' The recipient shown is sLorviLin3 up to its first colon; goMAIL reads the part
                ' after that colon as the current message id.
                sHTML = secommon.SafeHTMLReplace(sHTML, "$RECIPIENT$", Left(sLorviLin3, InStr(sLorviLin3, ":") - 1))

                'need to get internal only message id
                mydebug.message("a", "goREPLY.sMessageIDReply=" & sMessageIDReply)
                ' An empty sMessageIDReply starts a new reply. The next id is read from the
                ' MESSAGEID_NEXT counter file, incremented, written back and given its own
                ' MESSAGES folder. For example, a stored 500 gives reply id 501, and the file then
                ' holds 501.
                If sMessageIDReply = "" Then
                    mydebug.message("a", "goMAIL.reading " + env.sDirData + "\CONTROL\MESSAGEID_NEXT")
                    ' The file text is converted implicitly to Long. If conversion fails, the
                    ' handler resumes with ID still 0, which the check below sends to the error
                    ' page.
                    Dim ID As Long = getfile(env.sDirData + "\CONTROL\MESSAGEID_NEXT")
                    ' Counter values below 100 jump to MessageError inside the Else branch, so the
                    ' error template replaces the reply page.
                    If ID < 100 Then
                        GoTo MessageError
                    End If
                    ID = ID + 1
                    mydebug.message("a", "goMAIL.updating MESSAGEID_NEXT to " & ID)
                    Dim intFile As Integer = FreeFile()
                    FileOpen(intFile, env.sDirData + "\CONTROL\MESSAGEID_NEXT", OpenMode.Output)
                    PrintLine(intFile, ID)
                    FileClose(intFile)
                    sMessageIDReply = ID
                    mydebug.message("a", "goREPLY.MESSAGEID For reply=" & sMessageIDReply)
                    System.IO.Directory.CreateDirectory(env.sDirData + "\MESSAGES\" & sMessageIDReply)
                End If
                ' An sOption(2) starting with "update" means the user came back after attaching
                ' files. Subject and body are then reloaded from the reply folder's own encrypted
                ' SUBJECT and BODY files rather than the original message.
                If Left(sOption(2), 6) = "update" Then
                    mydebug.message("a", "goREPLY.file attach update detected")

                    lReturn = aes.DecryptFile(env.sDirData + "\MESSAGES\" + sMessageIDReply + "\SUBJECT", env.sDirData + "\MESSAGES\" + sMessageIDReply + "\SUBJECTtmplorvilin", env.sKey)
                    sSubject = getfile(env.sDirData + "\MESSAGES\" + sMessageIDReply + "\SUBJECTtmplorvilin")
                    secommon.WipeFile(env.sDirData + "\MESSAGES\" + sMessageIDReply + "\SUBJECTtmplorvilin")
                    sHTML = Replace(sHTML, "$SUBJECT$", secommon.webdisplay(sSubject))
                    sBody = String.Empty
                    lReturn = aes.DecryptFile(env.sDirData + "\MESSAGES\" + sMessageIDReply + "\BODY", env.sDirData + "\MESSAGES\" + sMessageIDReply + "\BODYtmplorvilin", env.sKey)
                    sBody = getfile(env.sDirData + "\MESSAGES\" + sMessageIDReply + "\BODYtmplorvilin")
                    secommon.WipeFile(env.sDirData + "\MESSAGES\" + sMessageIDReply + "\BODYtmplorvilin")
                    sHTML = Replace(sHTML, "$BODY$", CleanHTML(sBody))

                    ' Attachment names in the reply folder are listed for display with "_SECRYPT"
                    ' removed and joined by ", ". For example, a.pdf_SECRYPT and b.txt give
                    ' "a.pdf, b.txt".
                    sTempName2 = Dir(env.sDirData + "\MESSAGES\" + sMessageIDReply + "\", vbDirectory)
                    Do While Len(sTempName2)
                        If IsAttachment(sTempName2) Then
                            mydebug.message("a", "goREPLY.  Found attachment: " + sTempName2)
                            If sAttachList2 <> "" Then
                                sAttachList2 = sAttachList2 + ", "
                            End If


                            If sTempName2.EndsWith("_SECRYPT") Then
                                sTempName2 = sTempName2.Replace("_SECRYPT", "")
                                mydebug.message("a", "goREPLY.    updated to: " + sTempName2)
                            End If

                            sAttachList2 = sAttachList2 + sTempName2

                        End If
                        sTempName2 = Dir()
                    Loop
                    mydebug.message("a", "goREPLY.Displaying Attachments " + sAttachList2)
                    sHTML = Replace(sHTML, "$ATTACH$", sAttachList2)
                Else
                    sSubject = Mid(FileLine(4), InStr(FileLine(4), ":") + 1)
                    sSubject = seBase64Decode(sSubject)
                    sHTML = Replace(sHTML, "$SUBJECT$", "Re: " + secommon.webdisplay(sSubject))
                    sBody = String.Empty
                    lReturn = aes.DecryptFile(sMessageDir + "\" + sOption(1) + "\BODY", sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin", env.sKey)
                    sBody = getfile(sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin")
                    secommon.WipeFile(sMessageDir + "\" + sOption(1) + "\BODYtmplorvilin")
                    ' The original body is placed in the form through CleanHTML, and a fresh reply
                    ' starts with no attachments.
                    sHTML = Replace(sHTML, "$BODY$", CleanHTML(sBody))
                    sHTML = Replace(sHTML, "$ATTACH$", "")
                End If
            Else
' MessageError is reached both when CONTROL is missing and through the counter check above.
MessageError:
                sHTML = getfile(sHtmlDir + "\messageerror.htm")
            End If

            mydebug.message("a", "goREPLY.Sending to Browser")
            create_cookie(sMailBoxID)
            ' The LorviLinReply cookie carries the reply folder id to later requests, so goMAIL
            ' and later goREPLY calls continue the same reply. It is also set when the error page
            ' is shown.
            sCookie = "LorviLinReply=" & sMessageIDReply
            mydebug.message("a", "goGETMESS.Updating LorviLinReply Cookie with " & sCookie)
            Console.Write("Set-cookie:" & sCookie & "; path=/; " & sSecure + Chr(13) + Chr(10))
            send_data(sHTML)
        Else
            message_missing(sOption(1))
        End If
L2:
        If Err.Number <> 0 Then
            mydebug.message("a", "goREPLY.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
End Module
