' Builds and queues outbound authentication messages: passcodes sent by SMS, email or voice call,
' and push notifications. Each one becomes a keyword-per-line request handed to
' secommon.writesmsid. sendauthcode2 chooses the passcode, can record it for offline use through
' offlinecode, spaces it out, fills a template picked by the class's enrolment and warning flags,
' then URL-encodes the text into the request. offlinecode keeps a rolling pair of dates and a
' rolling pair of passcodes in one LDAP attribute. getdatetime supplies the timestamp hashed into
' voice-call session keys. Class fields such as sCustomer, sCustomMessage and sMultiPasscode2/3
' are rewritten here, so their values persist into later calls.
Imports System.Web

Partial Class auth

    Friend sLdapType As String
    ''' <summary>
    ''' Filled from env.sCustomerName by sendauthcode2 when blank, and substituted for $CUSTOMER$ in
    ''' templates.
    ''' </summary>
    Friend sCustomer As String
    ''' <summary>
    ''' Set only on the voice-call path, to the voicecall template with the spaced passcode filled
    ''' in.
    ''' </summary>
    Friend sReplyMessage As String
    ''' <summary>
    ''' When non-empty, sendauthcode2 URL-decodes it and uses it in place of every template.
    ''' sendauthpush strips $PASSCODE$ from it in place and appends it as PUSHMESSAGE.
    ''' </summary>
    Friend sCustomMessage As String

    ''' <summary>
    ''' Together with env.b3OneTimeCodes, decides whether sMultiPasscode2 and sMultiPasscode3 are
    ''' spaced and appended to the message.
    ''' </summary>
    Private bOneTimePasscodeMode As Boolean
    ''' <summary>
    ''' When set, the mobile number is written as "SIMPLE" followed directly by the number, with no
    ''' space between them.
    ''' </summary>
    Private bSimpleSMS As Boolean

    ' ------------------------------------------------------------------------------- 
    ' sendauthcode2 -- Send Authentication Code With The Latest Method       
    ' -------------------------------------------------------------------------------
    Private Function sendauthcode2(ByRef sMobile As String, ByRef bUserCreatePin As Boolean, ByRef bOffline As Boolean) As String

        ' Any runtime error jumps to PROC_ERR, which logs it and returns "######" instead of a
        ' passcode.
        On Error GoTo PROC_ERR

        Dim sSpacing As String
        Dim sMessage As String
        Dim code As String
        Dim sPasscodeText As String

        ' Enrolment templates load from this directory; passcode and warning templates use
        ' sSMSTemplateDir.
        Dim sTemplateDir As String = env.sDirData & "\MAILTEMPLATE\"

        'Generate Passcode
        If Left(sLdapPasscodes, 1) = "D" Then
            ' A "D" prefix means the passcode is already stored in sLdapPasscodes itself, as the
            ' six characters starting at index 8.
            code = sLdapPasscodes.Substring(8, 6)
        ElseIf env.b3OneTimeCodes = True And Left(sLdapPasscodes, 1) <> "R" Or Left(sLdapPasscodes, 1) = "M" Then
            code = sMultiPasscode1
        Else
            ' Fallback: a fresh six-character random code from oCrypt.
            code = oCrypt.Random(6)
        End If

        mydebug.message("a", "auth.sendauthcode2.Authentication Code generated", "")

        'Even if send fails need to put code and offline code
        If bOffline Then offlinecode(sDN, code)

        'Add spacing to passcode
        sPasscodeText = code
        ' An empty spacing character falls back to a single space.
        sSpacing = env.sPasscodeSpacingChar
        If sSpacing = "" Then sSpacing = " "
        If env.iPasscodeSpacing = 2 Then
            ' Mode 2 splits the six characters into pairs, e.g. "123456" becomes "12 34 56". Every
            ' Substring call here assumes the code is at least six characters long.
            sPasscodeText = code.Substring(0, 2) & sSpacing & code.Substring(2, 2) & sSpacing & code.Substring(4, 2)

            ' The extra codes are overwritten in place, so after this call the fields already
            ' contain the separators.
            If (bOneTimePasscodeMode And env.b3OneTimeCodes) Or Left(sLdapPasscodes, 1) = "M" Then
                sMultiPasscode2 = sMultiPasscode2.Substring(0, 2) & sSpacing & sMultiPasscode2.Substring(2, 2) & sSpacing & sMultiPasscode2.Substring(4, 2)
                sMultiPasscode3 = sMultiPasscode3.Substring(0, 2) & sSpacing & sMultiPasscode3.Substring(2, 2) & sSpacing & sMultiPasscode3.Substring(4, 2)
            End If

        ElseIf env.iPasscodeSpacing = 1 Then
            ' Mode 1 separates every character, e.g. "123456" becomes "1 2 3 4 5 6". Any other
            ' iPasscodeSpacing value leaves the code unspaced.
            sPasscodeText = code.Substring(0, 1) & sSpacing & code.Substring(1, 1) & sSpacing & code.Substring(2, 1) & sSpacing & code.Substring(3, 1) & sSpacing & code.Substring(4, 1) & sSpacing & code.Substring(5, 1)

            If (bOneTimePasscodeMode And env.b3OneTimeCodes) Or Left(sLdapPasscodes, 1) = "M" Then
                sMultiPasscode2 = sMultiPasscode2.Substring(0, 1) & sSpacing & sMultiPasscode2.Substring(1, 1) & sSpacing & sMultiPasscode2.Substring(2, 1) & sSpacing & sMultiPasscode2.Substring(3, 1) & sSpacing & sMultiPasscode2.Substring(4, 1) & sSpacing & sMultiPasscode2.Substring(5, 1)
                sMultiPasscode3 = sMultiPasscode3.Substring(0, 1) & sSpacing & sMultiPasscode3.Substring(1, 1) & sSpacing & sMultiPasscode3.Substring(2, 1) & sSpacing & sMultiPasscode3.Substring(3, 1) & sSpacing & sMultiPasscode3.Substring(4, 1) & sSpacing & sMultiPasscode3.Substring(5, 1)
            End If
        End If


        'If no customer name use the configured one
        If sCustomer = "" Then
            ' Writing the configured name back into the field keeps it for the rest of this
            ' object's use.
            sCustomer = env.sCustomerName
        End If

        'Build Message
        If sCustomMessage = "" Then
            ' The message is chosen by the first flag that holds, in this order: password warning,
            ' helpdesk enrolment, mobile-number enrolment, soft-token enrolment, voice-call
            ' enrolment, user PIN creation, too many failed logins, then a plain passcode.
            If bPasswordWarning Then

                ' Forced email applies only when the target does not already contain "email" in
                ' any case. The password notice then goes by email and the SMS carries the normal
                ' passcode template.
                If envm.bPassword_Expiry_Notice_Force_Email = True And Not sMobile.ToLower.Contains("email") Then

                    Dim sMessage2 As String = ""
                    sMessage2 = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smspasswordexpired.txt", sUserID)

                    ' The placeholder is removed together with its trailing space, then the
                    ' literal word, so the mailed notice shows no passcode.
                    sMessage2 = Replace(sMessage2, "$PASSCODE$ ", "")
                    sMessage2 = Replace(sMessage2, "Passcode", "")

                    Dim sURLPassword As String = env.sURLSetpin
                    ' The password page URL is derived from the set-PIN URL by swapping "secenrol"
                    ' for "password".
                    sURLPassword = Replace(sURLPassword, "secenrol", "password")
                    sMessage2 = Replace(sMessage2, "$URLPASSWORD$", sURLPassword)
                    sMessage2 = Replace(sMessage2, "$CUSTOMER$", "") 'we need to remove this as there is no cust to send from

                    Dim sSubject As String = ""
                    ' 10 is the length of "[SUBJECT] ". The subject runs from there up to the
                    ' first CRLF, so the template's first line must be the subject line. A
                    ' template without "[SUBJECT] " gives IndexOf -1, and the start becomes 9.
                    Dim iStart As Integer = sMessage2.IndexOf("[SUBJECT] ") + 10
                    sSubject = sMessage2.Substring(iStart, sMessage2.IndexOf(vbCrLf) - iStart)
                    ' The subject line is removed from the body; its CRLF stays in the body.
                    sMessage2 = Replace(sMessage2, "[SUBJECT] " & sSubject, "")

                    ' The recipient address is read from the user's LDAP mail attribute.
                    Dim UserMailAddress = seldap.getoneproperty(sDN, seldap.sLdapMailAttribute)
                    'send mail to user with customer set to blank
                    secommon.SendEmailMessage(env.sMailAdmin, UserMailAddress, sSubject, sMessage2, Nothing, False)

                    sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smspasscode.txt", sUserID)

                Else
                    ' Without forced email, the expiry notice itself goes to the SMS or email
                    ' target with the password URL filled in.
                    sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smspasswordexpired.txt", sUserID)

                    Dim sURLPassword As String = env.sURLSetpin
                    sURLPassword = Replace(sURLPassword, "secenrol", "password")
                    sMessage = Replace(sMessage, "$URLPASSWORD$", sURLPassword)
                    'as security passcode is attached if challenge response it is a password reminder
                    If Left(sLdapPasscodes, 1) = "R" Or Left(sLdapPasscodes, 1) = "V" Or Left(sLdapPasscodes, 1) = "S" Or Left(sLdapPasscodes, 1) = "T" Or Left(sLdapPasscodes, 1) = "P" Then
                        sMessage = Replace(sMessage, "$PASSCODE$ ", "")
                        sMessage = Replace(sMessage, "Passcode", "")
                    End If
                End If
            ElseIf bHelpdesk_Enrol Then
                sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smshelpdeskenrol.txt", sUserID)
                ' The helpdesk and PIN-creation templates both take their $URLHELPDESK$ link from
                ' the set-PIN URL.
                sMessage = Replace(sMessage, "$URLHELPDESK$", env.sURLSetpin)
            ElseIf bMobileNumberEnrol Then
                ' The three enrolment templates share the same $CUSTOMER$ and $ENROLURL$
                ' substitution.
                sMessage = secommon.GetMultiDomainTemplate(sTemplateDir, "mobilenumberenrol.txt", sUserID)
                sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
                sMessage = Replace(sMessage, "$ENROLURL$", env.sURLSetpin)
            ElseIf bSoftTokenEnrol Then
                sMessage = secommon.GetMultiDomainTemplate(sTemplateDir, "softtokenenrol.txt", sUserID)
                sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
                sMessage = Replace(sMessage, "$ENROLURL$", env.sURLSetpin)
            ElseIf bVoiceCallEnrol Then
                sMessage = secommon.GetMultiDomainTemplate(sTemplateDir, "voicecallenrol.txt", sUserID)
                sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
                sMessage = Replace(sMessage, "$ENROLURL$", env.sURLSetpin)
            ElseIf bUserCreatePin Then
                sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smscreatepin.txt", sUserID)
                sMessage = Replace(sMessage, "$URLHELPDESK$", env.sURLSetpin)
            ElseIf iFailedAuth >= envm.iMaxFailedLogin Then
                ' Reached only when no enrolment or warning flag is set and failed attempts have
                ' reached the configured limit.
                sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smsaccountdisabled.txt", sUserID)
            Else
                If bOffline Then
                    ' Offline and online variants each have an email template, selected when the
                    ' target begins with the uppercase "EMAIL".
                    If Left(sMobile, 5) = "EMAIL" Then
                        sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smspasscodeviaemailoffline.txt", sUserID)
                    Else
                        sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smspasscodeoffline.txt", sUserID)
                    End If
                Else
                    If Left(sMobile, 5) = "EMAIL" Then
                        sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smspasscodeviaemail.txt", sUserID)
                    Else
                        sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smspasscode.txt", sUserID)
                    End If
                End If
                ' The footer is added only on the plain passcode path, and only when it is not
                ' blocked by configuration.
                If env.bBlockPoweredBy = False Then
                    sMessage = sMessage & vbCrLf & "Powered by LorviLin"
                End If
            End If
        Else
            ' A custom message overrides every template, but still goes through the placeholder
            ' substitution below.
            sMessage = secommon.seURLDecode(sCustomMessage)
        End If

        ' Same precedence as the code choice: (one-time mode And three codes And prefix not "R")
        ' Or prefix "M". The two extra codes are appended on their own lines.
        If (bOneTimePasscodeMode And env.b3OneTimeCodes) And Left(sLdapPasscodes, 1) <> "R" Or Left(sLdapPasscodes, 1) = "M" Then
            sMessage = sMessage & vbCrLf & sMultiPasscode2 & vbCrLf & sMultiPasscode3
        End If

        ' These substitutions run after every branch, so custom messages and enrolment templates
        ' also get customer, passcode and user ID.
        sMessage = Replace(sMessage, "$CUSTOMER$", sCustomer)
        sMessage = Replace(sMessage, "$PASSCODE$", sPasscodeText)
        sMessage = Replace(sMessage, "$USERID$", sUserID)
        ' URL-encoding keeps the message on one line of the request; CRLFs become %0d%0a.
        sMessage = HttpUtility.UrlEncode(sMessage)

        'Realtime required if SMS authentication was as a result of a failed classic authentication otherwise send error, not user friendly
        Dim bRealTime As Boolean = False
        ' Real-time delivery is requested only for prefix "R", and not when the send is a password
        ' warning.
        If Left(sLdapPasscodes, 1) = "R" And Not bPasswordWarning Then bRealTime = True

        'Voice call delivers the passcode by phone instead of a text message
        Dim bVoiceCall As Boolean = False
        If Left(sLdapPasscodes, 1) = "V" Then

            bVoiceCall = True
            ' A voice call carries no text message. The spoken content is returned through
            ' sReplyMessage instead.
            sMessage = ""
            sReplyMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "voicecall.txt", sUserID)
            sReplyMessage = Replace(sReplyMessage, "$PASSCODE$", sPasscodeText)

            Dim sDate As String = "V" & code & getdatetime()
            ' Example: code 123456 at getdatetime "08000090503" hashes "V12345608000090503" with
            ' the LDAP key, giving "SE" plus the SHA-1 text.
            sNewSessionKey = "SE" & oCrypt.HashSha1(sDate & seldap.sKey)

            mydebug.message("a", "auth.sendauthcode2.SessionKey created", "")
        End If

        Dim data As String
        ' Request format: one keyword per line, in the order FLAG, MOBILE_NUMBER, MESSAGE, SENDER,
        ' REALTIME, VOICECALL.
        data = "FLAG AUTH" & vbNewLine
        'Mobile Can Be Simple Or Complex 
        If bSimpleSMS Then
            data = data & "MOBILE_NUMBER SIMPLE" & sMobile & vbNewLine
        Else
            data = data & "MOBILE_NUMBER " & sMobile & vbNewLine
        End If
        data = data & "MESSAGE " & sMessage & vbNewLine
        data = data & "SENDER " & sUserIDFQ & vbNewLine
        ' The Boolean concatenates as "True" or "False".
        data = data & "REALTIME " & bRealTime & vbNewLine

        If bVoiceCall Then
            ' The VOICECALL line is written last and without a trailing newline.
            data = data & "VOICECALL " & sNewSessionKey
        Else
            data = data & "VOICECALL False"
        End If

        Dim sFileID As String = secommon.writesmsid(data)
        ' A failed queue write returns "######" instead of the code. offlinecode has already
        ' stored the new code by this point.
        If sFileID = "ERROR" Then Return ("######")

        mydebug.message("a", "auth.sendauthcode2.returning code", "")
        ' The unspaced code is returned to the caller, not the spaced text that was sent.
        Return (code)

PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.sendauthcode2.---------- WARNING ERROR " & Err.Description, "")
            ' Any error is logged and "######" is returned in place of the code.
            Return ("######")
        End If
        ' Reached only if PROC_ERR is entered with no error set; the function then returns
        ' Nothing.
        Exit Function

    End Function
    ' ------------------------------------------------------------------------------- 
    ' sendauthpush
    ' Send a push notification to the selected phone in the User's profile
    ' Params
    '   - string phone_type: which of the user's push_id to use (apple or android)
    '   - string push_user_data: OS specific user data for the phone (e.g. push_id + text or token, sound, etc.)
    '   - string push_notification_data: String that will be passed directly to Android Push Tools or Apple Push Tools
    ' ------------------------------------------------------------------------------- 
    Public Function sendauthpush(ByVal phone_type As softtoken.PhoneType, ByVal push_user_data As String, ByVal push_notification_data As String) As String
        On Error GoTo PROC_ERR

        'Build push target
        Dim sMobile As String   ' -- Push target used in place of a mobile number
        ' The push target takes the mobile number's place, e.g. "PUSH:" plus the phone type name,
        ' a colon and the user data.
        sMobile = "PUSH:" & phone_type.ToString() & ":" & push_user_data

        Dim data As String
        data = "FLAG AUTH" & vbNewLine
        data = data & "MOBILE_NUMBER " & sMobile & vbNewLine
        data = data & "MESSAGE " & push_notification_data & vbNewLine
        data = data & "SENDER " & sUserIDFQ & vbNewLine
        data = data & "REALTIME False" & vbNewLine
        ' Unlike sendauthcode2, the VOICECALL line ends with a newline, so an optional PUSHMESSAGE
        ' line can follow it.
        data = data & "VOICECALL False" & vbNewLine

        'add a custom push message if it has been set
        If sCustomMessage = "" Then
            mydebug.message("a", "auth.sendauthpush.no custom push message, skipping this", "")
        Else
            ' The passcode placeholder is removed from the field itself, so later uses of
            ' sCustomMessage see the stripped text.
            sCustomMessage = Replace(sCustomMessage, "$PASSCODE$", "")
            data = data & "PUSHMESSAGE " & sCustomMessage
        End If

        Dim sFileID As String = secommon.writesmsid(data)
        If sFileID = "ERROR" Then
            mydebug.message("a", "auth.sendauthpush.Failed to write sms request", "")
            ' The "ERROR" result from writesmsid is passed straight back.
            Return (sFileID)
        End If

        mydebug.message("a", "auth.sendauthpush.returning OK", "")
        Return ("OK")

PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.sendauthpush.---------- WARNING ERROR " & Err.Description, "")
            ' Exceptions also give "ERROR", so the caller cannot tell them apart from a failed
            ' write.
            Return ("ERROR")
        End If
        Exit Function

    End Function
    ' ------------------------------------------------------------------------------- 
    ' offlinecode
    ' -------------------------------------------------------------------------------
    Friend Function offlinecode(ByVal sDN As String, ByVal sNewPasscode As String) As String
        ' With Resume Next, a failing step is logged and execution continues with the following
        ' statement.
        On Error GoTo PROC_ERR

        'date time of this request, e.g. 2810111339
        Dim current_datetime As String
        'date time of the last login
        Dim last_successful_datetime As String
        'both date times together
        Dim full_date_info As String
        'previous offline passcode, ###### when it cannot be used
        Dim previous_two_passcodes As String

        'get last two 2fa datetime currently logged
        mydebug.message("a", "auth.offlinecode.calling getldap", "")
        ' The attribute holds two values. LDAPValue is twenty characters: last login time, then
        ' last passcode-sent time, each as day, month, two-digit year, hour and minute. LDAPValue2
        ' is twelve characters: two six-character passcodes.
        Dim sReturn As String = seldap.gettwopropertymulti(sDN, seldap.sLdapAttribute2, 0, False, 1, True)
        If Left(sReturn, 3) = "ERR" Then
            ' An LDAP error only presets the result; the function still goes on to read and
            ' rewrite the attribute.
            offlinecode = "UNKNOWN"
        End If
        Dim sLDAPValue As String = seldap.LDAPValue
        Dim sLDAPValue2 As String = seldap.LDAPValue2
        mydebug.message("a", "auth.offlinecode.Dates=" & sLDAPValue, "")
        mydebug.message("a", "auth.offlinecode.Passcodes read", "")

        If sLDAPValue <> "" Then
            'if last login time is 0000000000 the user has no offline data
            If sLDAPValue.Substring(0, 10) = "0000000000" Then
                mydebug.message("a", "auth.offlinecode.Last Login Time Unknown", "")
                ' A zero login time skips the date checks, but the stored login time is still
                ' carried forward below.
                offlinecode = "UNKNOWN"
            Else
                'last_onlinetime_datetime is time of last login
                Dim last_onlinetime_datetime As Date = New Date(CInt(sLDAPValue.Substring(4, 2)), _
                                                        CInt(sLDAPValue.Substring(2, 2)), _
                                                        CInt(sLDAPValue.Substring(0, 2)), _
                                                        CInt(sLDAPValue.Substring(6, 2)), _
                                                        CInt(sLDAPValue.Substring(8, 2)), _
                                                        0)
                'log the date decode
                mydebug.message("a", "auth.offlinecode.Last Login Time=" & last_onlinetime_datetime.ToString, "")
                'if last sent passcode time is 0000000000 no offline passcode has been sent
                If sLDAPValue.Substring(10, 10) = "0000000000" Then
                    mydebug.message("a", "auth.offlinecode.Last Sent Passcode Time Unknown", "")
                    offlinecode = "UNKNOWN"
                Else
                    'last_passcodeused_datetime is time the last passcode was sent
                    Dim last_passcodeused_datetime As Date = New Date(CInt(sLDAPValue.Substring(14, 2)), _
                                                            CInt(sLDAPValue.Substring(12, 2)), _
                                                            CInt(sLDAPValue.Substring(10, 2)), _
                                                            CInt(sLDAPValue.Substring(16, 2)), _
                                                            CInt(sLDAPValue.Substring(18, 2)), _
                                                            0)

                    'log the date decode
                    mydebug.message("a", "auth.offlinecode.Last Send Passcode Time=" & last_passcodeused_datetime.ToString, "")
                    mydebug.message("a", "auth.offlinecode.Last Two Passcodes=" & sLDAPValue, "")
                    ' If the last login came after the last send, the newer second passcode is
                    ' kept; otherwise the older first one is kept. Example: "111111222222" gives
                    ' "222222" when the login is later, and "111111" when it is not.
                    If last_onlinetime_datetime > last_passcodeused_datetime Then
                        offlinecode = sLDAPValue2.Substring(6, 6)
                        mydebug.message("a", "auth.offlinecode.user is upto date", "")
                    Else
                        offlinecode = sLDAPValue2.Substring(0, 6)
                        mydebug.message("a", "auth.offlinecode.user is NOT up to date", "")
                    End If

                    'a used passcode is stored as ###### so it cannot be replayed
                    If offlinecode = "######" Then offlinecode = "UNKNOWN"

                End If
            End If
            ' Only the login time is carried forward; the sent-time half is replaced by the
            ' current time below.
            last_successful_datetime = sLDAPValue.Substring(0, 10)
        Else
            offlinecode = "UNKNOWN"
            ' With no stored data, both the login and sent halves start from zeros.
            last_successful_datetime = "0000000000"
        End If

        mydebug.message("a", "auth.offlinecode.Offline Code selected", "")

        'UTC info
        Dim cTime As Date = Date.UtcNow
        Dim sMonth As String = cTime.Month
        If Len(sMonth) = 1 Then sMonth = "0" & sMonth
        Dim sDay As String = cTime.Day
        If Len(sDay) = 1 Then sDay = "0" & sDay
        Dim sHour As String = cTime.Hour
        If Len(sHour) = 1 Then sHour = "0" & sHour
        Dim sMinute As String = cTime.Minute
        If Len(sMinute) = 1 Then sMinute = "0" & sMinute
        ' Builds the current UTC time in the same day, month, two-digit year, hour, minute layout,
        ' with each field zero-padded to two digits.
        current_datetime = sDay & sMonth & Right(cTime.Year, 2) & sHour & sMinute

        ' The new value keeps the previous login time and records now as the passcode-sent time.
        full_date_info = last_successful_datetime & current_datetime
        mydebug.message("a", "auth.offlinecode.New Offline Date Info=" & full_date_info, "")

        previous_two_passcodes = offlinecode
        ' With nothing usable, the kept slot is filled with "######", which a later read maps back
        ' to UNKNOWN.
        If previous_two_passcodes = "UNKNOWN" Then previous_two_passcodes = "######"
        mydebug.message("a", "auth.offlinecode.New Offline Passcode Data prepared", "")

        'save the dates and the passcodes
        seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 0, full_date_info, False, 1, previous_two_passcodes & sNewPasscode, True)

        ' The result is the kept previous code, or "UNKNOWN".
        Return (offlinecode)

PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.offlinecode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
        Exit Function

    End Function
    ''' <summary>
    ''' Reads the whole file at the given path into one string.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        Dim stream As IO.StreamReader

        Dim sFileContents As String
        stream = New IO.StreamReader(sFile)
        mydebug.message("a", "auth.getfile.opening file " & sFile, "")
        sFileContents = stream.ReadToEnd()
        stream.Close()
        Return (sFileContents)

    End Function

    ''' <summary>
    ''' Returns days since 1 Jan 2000 followed by UTC hours, minutes and seconds. Example: 8000 days
    ''' at 09:05:03 gives "08000090503".
    ''' </summary>
    Private Function getdatetime() As String

        On Error GoTo PROC_ERR

        Dim utcNow As Date = Date.UtcNow
        Dim utcTime As String
        Dim sHour As String = utcNow.Hour
        ' Each time part is padded to two digits by prefixing "0" when it is below 10.
        If CDbl(sHour) < 10 Then sHour = "0" & sHour
        Dim sMinute As String = utcNow.Minute
        If CDbl(sMinute) < 10 Then sMinute = "0" & sMinute
        Dim sSecond As String = utcNow.Second
        If CDbl(sSecond) < 10 Then sSecond = "0" & sSecond
        utcTime = sHour & sMinute & sSecond

        mydebug.message("getdatetime.Time=" & utcTime)

        Dim CurrentTime As DateTime = Date.UtcNow
        Dim zeroDate As DateTime = New DateTime(2000, 1, 1)
        Dim DaysSense1Jan2000 As Long
        DaysSense1Jan2000 = DateDiff(DateInterval.Day, zeroDate, CurrentTime)
        mydebug.message("getdatetime.Number Of Days sense 1/1/2000= " & DaysSense1Jan2000)
        Dim utcDays As String
        If DaysSense1Jan2000 < 10000 Then
            ' Only a single zero is prefixed when the count is below 10000, so the day part is
            ' five digits only for counts from 1000 to 99999.
            utcDays = "0" & DaysSense1Jan2000
        Else
            utcDays = DaysSense1Jan2000
        End If
        mydebug.message("getdatetime.Date=" & utcDays)

        getdatetime = utcDays & utcTime
        Exit Function

PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.getdatetime.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Writes one information log entry per PIN check, worded according to where the PIN came from.
    ''' Each entry notes that a passcode check still follows.
    ''' </summary>
    Private Sub logpin()

        ' WINDOWS PINs get the directory-type wording unless the directory type is ADAM; that case
        ' falls through to the generic "PIN Accepted" entry.
        If sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
            log.Add(log.MessageType.Information, sUserIDFQ, seldap.sLdapType & " Password Accepted From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Passcode Check Still Required", log.AlertType.None)
        ElseIf sPinSource = "NONE" Then
            ' A skipped PIN check is not logged when the call comes from bCalledBySecurPassword.
            If Not bCalledBySecurPassword Then log.Add(log.MessageType.Information, sUserIDFQ, "PIN Check Skipped From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Passcode Check Still Required", log.AlertType.None)
        Else
            log.Add(log.MessageType.Information, sUserIDFQ, "PIN Accepted From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Passcode Check Still Required", log.AlertType.None)
        End If

    End Sub

End Class
