Imports System
Imports System.io
Imports System.Web.HttpUtility
Imports System.Net.Mail
Imports System.security.cryptography

Partial Module getmessage

    '   *************************************************************************
    '   
    '   CheckID(sMessageID) - Checks to see if the message and control file exists
    '
    '   *************************************************************************
    Public Function CheckID(ByRef sMessageID As String) As Boolean
        ' Any runtime error jumps to checkid_exit, where a nonzero Err.Number turns the result
        ' into False; the success path also falls through that label, but with Err.Number at 0 it
        ' keeps True.
        On Error GoTo checkid_exit
        Dim sLine1 As String
        Dim sLine2 As String
        Dim sMessageInfo As String
        Dim sMessageInfoArray() As String
        Dim sMailBoxSMTP As String
        Dim sMailBoxIDList As String
        Dim iEntry As Short
        CheckID = False
        mydebug.message("a", "CheckID. Started with MessageID=" & sMessageID, "")
        ' The empty test comes first because IsIDInDir accepts an empty ID, which resolves to the
        ' MESSAGES directory itself. The IsIDInDir test keeps the ID to a single folder name under
        ' MESSAGES before any file path is built from it.
        If sMessageID <> "" AndAlso IsIDInDir(env.sDirData & "\MESSAGES", sMessageID) AndAlso File.Exists(env.sDirData & "\MESSAGES\" & sMessageID & "\CONTROL") Then
            sMessageInfo = getfile(env.sDirData & "\MESSAGES\" & sMessageID & "\CONTROL")
            sMessageInfo = oCrypt.Decrypt(sMessageInfo, env.sKey)
            sMessageInfoArray = Split(sMessageInfo, vbCrLf)
        Else
            mydebug.message("a", "CheckID.Message dosn't exist! returning False", "")
            CheckID = False
            Exit Function
        End If
        'First Check Flag
        If sMessageInfoArray(0) = "FLAG:STORE" Then
            sMailBoxIDList = getfile(env.sDirData & "\CONTROL\MAILBOXID_LIST")
            ' MAILBOXID_LIST is AES-encrypted with the same key and holds one address=mailboxid
            ' pair per line.
            sMailBoxIDList = aes.DecryptStrStr(sMailBoxIDList, env.sKey, True)
            Dim sMailBoxIDListArray() As String = Split(sMailBoxIDList, vbCrLf)
            For iEntry = LBound(sMailBoxIDListArray) To UBound(sMailBoxIDListArray) 'read through the mailbox list until the sMailBoxID is found
                If InStr(sMailBoxIDListArray(iEntry), "=") Then 'read through each MAILBOXSMTP=MAILBOXID
                    If Mid(sMailBoxIDListArray(iEntry), InStr(sMailBoxIDListArray(iEntry), "=") + 1) = sMailBoxID Then 'we have a match
                        sMailBoxSMTP = Left(sMailBoxIDListArray(iEntry), InStr(sMailBoxIDListArray(iEntry), "=") - 1)
                        mydebug.message("a", "CheckID.MailboxID Match Found, SMTP=" & sMailBoxSMTP, "")
                        sLine2 = sMailBoxSMTP
                        GoTo checkmessageid
                    End If
                End If
            Next iEntry
            ' Reached only when no list line matched, so an unknown mailbox id is refused before
            ' the message's recipients are read.
            CheckID = False
            mydebug.message("a", "CheckID.MailboxID NOT found in MAILBOXID_LIST! returning false", "")
            Exit Function
        Else
            sLine2 = sMailBoxID
        End If
checkmessageid:
        Dim bMatch As Boolean = False
        If sLine2 <> "" Then
            For Each sEntry As String In Split(Mid(sMessageInfoArray(1), InStr(sMessageInfoArray(1), ":") + 1))
                Dim sFields() As String = Split(sEntry, ":")
                ' STORE entries are matched on field 0 (the address). Other flags are matched on
                ' field 1 (the mailbox id), and only when the entry has at least two fields.
                If sMessageInfoArray(0) = "FLAG:STORE" Then
                    If sFields(0) = sLine2 Then bMatch = True
                ElseIf UBound(sFields) >= 1 AndAlso sFields(1) = sLine2 Then
                    bMatch = True
                End If
            Next
        End If
        If bMatch Then
            mydebug.message("a", "CheckID.Message Checked Out OK", "")
            CheckID = True
        Else
            mydebug.message("a", "CheckID.Message Doesn't contain " & sLine2, "")
            log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Requested infomation is not part of this users MailboxID", log.AlertType.None)
            CheckID = False
            Exit Function
        End If
checkid_exit:
        If Err.Number Then
            mydebug.message("a", "CheckID.---------- WARNING ERROR " & Err.Description, "")
            CheckID = False
            Exit Function
        End If
    End Function

    Private Function IsIDInDir(ByVal sBaseDir As String, ByVal sID As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(sBaseDir & "\")
            ' The trailing separator stops a sibling folder that merely shares the prefix, such as
            ' MESSAGES2 beside MESSAGES, from passing the StartsWith test.
            If Not sBase.EndsWith("\") AndAlso Not sBase.EndsWith("/") Then sBase &= "\"
            Dim sFull As String = Path.GetFullPath(sBaseDir & "\" & sID)
            ' OrdinalIgnoreCase matches how Windows compares paths, so a change in letter case
            ' alone does not reject a valid ID.
            If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Return False
            ' Any separator after the base means the ID names a nested path. For example, a\b is
            ' refused, while abc gives D:\data\MESSAGES\abc with no separator past the base and is
            ' accepted.
            Return sFull.IndexOfAny(New Char() {"\"c, "/"c}, sBase.Length) < 0
        Catch
            ' Malformed input, such as characters GetFullPath rejects, makes the check fail
            ' instead of throwing.
            Return False
        End Try
    End Function

    '   *************************************************************************
    '
    '	checkpasscode - checks the passcode
    '  
    '   *************************************************************************
    Private Function checkpasscode(ByVal sMailBoxID As String, ByVal sMessageID As String, ByVal sPasscode As String) As String

        ' With this handler, Resume Next continues after the failing statement, so the function
        ' keeps going. It returns whatever result was last assigned, starting from OK,DENIED.
        On Error GoTo checkpasscode_exit
        Dim sPasscodeArray() As String
        Dim sFlag As String
        Dim sLine1 As String
        Dim sMessageInfo() As String
        Dim sMailBoxInfo As String
        Dim sSMTP As String = ""
        Dim sSubject As String = ""
        Dim sMailTemplate As String
        Dim sMailSubject As String
        Dim sMailBody As String
        Dim sSMTPReply As String = ""
        Dim bPasscodeLocked As Boolean = False   'used in ONETIME mode to check if the account should be locked
        Dim sRecipientList As String
        Dim i As Short
        Dim sRecipient As String
        checkpasscode = "OK,DENIED"
        ' All three inputs are capped at 20 characters before any file is touched. A longer value
        ' is denied and logged, never looked up.
        If sMailBoxID.Length > 20 Then
            mydebug.message("a", "checkpasscode.MailboxID Too Long", "")
            log.Add(log.MessageType.AccessDeniad, "", "MailboxID Too Long Ignoring", log.AlertType.None)
            checkpasscode = "OK,DENIED"
            Exit Function
        End If
        If sMessageID.Length > 20 Then
            mydebug.message("a", "checkpasscode.MessageID Too Long", "")
            log.Add(log.MessageType.AccessDeniad, sMailBoxID, "MessageID Too Long Ignoring", log.AlertType.None)
            checkpasscode = "OK,DENIED"
            Exit Function
        End If
        If sPasscode.Length > 20 Then
            mydebug.message("a", "checkpasscode.Passcode Too Long", "")
            log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Passcode Too Long Max is 20", log.AlertType.None)
            checkpasscode = "OK,DENIED"
            Exit Function
        End If
        ' The message ID becomes a folder name under sMessageDir, so it must resolve to a single
        ' entry inside that directory.
        If Not IsIDInDir(sMessageDir, sMessageID) Then
            mydebug.message("a", "checkpasscode.MessageID Not Valid", "")
            log.Add(log.MessageType.AccessDeniad, sMailBoxID, "MessageID Not Valid Ignoring", log.AlertType.None)
            checkpasscode = "OK,DENIED"
            Exit Function
        End If

        'first get the flag for this messageID
        If File.Exists(sMessageDir & "\" & sMessageID & "\CONTROL") Then
            sLine1 = getfile(sMessageDir & "\" & sMessageID & "\CONTROL")
            sLine1 = oCrypt.Decrypt(sLine1, env.sKey)
            sMessageInfo = Split(sLine1, vbCrLf)
            sFlag = Mid(sMessageInfo(0), (InStr(sMessageInfo(0), ":")) + 1)
            sSMTP = Mid(sMessageInfo(2), (InStr(sMessageInfo(2), ":")) + 1)
            sSubject = Mid(sMessageInfo(4), (InStr(sMessageInfo(4), ":")) + 1)
            sSubject = seBase64Decode(sSubject)
            mydebug.message("a", "checkpasscode.Flag from MessageID\CONTROL=" & sFlag, "")

        Else
            ' With no CONTROL file the passcode is checked against the mailbox's own _CTL file in
            ' the STORE branch below.
            mydebug.message("a", "checkpasscode.This MessageID dosn't exit, defaulting to STORE mode", "")
            sFlag = "STORE"
        End If
        ' ONETIME keeps a passcode and failed-attempt count per recipient inside the message's
        ' CONTROL file. STORE keeps them per mailbox in the mailbox _CTL file.
        If sFlag = "ONETIME" Then
            'extract the recipient name from the recipient list in the control file, search the list from message for the
            'line with sMailBoxID as recipient
            'stuct of recipient line is
            'Recipient:Firstname:Lastname:locked-flag(True or False)-mailboxsmtp:failedauth:randomstring
            '
            'make note we are decrementing the passcode at the message file. CONTORL only
            Dim bIdentified As Boolean = False
            sRecipientList = Mid(sMessageInfo(1), 16)
            mydebug.message("a", "checkpasscode.RECIPIENT_LIST=" & sRecipientList, "")
            Dim sRecipientListArray() As String = Split(sRecipientList)
            Dim sRecipientArray() As String
            For i = 0 To UBound(sRecipientListArray) - 1
                sRecipient = Mid(sRecipientListArray(i), InStr(sRecipientListArray(i), ":") + 1)
                sRecipient = Left(sRecipient, InStr(sRecipient, ":") - 1)
                If sRecipient = sMailBoxID Then
                    bIdentified = True
                    ' Field 0 of the matched entry is the recipient address. It is returned after
                    ' REP= and used in the warning mail.
                    sSMTPReply = Left(sRecipientListArray(i), InStr(sRecipientListArray(i), ":") - 1)
                    Exit For
                End If
            Next i
            If Not bIdentified Then
                mydebug.message("a", "checkpasscode.MailboxID NOT Found", "")
                log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Unknown MailboxID Message May Have Expired", log.AlertType.None)
                checkpasscode = "OK,DENIED"
                Exit Function
            End If
            'at this point recipientarray holds what we need
            mydebug.message("a", "checkpasscode.Recipient=" & sRecipientListArray(i), "")
            sRecipientArray = Split(sRecipientListArray(i), ":")
            ' As the code reads the entry, field 2 is the passcode and field 3 is the
            ' failed-attempt count, which is converted with CDbl for the comparisons below.
            mydebug.message("a", "checkpasscode.Failed Auth=" & sRecipientArray(3), "")
            ' A count already at the limit refuses the attempt before the passcode is compared.
            ' This branch returns without rewriting the CONTROL file.
            If CDbl(sRecipientArray(3)) >= envm.iMaxFailedLogin Then
                log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Account Locked, to many failed Authentications (ONETIME Mode)", log.AlertType.None)
                mydebug.message("a", "checkpasscode.Account Locked!", "")
                checkpasscode = "OK,DENIED"
                Exit Function
            End If

            mydebug.message("a", "checkpasscode.Passcode read from CONTROL", "")
            If sRecipientArray(2) = sPasscode Then
                log.Add(log.MessageType.PasscodeOK, sMailBoxID, "Authentication OK (ONETIME Mode)", log.AlertType.None)
                mydebug.message("a", "checkpasscode.----- AUTHENTICATION OK ------", "")
                sRecipientArray(3) = CStr(envm.iMaxFailedLogin)
                checkpasscode = "OK,AUTHOK,ONETIME,REP=" & sRecipientArray(0)
            Else
                mydebug.message("a", "checkpasscode.----- BAD PASSCODE ------", "")
                log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Incorrect Passcode Entered (ONETIME Mode)", log.AlertType.None)
                If CDbl(sRecipientArray(3)) < envm.iMaxFailedLogin Then
                    mydebug.message("a", "checkpasscode.Adding 1 to FAILED_AUTH", "")
                    sRecipientArray(3) = CDbl(sRecipientArray(3)) + 1
                    'if our failed auth count hits the max then send warning email
                    If CDbl(sRecipientArray(3)) = envm.iMaxFailedLogin Then
                        sMailTemplate = getfile(sTemplateMail2)
                        ' The template's first line holds the subject after its first colon. The
                        ' rest, after the CRLF, holds the body after its first colon.
                        sMailSubject = Left(sMailTemplate, InStr(sMailTemplate, vbCrLf) - 1)
                        sMailSubject = Mid(sMailSubject, InStr(sMailSubject, ":") + 1)
                        sMailBody = Mid(sMailTemplate, InStr(sMailTemplate, vbCrLf) + 2)
                        sMailBody = Mid(sMailBody, InStr(sMailBody, ":") + 1)
                        ' Each value put into the mail passes through webdisplay before it
                        ' replaces its placeholder.
                        sMailSubject = Replace(sMailSubject, "$MESSAGEID$", secommon.webdisplay(sMessageID))
                        sMailBody = Replace(sMailBody, "$MESSAGEID$", secommon.webdisplay(sMessageID))
                        sMailBody = Replace(sMailBody, "$RECIPIENT$", secommon.webdisplay(sSMTPReply))
                        sMailBody = Replace(sMailBody, "$SUBJECT$", secommon.webdisplay(sSubject))
                        mydebug.message("a", "checkpasscode.Mail Host=" & env.sMailHost, "")
                        mydebug.message("a", "checkpasscode.Mail Timeout=" & env.sMailTimeout, "")
                        mydebug.message("a", "checkpasscode.Mail From=" & env.sMailAdmin, "")
                        mydebug.message("a", "checkpasscode.Mail Recipient=" & sSMTP, "")
                        mydebug.message("a", "checkpasscode.Mail Subject=" & sSubject, "")
                        ' Any answer other than OK is logged as a send failure, but the message is
                        ' still deleted below because bPasscodeLocked is set either way.
                        Dim sSendResult As String = secommon.SendEmailMessage(env.sMailAdmin, sSMTP, sMailSubject, sMailBody, Nothing, False)
                        If sSendResult <> "OK" Then
                            mydebug.message("a", "checkpasscode.Error Sending Pickup Account Locked eMail warning to " & sSMTP & " for MessageID=" & sMessageID & " " & sSendResult, "")
                            log.Add(log.MessageType.Warning, "SYSTEM", "Error Sending Pickup Account Locked eMail warning to " & sSMTP & " for MessageID=" & sMessageID & " " & sSendResult, log.AlertType.None)
                        Else
                            mydebug.message("a", "checkpasscode.Pickup Account Locked warning eMail Sent OK to " & sSMTP, "")
                            log.Add(log.MessageType.Success, "SYSTEM", "Pickup Account Locked warning eMail Sent OK to " & sSMTP, log.AlertType.None)
                        End If
                        bPasscodeLocked = True
                    End If
                End If
                checkpasscode = "OK,DENIED"
            End If
            'Rebuild the line and reassemble the message
            sRecipientListArray(i) = Join(sRecipientArray, ":")
            sRecipientList = Join(sRecipientListArray)
            sMessageInfo(1) = "RECIPIENT_LIST:" & sRecipientList
            'set it back together
            sLine1 = Join(sMessageInfo, vbCrLf)
            mydebug.message("a", "checkpasscode.Updating CONTROL file", "")
            sLine1 = oCrypt.Encrypt(sLine1, env.sKey)
            Dim fn1 = FreeFile()
            ' OpenMode.Output truncates the file, so the encrypted text written here replaces the
            ' previous contents completely.
            FileOpen(fn1, sMessageDir & "\" & sMessageID & "\CONTROL", OpenMode.Output)
            PrintLine(fn1, sLine1)
            FileClose(fn1)
            ' Once the limit is reached the message itself is removed for this recipient, so a
            ' locked ONETIME pickup cannot be retried.
            If bPasscodeLocked Then
                'OK because check passcode is called by a 2nd level proc of message.set() fields are loaded
                message.sRecipient = sSMTPReply
                message.sFlag = sFlag
                message.sMessageID = sMessageID
                message.Delete()
                message.Cleanup()
            End If
        Else
            'Else we are in the normal STORE mode, lets get the header file and fild the MessageID we are looking for
            If IsIDInDir(sMailBoxDir, sMailBoxID) AndAlso File.Exists(sMailBoxDir & "\" & sMailBoxID & "_CTL") Then
                mydebug.message("a", "checkpasscode.------ MailboxID Checked out OK -----", "")
                mydebug.message("a", "checkpasscode.getting file " & sMailBoxDir & "\" & sMailBoxID & "_CTL", "")
                sMailBoxInfo = getfile(sMailBoxDir & "\" & sMailBoxID & "_CTL")
                sMailBoxInfo = oCrypt.Decrypt(sMailBoxInfo, env.sKey)
                sPasscodeArray = Split(sMailBoxInfo, vbCrLf)
                sSMTPReply = Mid(sPasscodeArray(0), InStr(sPasscodeArray(0), " ") + 1)
                mydebug.message("a", "checkpasscode.AUTHCODE read from MAILBOXID_CTL file", "")
                Dim iFailedAuth As Short = Mid(sPasscodeArray(3), InStr(sPasscodeArray(3), " ") + 1)
                mydebug.message("a", "checkpasscode.FAILED_AUTH from MAILBOXID_CTL file =" & CStr(iFailedAuth), "")
                Dim sCheck As String = Mid(sPasscodeArray(2), InStr(sPasscodeArray(2), " ") + 1)
                ' An empty stored passcode never matches, even against an empty entry.
                If sCheck = sPasscode And sCheck <> "" Then '----- GOOD PASSCODE ------
                    mydebug.message("a", "checkpasscode.Passcode OK, checking FAILED_AUTH", "")
                    '	else passcode is OK, so check the failed auth count
                    '	if failed auth is >= max failed auth then return fail
                    If iFailedAuth < envm.iMaxFailedLogin Then
                        mydebug.message("a", "checkpasscode.----- AUTHENTICATION OK ------", "")
                        log.Add(log.MessageType.PasscodeOK, sMailBoxID, "Authentication OK for " & sSMTPReply & " (STORE Mode)", log.AlertType.None)
                        ' A successful login clears the failed count back to 0.
                        sPasscodeArray(3) = "FAILED_AUTH 0"
                        ' FIRST=1 is reported on the first successful login only, because the flag
                        ' is turned off in the same rewrite.
                        If sPasscodeArray(6) = "FIRST True" Then
                            checkpasscode = "OK,AUTHOK,STORE,FIRST=1,REP=" & sSMTPReply
                            sPasscodeArray(6) = "FIRST False"
                        Else
                            checkpasscode = "OK,AUTHOK,STORE,FIRST=0,REP=" & sSMTPReply
                        End If
                    Else 'failed auth is >= max failed auth then reject the user
                        mydebug.message("a", "checkpasscode.----- ACCOUNT LOCKED, FAILED_AUTH =" & CStr(iFailedAuth), "")
                        log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Account Locked, to many failed Authentications for " & sSMTPReply & " (STORE Mode)", log.AlertType.None)
                        checkpasscode = "OK,DENIED"
                    End If
                Else '----- BAD PASSCODE ------
                    mydebug.message("a", "checkpasscode.----- BAD PASSCODE ------", "")
                    log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Incorrect Passcode Entered for " & sSMTPReply & " (STORE Mode)", log.AlertType.None)
                    ' Below the limit the count rises by one. For example, with a limit of 3 a
                    ' mailbox at 3 stays at 3, so the stored count is capped at the limit.
                    If iFailedAuth < envm.iMaxFailedLogin Then
                        mydebug.message("a", "checkpasscode.Adding 1 to FAILED_AUTH", "")
                        iFailedAuth += 1 'increment the failed auth count
                        sPasscodeArray(3) = "FAILED_AUTH " & CStr(iFailedAuth) 'update the failed auth field
                    End If
                    checkpasscode = "OK,DENIED"
                End If
                'Rebuild the line and reassemble the message
                sMailBoxInfo = Join(sPasscodeArray, vbCrLf)
                mydebug.message("a", "checkpasscode.Updating (MAILBOXID)_CTL file with new Failed_Auth count", "")
                mydebug.message("a", "checkpasscode." & sMailBoxID & "_CTL file updated", "")
                sMailBoxInfo = oCrypt.Encrypt(sMailBoxInfo, env.sKey)
                Dim fn4 = FreeFile()
                FileOpen(fn4, sMailBoxDir & "\" & sMailBoxID & "_CTL", OpenMode.Output)
                PrintLine(fn4, sMailBoxInfo)
                FileClose(fn4)
            Else
                ' An invalid or unknown mailbox id is denied without touching any file.
                mydebug.message("a", "checkpasscode.MailBoxID is incorrect!", "")
                log.Add(log.MessageType.AccessDeniad, sMailBoxID, "Unknown MailboxID", log.AlertType.None)
                checkpasscode = "OK,DENIED"
            End If
        End If
checkpasscode_exit:
        If Err.Number Then
            mydebug.message("a", "checkpasscode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    Private Sub message_missing(ByRef sMessageID As String)
        'notifies the browser that a message dosn't exist
        On Error GoTo message_missing_error
        Dim sHtmlTemplate As String

        ' Builds the message-not-found page from messageerror.htm. A reply button is added unless
        ' mail replies are set to NONE, and the inbox button and mailbox id are added only when
        ' the mailbox has a _CTL file.
        sHtmlTemplate = sHtmlDir & "\messageerror.htm"
        sHtmlTemplate = getfile(sHtmlTemplate)

        Dim sBackOption As String
        ' An existing mailbox _CTL file is taken to mean a STORE user, who can go back to an
        ' inbox. Otherwise the page offers no inbox link.
        If IsIDInDir(sMailBoxDir, sMailBoxID) AndAlso File.Exists(sMailBoxDir & "\" & sMailBoxID & "_CTL") Then
            sBackOption = "STORE"
        Else
            sBackOption = "ONETIME"
        End If

        Dim sTemp As String
        If env.sMailReply <> "NONE" Then
            sTemp = "<input type=" & Chr(34) & "image" & Chr(34) & " name=" & Chr(34) & "button2" & Chr(34) & " id=" & Chr(34) & "button2" & Chr(34) & " value=" & Chr(34) & "Reply" & Chr(34) & " src=" & Chr(34) & "images/buttons/reply.png" & Chr(34) & " alt=" & Chr(34) & "Reply" & Chr(34) & " onClick=" & Chr(34) & "doButton2()" & Chr(34) & ">"
            sHtmlTemplate = Replace(sHtmlTemplate, "$REPLY$", sTemp)
        Else
            sHtmlTemplate = Replace(sHtmlTemplate, "$REPLY$", "")
        End If

        If sBackOption = "STORE" Then 'Add the goto inbox button
            sTemp = "<input type=" & Chr(34) & "image" & Chr(34) & " src=" & Chr(34) & "images/buttons/gotoinbox.png" & Chr(34) & " alt=" & Chr(34) & "Goto Inbox" & Chr(34) & " onClick=" & Chr(34) & "doButton1()" & Chr(34) & ">"
            sHtmlTemplate = Replace(sHtmlTemplate, "$GOTOINBOX$", sTemp)
            sHtmlTemplate = Replace(sHtmlTemplate, "$MAILBOXID$", secommon.webdisplay(sMailBoxID))
        Else
            sHtmlTemplate = Replace(sHtmlTemplate, "$GOTOINBOX$", "")
        End If
        mydebug.message("a", "message_missing.sMessageID=" & sMessageID, "")
        sHtmlTemplate = Replace(sHtmlTemplate, "$MESSAGEID$", secommon.webdisplay(sMessageID))
        mydebug.message("a", "message_missing.Sending to Browser", "")
        ' The session cookie header must be written before send_data outputs the page.
        create_cookie(sMailBoxID)
        send_data(sHtmlTemplate)
' Errors resume at the next statement, so a failed step leaves its placeholder unreplaced but the
' page is still sent.
message_missing_error:
        If Err.Number Then
            mydebug.message("a", "message_missing.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub
    Private Sub send_error(ByVal sError As String)
        'sends a generic error to the browser, used when we need to show a generic error page
        On Error GoTo send_error_error
        Dim sHtmlTemplate As String

        ' Builds a generic error page the same way as message_missing, using genericerror.htm plus
        ' an $ERRORMESSAGE$ slot that receives sError as passed.
        sHtmlTemplate = sHtmlDir & "\genericerror.htm"
        sHtmlTemplate = getfile(sHtmlTemplate)

        Dim sBackOption As String
        ' The reply and inbox buttons follow the same rules as in message_missing.
        If IsIDInDir(sMailBoxDir, sMailBoxID) AndAlso File.Exists(sMailBoxDir & "\" & sMailBoxID & "_CTL") Then
            sBackOption = "STORE"
        Else
            sBackOption = "ONETIME"
        End If

        Dim sTemp As String
        If env.sMailReply <> "NONE" Then
            sTemp = "<input type=" & Chr(34) & "image" & Chr(34) & " name=" & Chr(34) & "button2" & Chr(34) & " id=" & Chr(34) & "button2" & Chr(34) & " value=" & Chr(34) & "Reply" & Chr(34) & " src=" & Chr(34) & "images/buttons/reply.png" & Chr(34) & " alt=" & Chr(34) & "Reply" & Chr(34) & " onClick=" & Chr(34) & "doButton2()" & Chr(34) & ">"
            sHtmlTemplate = Replace(sHtmlTemplate, "$REPLY$", sTemp)
        Else
            sHtmlTemplate = Replace(sHtmlTemplate, "$REPLY$", "")
        End If

        If sBackOption = "STORE" Then 'Add the goto inbox button
            sTemp = "<input type=" & Chr(34) & "image" & Chr(34) & " src=" & Chr(34) & "images/buttons/gotoinbox.png" & Chr(34) & " alt=" & Chr(34) & "Goto Inbox" & Chr(34) & " onClick=" & Chr(34) & "doButton1()" & Chr(34) & ">"
            sHtmlTemplate = Replace(sHtmlTemplate, "$GOTOINBOX$", sTemp)
            sHtmlTemplate = Replace(sHtmlTemplate, "$MAILBOXID$", secommon.webdisplay(sMailBoxID))
        Else
            sHtmlTemplate = Replace(sHtmlTemplate, "$GOTOINBOX$", "")
        End If
        mydebug.message("a", "request_error.sMessageID=" & sMessageID, "")
        sHtmlTemplate = Replace(sHtmlTemplate, "$MESSAGEID$", secommon.webdisplay(sMessageID))
        sHtmlTemplate = Replace(sHtmlTemplate, "$ERRORMESSAGE$", sError)
        mydebug.message("a", "request_error.Sending to Browser", "")
        create_cookie(sMailBoxID)
        send_data(sHtmlTemplate)
' As in message_missing, errors resume at the next statement, so the page is still sent.
send_error_error:
        If Err.Number Then
            mydebug.message("a", "request_error.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

End Module
