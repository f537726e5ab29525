Imports System.IO
Imports System.Web
Imports HtmlAgilityPack

Partial Module getmessage

    ''' <summary>
    ''' Builds the inbox page. It decrypts the mailbox control file, turns each message ID listed
    ''' there into a table row from the template below, then appends inbox2.htm. It refreshes the
    ''' session cookie before sending, and if the control file is absent it sends mailboxerror.htm
    ''' instead.
    ''' </summary>
    Private Sub goINBOX()
        On Error GoTo errexit

        mydebug.message("a", "goINBOX.----- Processing Action inbox ------------", "")

        ' Row template kept in sHTMLMessage. Each message copies it and fills the $ODD$,
        ' $MESSAGEID$, $SUBJECT$, $FROM$, $DATE$ and $URL$ placeholders one by one.
        sHTMLMessage = "<tr>"
        sHTMLMessage += "<td class=""inbox-$ODD$""><a href=""$URL$"">$FROM$</a></td>"
        sHTMLMessage += "<td class=""inbox-$ODD$"">$SUBJECT$</td><td class=""inbox-$ODD$"">&nbsp;$DATE$</td>"
        sHTMLMessage += "<td class=""inbox-$ODD$""><INPUT type=checkbox name=$MESSAGEID$></td></tr>"

        'Read in Control File
        If File.Exists(sMailBoxDir & "\" & sMailBoxID & "_CTL") Then
            sFileBuffer = getfile(sMailBoxDir & "\" & sMailBoxID & "_CTL")
            ' The control file is stored encrypted with env.sKey. After decrypting, it is handled
            ' as vbNewLine-separated lines addressed by index.
            sFileBuffer = oCrypt.Decrypt(sFileBuffer, env.sKey)
            FileLine = Split(sFileBuffer, vbNewLine)

            'Get LIST File
            sLists = Mid(FileLine(5), 14)
            mydebug.message("a", "goINBOX.Message_list=" & sLists, "")
            Lists = Split(sLists, " ")

            sHTML = getfile(sHtmlDir & "\inbox.htm")

            sHTML = Replace(sHTML, "$MAILBOXID$", secommon.webdisplay(sMailBoxID))
            ' Lists(0) came from a split on spaces, so it holds no space. InStr then returns 0 and
            ' Mid(...,1) yields the whole first ID.
            sHTML = secommon.SafeHTMLReplace(sHTML, "$RECIPIENT$", Mid(Lists(0), InStr(Lists(0), " ") + 1))
            sHTML = Replace(sHTML, "$BOOKMARKURL$", secommon.webdisplay(env.sURL & "?mailboxid=" & sMailBoxID & "&action=inbox"))

            mydebug.message("a", "goINBOX.Adding Message List to sHTML", "")

            ' Starting True makes the first row written "odd", with rows alternating from there.
            bOdd = True
            ' Walking from UBound down to 0 shows the last ID on the control line first. Empty
            ' entries, from doubled or trailing spaces, are skipped by the test below.
            For iList = UBound(Lists) To 0 Step -1

                If Lists(iList) = "" Then
                Else
                    sMessageID = Lists(iList)
                    mydebug.message("a", "goINBOX.Setting up message " & sMessageID, "")
                    ' Resume Next lets a missing or unreadable message CONTROL file be detected
                    ' through Err.Number instead of jumping to errexit. Both branches restore the
                    ' errexit handler afterwards.
                    On Error Resume Next
                    sControl = getfile(sMessageDir & "\" & sMessageID & "\CONTROL")
                    If Err.Number <> 0 Then
                        'If there is a problem reading the CONTROL file then skip this message
                        On Error GoTo errexit
                        mydebug.message("a", "goINBOX.Error getting CONTROL file, Skipping this message!", "")
                    Else
                        On Error GoTo errexit

                        sControl = oCrypt.Decrypt(sControl, env.sKey)
                        ' Only fixed line positions are used. Control(2) fills $FROM$, Control(4)
                        ' the subject and Control(5) the date, each taking the text after the
                        ' first colon.
                        Control = Split(sControl, vbNewLine)

                        If bOdd Then
                            bOdd = False 'Making every other row the same color for readability
                            sURLAdd = secommon.SafeHTMLReplace(sHTMLMessage, "$ODD$", "odd")
                        Else
                            bOdd = True
                            sURLAdd = secommon.SafeHTMLReplace(sHTMLMessage, "$ODD$", "even")
                        End If

                        sURLAdd = Replace(sURLAdd, "$MESSAGEID$", secommon.webdisplay(sMessageID))

                        Dim subject As String = Mid(Control(4), InStr(Control(4), ":") + 1)
                        ' A subject line whose key before the colon is "SUBJECTB64" carries a
                        ' Base64 value, which is decoded before display.
                        If Left(Control(4), InStr(Control(4), ":") - 1) = "SUBJECTB64" Then
                            subject = seBase64Decode(subject)
                        End If
                        sURLAdd = Replace(sURLAdd, "$SUBJECT$", secommon.webdisplay(subject))
                        sURLAdd = secommon.SafeHTMLReplace(sURLAdd, "$FROM$", Mid(Control(2), InStr(Control(2), ":") + 1))
                        sTmp = Mid(Control(5), InStr(Control(5), ":") + 1)
                        ' Keeps the date text up to the first space and drops any time part. The
                        ' remainder is split on "/" as day/month/year.
                        sTmp = Left(sTmp, InStr(sTmp, " ") - 1)
                        Dim aDate() As String = Split(sTmp, "/")

                        Dim sDay As String = aDate(0)
                        Dim sMonth As String = (aDate(1))
                        ' Only the first four characters of the third part are used as the year,
                        ' so anything attached after the year is ignored.
                        Dim sYear As String = (aDate(2)).Substring(0, 4)
                        mydebug.message("a", "goINBOX.Day=" & sDay, "")
                        mydebug.message("a", "goINBOX.Month=" & sMonth, "")
                        mydebug.message("a", "goINBOX.Year=" & sYear, "")

                        ' Out-of-range day or month values make the DateTime constructor raise an
                        ' error. errexit logs it and resumes at the next statement.
                        Dim rdate As DateTime = New DateTime(CInt(sYear), CInt(sMonth), CInt(sDay))

                        ' Shows the day number unpadded, the month as its culture-specific
                        ' abbreviated name, and the four-digit year.
                        sURLAdd = secommon.SafeHTMLReplace(sURLAdd, "$DATE$", rdate.Day & " " & rdate.ToString("MMM") & " " & rdate.Year)
                        ' Each sender link opens the getmess action for this mailbox and message.
                        sURL = "/secmail?mailboxid=" & sMailBoxID & "&action=getmess&messageid=" & sMessageID
                        sURLAdd = secommon.SafeHTMLReplace(sURLAdd, "$URL$", sURL)
                        sHTML = sHTML & sURLAdd & vbNewLine
                    End If
                End If
            Next

            sTmp = getfile(sHtmlDir & "\inbox2.htm")
            sHTML = sHTML & sTmp

            mydebug.message("a", "goINBOX.Sending to Browser", "")
            ' Cookie headers are written before send_data sends the page body, so they reach the
            ' browser as headers.
            Call create_cookie(sMailBoxID)
            Console.Write("Set-cookie:" & sCookie & "; path=/; " & sSecure & vbNewLine)
            Call send_data(sHTML)
        Else
            sHTML = getfile(sHtmlDir & "\mailboxerror.htm")
            mydebug.message("a", "goINBOX.Sending to Browser", "")
            Call create_cookie(sMailBoxID)
            Call send_data(sHTML)
        End If
        Exit Sub
' Every error is logged and execution resumes at the statement after the failing one, so one bad
' step does not stop the page from being sent.
errexit:
        If Err.Number <> 0 Then
            mydebug.message("a", "goINBOX.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If


    End Sub

    ''' <summary>
    ''' Handles the bulk delete and accepts only a POST whose nonce matches the cookie nonce. The
    ''' query string is read from just past the "Delete+Selected" marker. The 15-character marker
    ''' and the one character after it are skipped by the +16, and the rest is split on "&amp;".
    ''' Each "name=on" pair is a ticked checkbox whose name is a message ID, as set by the
    ''' $MESSAGEID$ checkbox in the inbox row template.
    ''' </summary>
    Private Sub goDELETESELECTED()
        On Error GoTo errexit

        mydebug.message("a", "goDELETESELECTED.----- Processing Action Delete+Selected ------------", "")

        If bIsPost Then
            If sCookieNonce <> sNonce Then
                mydebug.message("a", "goDELETE.The posted nonce and cookie nonce did not match!", "")
                send_error("Error: Possible CSRF attack detected, please try again.")
                Exit Sub
            End If

            sDellist = Mid(sQueryString, InStr(sQueryString, "Delete+Selected") + 16)
            mydebug.message("a", "goDELETESELECTED.deletelist=" & sDellist, "")
            dellist = Split(sDellist, "&")
            ' The recipient is the part of sLorviLin3 before its first colon. The recipient,
            ' mailbox and flag are set once and reused for every message, with only sMessageID
            ' changing.
            message.sRecipient = Left(sLorviLin3, InStr(sLorviLin3, ":") - 1)
            message.sMailBoxID = sMailBoxID
            message.sFlag = "STORE"
            For i = 0 To UBound(dellist)
                If Mid(dellist(i), InStr(dellist(i), "=") + 1) = "on" Then
                    sTmp = Left(dellist(i), InStr(dellist(i), "=") - 1)
                    ' IDs that fail CheckID are passed to message_missing and never used in a file
                    ' path.
                    If CheckID(sTmp) Then
                        mydebug.message("a", "goDELETESELECTED.Deleting Message " & sTmp, "")
                        ' A message whose CONTROL file is already gone is skipped quietly, so
                        ' resubmitting the same form does not try the delete again.
                        If File.Exists(sMessageDir & "\" & sTmp & "\CONTROL") Then
                            message.sMessageID = sTmp
                            ' Delete is followed by Cleanup on the shared message object for each
                            ' selected ID.
                            message.Delete()
                            message.Cleanup()
                        Else
                            mydebug.message("a", "goDELETESELECTED.message doesn't exist, skipping", "")
                        End If
                    Else
                        Call message_missing(sTmp)
                    End If
                Else
                    mydebug.message("a", "goDELETESELECTED.Ignoring " & dellist(i), "")
                End If
            Next

            ' Re-renders the inbox so the response shows the list after the deletions.
            Call goINBOX()
        Else
            mydebug.message("a", "goDELETE.This was not called from a post request", "")
            Call send_error("Error: This function must be performed by a POST request.")
        End If

        Exit Sub
errexit:
        If Err.Number <> 0 Then
            mydebug.message("a", "goDELETESELECTED.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Single-message delete of sOption(1). It has the same POST and nonce requirements as the bulk
    ''' delete, and the inbox is redrawn only when the ID passes CheckID.
    ''' </summary>
    Private Sub goDELETE()
        On Error GoTo errexit

        mydebug.message("a", "goDELETE.----- Processing Action delete ------------", "")

        If bIsPost Then
            If sCookieNonce <> sNonce Then
                mydebug.message("a", "goDELETE.The posted nonce and cookie nonce did not match!", "")
                send_error("Error: Possible CSRF attack detected, please try again.")
                Exit Sub
            End If

            If CheckID(sOption(1)) Then
                message.sRecipient = Left(sLorviLin3, InStr(sLorviLin3, ":") - 1)
                message.sMailBoxID = sMailBoxID
                message.sFlag = "STORE"
                message.sMessageID = sOption(1)
                message.Delete()
                message.Cleanup()
                Call goINBOX()
            Else
                Call message_missing(sOption(1))
            End If
        Else
            mydebug.message("a", "goDELETE.This was not called from a post request", "")
            Call send_error("Error: This function must be performed by a POST request.")
        End If
        Exit Sub
errexit:
        If Err.Number <> 0 Then
            mydebug.message("a", "goDELETE.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Logs off by overwriting both session cookies with empty values and a past expiry. The cookie
    ''' headers are written before the logoff page body.
    ''' </summary>
    Private Sub goLOGOFF()
        On Error GoTo errexit

        mydebug.message("a", "goLOGOFF.----- Processing Action logoff ------------", "")
        Console.Write("Set-cookie: LorviLinMail= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)
        Console.Write("Set-cookie: LorviLin3= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)

        sHTML = getfile(sHtmlDir & "\logoff.htm")
        Call send_data(sHTML)
        Exit Sub
errexit:
        If Err.Number <> 0 Then
            mydebug.message("a", "goLOGOFF.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Logs off from a message view. The message's CONTROL file is read first, and a message whose
    ''' flag is ONETIME is deleted before the cookies are cleared and the logoff page is sent.
    ''' </summary>
    Private Sub goLOGOFFMESS()
        On Error GoTo errexit

        mydebug.message("a", "goLOGOFFMESS.----- Processing Action logoffmess ------------", "")

        If CheckID(sOption(1)) Then
            sFileBuffer = getfile(sMessageDir & "\" & sOption(1) & "\CONTROL")
        Else
            ' An ID that fails CheckID leaves the buffer empty, which skips the flag check and any
            ' deletion.
            sFileBuffer = ""
        End If
        If sFileBuffer = "" Then
            'File Could Not Be Read!
        Else
            sFileBuffer = oCrypt.Decrypt(sFileBuffer, env.sKey)
            FileLine = Split(sFileBuffer, vbNewLine)
            ' The flag is the text after the first colon on the first CONTROL line.
            sFlag = Mid(FileLine(0), InStr(FileLine(0), ":") + 1)
            mydebug.message("a", "goLOGOFFMESS.FLAG From CONTROL file=" & sFlag, "")

            'If FLAG = ONETIME then delete the mesasage
            If sFlag = "ONETIME" Then
                mydebug.message("a", "goLOGOFFMESS.Deleting Message " & sOption(1), "")
                message.sRecipient = Left(sLorviLin3, InStr(sLorviLin3, ":") - 1)
                message.sFlag = sFlag
                message.sMessageID = sOption(1)
                message.Delete()
                message.Cleanup()
            End If

        End If

        Console.Write("Set-cookie: LorviLinMail= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)
        Console.Write("Set-cookie: LorviLin3= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)

        sHTML = getfile(sHtmlDir & "\logoff.htm")
        Call send_data(sHTML)
        Exit Sub
errexit:
        If Err.Number <> 0 Then
            mydebug.message("a", "goLOGOFFMESS.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Validates the LorviLinMail cookie value, whose layout is ID:hhmmss:ddmmyyyy:hash. It returns
    ''' the mailbox ID when all checks pass and the string "FALSE" otherwise. Each failing check
    ''' after the ID match is logged as an access-denied entry.
    ''' </summary>
    Private Function check_cookie(ByRef sLorviLin As String, ByRef iMailInactive As Int16, ByRef sMailBoxID As String) As String
        Dim sResults As String
        Dim sCheck As String
        Dim sData As String()

        On Error GoTo errexit

        mydebug.message("a", "check_cookie.Running check_cookie Function", "")
        sResults = "FALSE"
        If sLorviLin = "" Then
        Else
            sData = Split(sLorviLin, ":")
            Dim RecipientID As String = sData(0)
            mydebug.message("a", "check_cookie.MailboxID from LorviLin Cookie=" & RecipientID, "")
            mydebug.message("a", "check_cookie.sMailboxID=" & sMailBoxID, "")

            ' The cookie is accepted only for the mailbox named in the current request.
            If sMailBoxID <> RecipientID Then
                mydebug.message("a", "check_cookie.sMailboxID doesn't match the cookies MailboxID!", "")
                sResults = "FALSE"
            Else
                ' UBound of 3 means exactly four colon-separated fields.
                If UBound(sData) = 3 Then
                    Dim sCTime As DateTime = Date.Now
                    mydebug.message("a", "Check_cookie.Current Time=" & sCTime.ToString, "")
                    Dim sMailboxTime As DateTime
                    ' Reads the fields in the layout create_cookie writes. From the time field it
                    ' takes hours (0,2), minutes (2,2) and seconds (4,2). From the date field it
                    ' takes day (0,2), month (2,2) and year (4,4).
                    sMailboxTime = New DateTime _
                    (CInt(sData(2).Substring(4, 4)), CInt(sData(2).Substring(2, 2)), _
                    CInt(sData(2).Substring(0, 2)), CInt(sData(1).Substring(0, 2)), _
                    CInt(sData(1).Substring(2, 2)), CInt(sData(1).Substring(4, 2)))
                    mydebug.message("a", "Check_cookie.Cookie Time=" & sMailboxTime.ToString, "")
                    Dim sMailBoxTimeOut As DateTime
                    ' Expiry is the issue time plus iMailInactive minutes. For example, a cookie
                    ' issued at 143000 with 20 minutes is accepted only before 14:50:00, because
                    ' the comparison is strictly less-than.
                    sMailBoxTimeOut = sMailboxTime.AddMinutes(iMailInactive)
                    mydebug.message("a", "Check_cookie.Cookie Time Plus Timeout=" & sMailBoxTimeOut.ToString, "")

                    If sCTime < sMailBoxTimeOut Then
                        mydebug.message("a", "check_cookie.Session cookie hasn't timed out", "")
                        ' Recomputes the hash exactly as create_cookie builds it: the three data
                        ' fields joined by colons with env.sKey appended. Any edit to the ID, time
                        ' or date therefore gives a different hash.
                        sCheck = oCrypt.HashSha1(sData(0) & ":" & sData(1) & ":" & sData(2) & env.sKey)
                        If sCheck = sData(3) Then
                            mydebug.message("a", "check_cookie.Hash checked out OK", "")
                            sResults = sData(0)
                        Else
                            mydebug.message("a", "check_cookie.Hash failed!, cookie has been changed!", "")
                            'Log this attempt to access the system, with a bad hash.
                            Call log.Add(log.MessageType.AccessDeniad, RecipientID, "LorviLin Cookie Has Been Tampered With!", log.AlertType.None)
                            sResults = "FALSE"
                        End If
                    Else
                        mydebug.message("a", "check_cookie.Session cookie timed out!", "")
                        'Log that the cookie timed out
                        Call log.Add(log.MessageType.AccessDeniad, RecipientID, "LorviLin Cookie Timed Out", log.AlertType.None)
                        sResults = "FALSE"
                    End If
                Else
                    mydebug.message("a", "check_cookie.Cookie has been Truncated, there should be 4 fields", "")
                    'Log that the Cookie has been truncated
                    Call log.Add(log.MessageType.AccessDeniad, RecipientID, "LorviLin Cookie Truncated", log.AlertType.None)
                    sResults = "FALSE"
                End If
            End If
        End If

        mydebug.message("a", "check_cookie.Returning " & sResults, "")
        check_cookie = sResults
        Exit Function
errexit:
        If Err.Number <> 0 Then
            mydebug.message("a", "check_cookie.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Issues a fresh session cookie stamped with the current time and date. The value is stored in
    ''' sLorviLin and a LorviLinMail Set-cookie header is written immediately. The function result
    ''' is never assigned, and callers invoke it with Call.
    ''' </summary>
    Private Function create_cookie(ByRef sMailBoxID As String) As String
        Dim sTime As String
        Dim sMonth, sDay, sDate As String
        Dim sCookieData, sHash As String
        On Error GoTo errexit
        Dim sCookie As String = ""
        'Generate Time 
        sTime = DatePart(DateInterval.Hour, TimeOfDay)
        ' The numeric comparison pads single-digit values. For example, at 9:05 the hour becomes
        ' "09" and the minute "05", giving "090500" after the seconds are added.
        If sTime < 10 Then
            sTime = "0" & sTime
        End If
        Dim sMin As String
        sMin = DatePart(DateInterval.Minute, TimeOfDay)
        If sMin < 10 Then
            sMin = "0" & sMin
        End If
        ' Seconds are fixed at 00, so the timeout in check_cookie counts from the start of the
        ' issuing minute.
        sTime = sTime & sMin & "00" 'Second are going to be "00"
        mydebug.message("a", "create_cookie.Time=" & sTime, "")

        'Generate Date
        sMonth = DatePart(DateInterval.Month, Today)
        If sMonth < 10 Then
            sMonth = "0" & sMonth
        End If
        sDay = DatePart(DateInterval.Day, Today)
        If sDay < 10 Then
            sDay = "0" & sDay
        End If
        ' Day and month are zero-padded and the year has four digits, giving the eight-character
        ' ddmmyyyy field that check_cookie slices.
        sDate = sDay & sMonth & DatePart(DateInterval.Year, Today)
        mydebug.message("a", "create_cookie.Date=" & sDate, "")

        'Generate Cookie
        sCookieData = sMailBoxID & ":" & sTime & ":" & sDate
        mydebug.message("a", "create_cookie.Cookie Data =" & sCookieData, "")

        ' The key is appended directly after the date with no separator. check_cookie must hash in
        ' this same way for the comparison to match.
        sHash = oCrypt.HashSha1(sCookieData & env.sKey)
        sLorviLin = sCookieData & ":" & sHash
        sCookie = "LorviLinMail=" & sLorviLin
        mydebug.message("a", "create_cookie.Sending Cookie", "")
        Console.Write("Set-cookie:" & sCookie & "; path=/; " & sSecure & vbNewLine)


        Exit Function
errexit:
        If Err.Number <> 0 Then
            mydebug.message("a", "create_cookie.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Reads the whole file as UTF-8 text. A missing file raises an error from the StreamReader
    ''' constructor into the caller's error handler, which is what goINBOX tests for at its
    ''' per-message CONTROL read.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        Dim Encoding As System.Text.Encoding = System.Text.Encoding.UTF8
        Dim BuffReader As New IO.StreamReader(sFile, Encoding) 'default to UTF8
        Dim sLine As String

        mydebug.message("a", "getfile.opening file " & sFile, "")

        sLine = BuffReader.ReadToEnd()
        BuffReader.Close()

        mydebug.message("a", "getfile.read " & sLine.Length.ToString & " bytes", "")
        Return sLine

    End Function

End Module
