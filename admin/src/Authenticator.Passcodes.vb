' Builds and queues outbound authentication messages. sendauthcode2 picks or generates a
' six-character passcode, chooses a message template from the user's state flags, fills its
' placeholders, URL-encodes it and passes a keyword-per-line request to secommon.writesmsid, and
' sendauthpush queues a push request in the same format. offlinecode keeps a per-user record in a
' two-valued directory attribute: a 20-character field of two ddMMyyHHmm stamps and a 12-character
' pair of passcodes. The methods share class fields such as sLdapPasscodes, whose first character
' selects the delivery mode, and the sMultiPasscode fields, which sendauthcode2 reformats in
' place.
Imports System.Web
Partial Friend Class Authenticator

    ''' <summary>
    ''' Returns the passcode it queued, or "######" when writesmsid reports "ERROR". Because of On
    ''' Error with Resume Next, a failing statement is logged and skipped, so later steps run with
    ''' whatever values the variables already held.
    ''' </summary>
    Private Function sendauthcode2(ByRef sMobile As String, ByRef bUserCreatePin As Boolean, ByRef bOffline As Boolean) As String
        On Error GoTo L0


        Dim sPasscode As String
        Dim sMessage As String
        Dim sPasscodeMessage As String
        Dim sPasscode_withspaces As String
        Dim sDate As String
        Dim sReply As String

        sReply = ""

        Dim sTemplateDir As String
        sTemplateDir = AppEnvironment.sDirData & "\MAILTEMPLATE\"
        Dim sSpaceChar As String

        ' In mode "D" the code is characters 9 to 14 of sLdapPasscodes. Mode "M", or three-code
        ' mode outside mode "R", reuses sMultiPasscode1, which was fetched earlier. Every other
        ' case gets a fresh random six-character code.
        If Left(sLdapPasscodes, 1) = "D" Then
            sPasscode = sLdapPasscodes.Substring(8, 6)
        Else
            If (AppEnvironment.b3OneTimeCodes And Left(sLdapPasscodes, 1) <> "R") Or Left(sLdapPasscodes, 1) = "M" Then
                'Already Fetched a passcode
                sPasscode = sMultiPasscode1
            Else
                sPasscode = oCrypt.Random(6)
            End If
        End If

        mydebug.message("a", "auth.sendauthcode2.Authentication Code=******", "")


        ' offlinecode stores sPasscode as the newest code in the directory record and returns the
        ' previously stored code.
        If bOffline Then
            sReply = Me.offlinecode(UserDn, sPasscode)
        End If


        sPasscode_withspaces = sPasscode

        ' A blank configured separator falls back to a single space.
        sSpaceChar = AppEnvironment.sPasscodeSpacingChar
        If sSpaceChar = "" Then
            sSpaceChar = " "
        End If

        ' With "123456" and a space separator, spacing 2 gives "12 34 56", spacing 1 gives "1 2 3
        ' 4 5 6", and any other value leaves the code unbroken. Each Substring needs at least six
        ' characters. The extra codes are overwritten with their spaced form, so later readers of
        ' those fields see the spaced text.
        If AppEnvironment.iPasscodeSpacing = 2 Then
            sPasscode_withspaces = sPasscode.Substring(0, 2) & sSpaceChar & sPasscode.Substring(2, 2) & sSpaceChar & sPasscode.Substring(4, 2)
            If (bOneTimePasscodeMode And AppEnvironment.b3OneTimeCodes) Or Left(sLdapPasscodes, 1) = "M" Then
                sMultiPasscode2 = sMultiPasscode2.Substring(0, 2) & sSpaceChar & sMultiPasscode2.Substring(2, 2) & sSpaceChar & sMultiPasscode2.Substring(4, 2)
                sMultiPasscode3 = sMultiPasscode3.Substring(0, 2) & sSpaceChar & sMultiPasscode3.Substring(2, 2) & sSpaceChar & sMultiPasscode3.Substring(4, 2)
            End If
        ElseIf AppEnvironment.iPasscodeSpacing = 1 Then
            sPasscode_withspaces = sPasscode.Substring(0, 1) & sSpaceChar & sPasscode.Substring(1, 1) & sSpaceChar & sPasscode.Substring(2, 1) & sSpaceChar & sPasscode.Substring(3, 1) & sSpaceChar & sPasscode.Substring(4, 1) & sSpaceChar & sPasscode.Substring(5, 1)
            If (bOneTimePasscodeMode And AppEnvironment.b3OneTimeCodes) Or Left(sLdapPasscodes, 1) = "M" Then
                sMultiPasscode2 = sMultiPasscode2.Substring(0, 1) & sSpaceChar & sMultiPasscode2.Substring(1, 1) & sSpaceChar & sMultiPasscode2.Substring(2, 1) & sSpaceChar & sMultiPasscode2.Substring(3, 1) & sSpaceChar & sMultiPasscode2.Substring(4, 1) & sSpaceChar & sMultiPasscode2.Substring(5, 1)
                sMultiPasscode3 = sMultiPasscode3.Substring(0, 1) & sSpaceChar & sMultiPasscode3.Substring(1, 1) & sSpaceChar & sMultiPasscode3.Substring(2, 1) & sSpaceChar & sMultiPasscode3.Substring(3, 1) & sSpaceChar & sMultiPasscode3.Substring(4, 1) & sSpaceChar & sMultiPasscode3.Substring(5, 1)
            End If
        End If


        ' An empty customer name falls back to the configured one before the $CUSTOMER$
        ' substitutions below.
        If sCustomer = "" Then sCustomer = AppEnvironment.sCustomerName

        ' With no custom message, the first true condition picks the template, in this order:
        ' password warning, helpdesk enrol, mobile number enrol, soft token enrol, voice call
        ' enrol, user-created PIN, the failed-login limit reached, and otherwise the normal
        ' passcode template.
        If sCustomMessage = "" Then
            If bPasswordWarning Then
                ' When email is forced and the destination does not contain "email" in any case,
                ' the expiry notice goes as a separate email to the user's directory mail address.
                ' The SMS then falls back to the ordinary passcode template.
                If envm.bPassword_Expiry_Notice_Force_Email = True And Not sMobile.ToLower.Contains("email") Then
                    Dim sEmailMessage As String = ""
                    sEmailMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smspasswordexpired.txt", sUserID)
                    sEmailMessage = Replace(sEmailMessage, "$PASSCODE$ ", "")
                    sEmailMessage = Replace(sEmailMessage, "Passcode", "")
                    Dim sURLPW As String = AppEnvironment.sURLSetpin
                    ' The password-change URL is the set-PIN URL with "secenrol" replaced by
                    ' "password".
                    sURLPW = Replace(sURLPW, "secenrol", "password")
                    sEmailMessage = Replace(sEmailMessage, "$URLPASSWORD$", sURLPW)
                    sEmailMessage = Replace(sEmailMessage, "$CUSTOMER$", "")

                    Dim sSubject As String = ""

                    ' The subject is the text between "[SUBJECT] " and the first CRLF, and +10
                    ' skips the tag. For example, with "[SUBJECT] Expiry" then CRLF, iPos is 10
                    ' and the CRLF is at 16, so the subject is "Expiry". The tag line is then
                    ' removed from the body.
                    Dim iPos As Integer = sEmailMessage.IndexOf("[SUBJECT] ") + 10
                    sSubject = sEmailMessage.Substring(iPos, sEmailMessage.IndexOf(vbCrLf) - iPos)
                    sEmailMessage = Replace(sEmailMessage, "[SUBJECT] " & sSubject, "")

                    Dim sEmailAddress As Object = seldap.getoneproperty(UserDn, seldap.sLdapMailAttribute)

                    secommon.SendEmailMessage(AppEnvironment.sMailAdmin, CStr(sEmailAddress), sSubject, sEmailMessage, Nothing, False)

                    sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smspasscode.txt", sUserID)
                Else

                    sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smspasswordexpired.txt", sUserID)
                    Dim sURLPW As String = AppEnvironment.sURLSetpin
                    sURLPW = Replace(sURLPW, "secenrol", "password")
                    sMessage = Replace(sMessage, "$URLPASSWORD$", sURLPW)

                    ' In modes R, V, S, T and P the expiry text drops its passcode placeholder and
                    ' the word "Passcode", so only the password notice remains.
                    If Left(sLdapPasscodes, 1) = "R" Or Left(sLdapPasscodes, 1) = "V" Or Left(sLdapPasscodes, 1) = "S" Or Left(sLdapPasscodes, 1) = "T" Or Left(sLdapPasscodes, 1) = "P" Then
                        sMessage = Replace(sMessage, "$PASSCODE$ ", "")
                        sMessage = Replace(sMessage, "Passcode", "")
                    End If
                End If
            ElseIf bHelpdesk_Enrol = True Then
                sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smshelpdeskenrol.txt", sUserID)
                sMessage = Replace(sMessage, "$URLHELPDESK$", AppEnvironment.sURLSetpin)
            ElseIf bMobileNumberEnrol = True Then
                sMessage = Me.secommon.GetMultiDomainTemplate(sTemplateDir, "mobilenumberenrol.txt", sUserID)
                sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
                sMessage = Replace(sMessage, "$ENROLURL$", AppEnvironment.sURLSetpin)

            ElseIf bSoftTokenEnrol = True Then
                sMessage = Me.secommon.GetMultiDomainTemplate(sTemplateDir, "softtokenenrol.txt", sUserID)
                sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
                sMessage = Replace(sMessage, "$ENROLURL$", AppEnvironment.sURLSetpin)

            ElseIf bVoiceCallEnrol = True Then
                sMessage = Me.secommon.GetMultiDomainTemplate(sTemplateDir, "voicecallenrol.txt", sUserID)
                sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
                sMessage = Replace(sMessage, "$ENROLURL$", AppEnvironment.sURLSetpin)
            ElseIf bUserCreatePin Then
                sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smscreatepin.txt", sUserID)
                sMessage = Replace(sMessage, "$URLHELPDESK$", AppEnvironment.sURLSetpin)

            ElseIf iFailedAuth >= envm.iMaxFailedLogin Then
                sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smsaccountdisabled.txt", sUserID)

            Else
                ' The offline and online variants each have an email form, chosen when the
                ' destination starts with "EMAIL" in upper case.
                If bOffline Then
                    If Left(sMobile, 5) = "EMAIL" Then
                        sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smspasscodeviaemailoffline.txt", sUserID)
                    Else
                        sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smspasscodeoffline.txt", sUserID)
                    End If
                Else
                    If Left(sMobile, 5) = "EMAIL" Then
                        sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smspasscodeviaemail.txt", sUserID)
                    Else
                        sMessage = Me.secommon.GetMultiDomainTemplate(Me.sSMSTemplateDir, "smspasscode.txt", sUserID)
                    End If
                End If

                ' A footer line is appended only in the normal passcode branch, unless
                ' configuration blocks it.
                If Not AppEnvironment.bBlockPoweredBy Then
                    sMessage = sMessage & vbCrLf & "Powered by LorviLin"
                End If

            End If

        Else

            ' A custom message replaces every template, after URL decoding. It still goes through
            ' the placeholder replacement below.
            sMessage = Me.secommon.seURLDecode(sCustomMessage)
        End If

        ' The second and third codes are appended on their own lines in three-code mode (except
        ' mode "R") or in mode "M".
        If (bOneTimePasscodeMode And AppEnvironment.b3OneTimeCodes And Left(sLdapPasscodes, 1) <> "R") Or Left(sLdapPasscodes, 1) = "M" Then
            sMessage = sMessage & vbCrLf & sMultiPasscode2 & vbCrLf & sMultiPasscode3 'Add lines 2 & 3 of offline codes
        End If

        sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
        sMessage = Replace(sMessage, "$PASSCODE$", sPasscode_withspaces)
        sMessage = Replace(sMessage, "$USERID$", sUserID)
        ' Placeholders are filled first, then the whole text is URL-encoded, so CRLFs inside the
        ' message cannot split the line-based request built below.
        sMessage = HttpUtility.UrlEncode(sMessage)

        'Real Time / Ondemand
        Dim bRealTime As Boolean = False
        ' REALTIME is True only for mode "R" when no password warning is being sent.
        If Left(sLdapPasscodes, 1) = "R" And bPasswordWarning = False Then
            bRealTime = True
        End If

        Dim bVoice As Boolean = False

        ' Voice mode sends an empty message. The spoken text goes to sReplyMessage, and the
        ' session key is "SE" plus the SHA-1 of "V", the passcode, the getdatetime stamp and
        ' seldap.sKey. That key is carried on the VOICECALL line.
        If Left(sLdapPasscodes, 1) = "V" Then
            bVoice = True
            sMessage = ""
            sReplyMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "voicecall.txt", sUserID)
            sReplyMessage = Replace(sReplyMessage, "$PASSCODE$", sPasscode_withspaces)
            sDate = "V" & sPasscode & getdatetime()
            sNewSessionKey = "SE" & oCrypt.HashSha1(sDate & seldap.sKey)
            mydebug.message("a", "auth.sendauthcode2.SessionKey=******", "")
        End If

        ' The request has one keyword per line: FLAG, MOBILE_NUMBER, MESSAGE, SENDER, REALTIME and
        ' VOICECALL.
        sPasscodeMessage = "FLAG AUTH" & vbCrLf

        If bSimpleSMS Then
            sPasscodeMessage = sPasscodeMessage & "MOBILE_NUMBER SIMPLE" & sMobile & vbCrLf
        Else
            sPasscodeMessage = sPasscodeMessage & "MOBILE_NUMBER " & sMobile & vbCrLf
        End If
        sPasscodeMessage = sPasscodeMessage & "MESSAGE " & sMessage & vbCrLf
        sPasscodeMessage = sPasscodeMessage & "SENDER " & sUserIDFQ & vbCrLf
        ' Concatenating a Boolean writes the text "True" or "False".
        sPasscodeMessage = sPasscodeMessage & "REALTIME " & bRealTime & vbCrLf
        If bVoice Then
            sPasscodeMessage = sPasscodeMessage & "VOICECALL " & sNewSessionKey
        Else
            sPasscodeMessage = sPasscodeMessage & "VOICECALL " & "False"
        End If

        Dim sFileName As String

        sFileName = secommon.writesmsid(sPasscodeMessage)
        If sFileName = "ERROR" Then
            Return "######"
        End If

        mydebug.message("a", "auth.sendauthcode2.returning ******", "")

        Return sPasscode

L0:
        ' Err.Number is 0 when execution falls into the label without an error. Otherwise the
        ' error is logged and execution resumes at the statement after the one that failed.
        If Err.Number = 0 Then Exit Function
        mydebug.message("a", "auth.sendauthcode2.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End Function

    ''' <summary>
    ''' Queues a push request addressed as "PUSH:&lt;phone type&gt;:&lt;user data&gt;", with the
    ''' notification data as MESSAGE. Returns "OK", or the "ERROR" text from writesmsid.
    ''' </summary>
    Public Function sendauthpush(phone_type As softtoken.PhoneType, push_user_data As String, push_notification_data As String) As String
        On Error GoTo L0

        Dim sPasscodeMessage As String

        Dim sMobileAddress As String = "PUSH:" & phone_type.ToString & ":" & push_user_data

        sPasscodeMessage = "FLAG AUTH" & vbCrLf
        sPasscodeMessage = sPasscodeMessage & "MOBILE_NUMBER " & sMobileAddress & vbCrLf
        sPasscodeMessage = sPasscodeMessage & "MESSAGE " & push_notification_data & vbCrLf
        sPasscodeMessage = sPasscodeMessage & "SENDER " & sUserIDFQ & vbCrLf
        sPasscodeMessage = sPasscodeMessage & "REALTIME False" & vbCrLf
        sPasscodeMessage = sPasscodeMessage & "VOICECALL False" & vbCrLf
        ' A PUSHMESSAGE line is added only when a custom message exists. Stripping $PASSCODE$
        ' changes the shared sCustomMessage field itself.
        If sCustomMessage = "" Then
            mydebug.message("a", "auth.sendauthpush.no custom push message, skipping this", "")
        Else
            sCustomMessage = Replace(sCustomMessage, "$PASSCODE$", "")
            sPasscodeMessage = sPasscodeMessage & "PUSHMESSAGE " & sCustomMessage
        End If

        Dim sFileName As String

        sFileName = secommon.writesmsid(sPasscodeMessage)

        If sFileName = "ERROR" Then
            mydebug.message("a", "auth.sendauthpush.Failed to write sms request", "")
            Return sFileName
        End If

        mydebug.message("a", "auth.sendauthpush.returning OK", "")
        Return "OK"

L0:
        If Err.Number = 0 Then Exit Function
        mydebug.message("a", "auth.sendauthpush.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End Function


    ''' <summary>
    ''' Returns the stored passcode for the user's offline use, or "UNKNOWN". In either case it
    ''' rewrites the record so that sNewPasscode becomes the newest code.
    ''' </summary>
    Friend Function offlinecode(sDN As String, sNewPasscode As String) As String
        'Offline passcode will be returned to caller
        On Error GoTo L0

        Dim oldDate As String
        Dim oldPasscodes As String
        Dim DateOfLastPasscode As String

        Dim sMonth As String
        Dim sDay As String
        Dim sHour As String
        Dim sMin As String
        Dim sNewDate As String
        Dim sNewPasscodes As String
        Dim sLastPasscode As String

        'Get Ldap record for offlinecode
        mydebug.message("a", "auth.offlinecode.calling getldap", "")
        Dim reply As String
        ' Reads the date field into LDAPValue and the passcode pair into LDAPValue2. After an
        ' "ERR" reply the result is set to "UNKNOWN", but the method goes on with whatever values
        ' seldap holds.
        reply = seldap.gettwopropertymulti(sDN, seldap.sLdapAttribute2, 0, False, 1, True)
        If Left(reply, 3) = "ERR" Then
            offlinecode = "UNKNOWN"
        End If
        oldDate = seldap.LDAPValue
        oldPasscodes = seldap.LDAPValue2

        mydebug.message("a", "auth.offlinecode.Dates=" & oldDate, "")
        mydebug.message("a", "auth.offlinecode.Passcodes=******", "")

        ' Characters 1 to 10 of the date field are the last login time and characters 11 to 20 the
        ' last passcode-sent time, both as ddMMyyHHmm. "0000000000" in either half means unknown.
        If oldDate <> "" Then
            'Convert old offlinedates
            If oldDate.Substring(0, 10) = "0000000000" Then
                mydebug.message("a", "auth.offlinecode.Last Login Time Unknown", "")
                offlinecode = "UNKNOWN"

            Else

                Dim dtLastLogin, dtLastPasscode As DateTime
                dtLastLogin = New DateTime(oldDate.Substring(4, 2), oldDate.Substring(2, 2), oldDate.Substring(0, 2), oldDate.Substring(6, 2), oldDate.Substring(8, 2), 0)
                mydebug.message("a", "auth.offlinecode.Last Login Time=" & dtLastLogin.ToString, "")
                If oldDate.Substring(10, 10) = "0000000000" Then
                    mydebug.message("a", "auth.offlinecode.Last Sent Passcode Time Unknown", "")
                    offlinecode = "UNKNOWN"
                Else
                    dtLastPasscode = New DateTime(oldDate.Substring(14, 2), oldDate.Substring(12, 2), oldDate.Substring(10, 2), oldDate.Substring(16, 2), oldDate.Substring(18, 2), 0)
                    mydebug.message("a", "auth.offlinecode.Last Send Passcode Time=" & dtLastPasscode.ToString, "")

                    mydebug.message("a", "auth.offlinecode.Last Two Passcodes=" & oldDate, "")
                    ' For example, a login at "0103241000" after a passcode sent at "0103240930"
                    ' means the user is up to date, so the second stored code (characters 7 to 12)
                    ' is returned. Otherwise the first code (characters 1 to 6) is returned.
                    If dtLastLogin > dtLastPasscode Then
                        'Next Passcode is at position 7 to 12
                        offlinecode = oldPasscodes.Substring(6, 6)
                        mydebug.message("a", "auth.offlinecode.user is upto date, using ******", "")
                    Else
                        'Next Passcode is at position 1 to 6
                        offlinecode = oldPasscodes.Substring(0, 6)
                        mydebug.message("a", "auth.offlinecode.user is NOT up to date, using ******", "")
                    End If
                    ' "######" is the filler stored when no earlier code existed, so it is
                    ' reported as unknown.
                    If offlinecode = "######" Then
                        offlinecode = "UNKNOWN"
                    End If
                End If
            End If
            ' The first ten characters are carried over unchanged, and the second half of the
            ' field is replaced with the current time below.
            DateOfLastPasscode = oldDate.Substring(0, 10)

        Else
            'No Values Set
            offlinecode = "UNKNOWN"
            DateOfLastPasscode = "0000000000"
        End If


        mydebug.message("a", "auth.offlinecode.Offline Code=******", "")

        Dim dtNow As DateTime
        dtNow = DateTime.UtcNow

        ' Each part is zero-padded to two digits, and the year keeps its last two digits. For
        ' example, 5 March 2024 at 09:07 UTC gives "0503240907".
        sMonth = dtNow.Month
        If Len(sMonth) = 1 Then sMonth = "0" & sMonth
        sDay = dtNow.Day
        If Len(sDay) = 1 Then sDay = "0" & sDay
        sHour = dtNow.Hour
        If Len(sHour) = 1 Then sHour = "0" & sHour
        sMin = dtNow.Minute
        If Len(sMin) = 1 Then sMin = "0" & sMin

        sNewDate = sDay & sMonth & Right(dtNow.Year, 2) & sHour & sMin
        sNewPasscodes = DateOfLastPasscode & sNewDate

        mydebug.message("a", "auth.offlinecode.New Offline Date Info=" & sNewPasscodes, "")

        ' The stored pair becomes the returned code (or "######") followed by the new code. The
        ' newest code therefore always sits at characters 7 to 12, where the next call reads it
        ' for an up-to-date user.
        sLastPasscode = offlinecode
        If sLastPasscode = "UNKNOWN" Then
            sLastPasscode = "######"
        End If


        mydebug.message("a", "auth.offlinecode.New Offline Passcode Data=******", "")
        seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 0, sNewPasscodes, False, 1, sLastPasscode & sNewPasscode, True)

        Exit Function

L0:
        If Err.Number = 0 Then Exit Function
        mydebug.message("a", "auth.offlinecode.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the whole text of the file at the given path.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String

        Dim oRead As IO.StreamReader
        oRead = New IO.StreamReader(sFile)
        mydebug.message("a", "auth.getfile.opening file " & sFile, "")
        Dim sfilecontents As String = oRead.ReadToEnd
        oRead.Close()
        Return sfilecontents
    End Function


    ''' <summary>
    ''' Returns a UTC stamp: a whole-day count followed by HHmmss. For example, 8830 days at
    ''' 07:05:09 gives "08830070509".
    ''' </summary>
    Private Function getdatetime() As String
        On Error GoTo L0

        Dim sTime As String
        Dim lDaysSince2000 As Long
        Dim sDays As String
        Dim dtNow As Date = Date.UtcNow

        sTime = dtNow.Hour
        ' sTime holds digits, so VB converts it to a number for the comparison before padding.
        If sTime < 10 Then sTime = "0" & sTime
        Dim sMin As String = dtNow.Minute
        If sMin < 10 Then sMin = "0" & sMin
        Dim sSec As String = dtNow.Second
        If sSec < 10 Then sSec = "0" & sSec

        sTime = sTime & sMin & sSec
        mydebug.message("getdatetime.Time=" & sTime)


        Dim dtx As Date = Date.UtcNow
        ' The day count is measured from this fixed ticks value.
        Dim dStart As DateTime = New Date(630822816000000000)
        ' DateDiff with DateInterval.Day makes it a count of whole days since the ticks value
        ' above.
        lDaysSince2000 = DateDiff(DateInterval.Day, dStart, dtx)

        mydebug.message("getdatetime.Number Of Days sense 1/1/2000= " & lDaysSince2000)

        ' One leading zero is added below 10000, so a four-digit count becomes five digits.
        If lDaysSince2000 < 10000 Then
            sDays = "0" & CStr(lDaysSince2000)
        Else
            sDays = CStr(lDaysSince2000)
        End If

        mydebug.message("getdatetime.Date=" & sDays)

        getdatetime = sDays & sTime

        Exit Function
L0:
        If Err.Number = 0 Then Exit Function
        mydebug.message("a", "auth.getdatetime.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End Function

    ''' <summary>
    ''' Writes the audit entry for the first factor according to sPinSource. For WINDOWS with a
    ''' directory type other than "ADAM", it logs an accepted password labelled with the directory
    ''' type. For NONE, it logs a skipped PIN check, except when bCalledBySecurPassword is set. For
    ''' anything else, it logs an accepted PIN.
    ''' </summary>
    Private Sub logpin()
        If sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
            log.Add(AuditLog.MessageType.Information, sUserIDFQ, seldap.sLdapType & " Password Accepted From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Passcode Check Still Required", AuditLog.AlertType.None)
        ElseIf sPinSource = "NONE" Then
            'nopin authentication
            If Not bCalledBySecurPassword Then
                log.Add(AuditLog.MessageType.Information, sUserIDFQ, "PIN Check Skipped From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Passcode Check Still Required", AuditLog.AlertType.None)
            End If
        Else
            log.Add(AuditLog.MessageType.Information, sUserIDFQ, "PIN Accepted From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Passcode Check Still Required", AuditLog.AlertType.None)
        End If
    End Sub


End Class
