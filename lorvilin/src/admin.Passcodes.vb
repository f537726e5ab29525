Partial Public Class admin

    ''' <summary>
    ''' Returns the new six-character passcode once writesmsid accepts the command, or "######" when
    ''' it answers ERROR. Any runtime error is only logged and execution carries on with the
    ''' following statement.
    ''' </summary>
    Private Function sendauthcode3(ByRef sMobile As String, ByVal bRecipient As Boolean, ByVal bUserCreatePin As Boolean, ByVal sUserCreatePinCode As String, ByVal bOffline As Boolean, ByVal sDN As String, ByVal sDayCodes As String, ByVal bSendOldDayCode As Boolean) As String
        'Sends the SMS message
        On Error GoTo vbErrorHandler

        Dim sNewPasscode As String
        Dim sPasscodeSpaces As String
        Dim sMessage As String
        Dim RawGen As String = ""
        Dim sCmd As String
        Dim SMSId As String

        Dim sAuth As String = ""
        Dim sAuth2 As String = ""

        ' sPasscode must hold at least 13 characters here. For example, "0123456789012" gives
        ' sAuth "789012" and sAuth2 "123456".
        If Mode = eMode.THREECODES Then
            sAuth = sPasscode.Substring(7, 6)
            sAuth2 = sPasscode.Substring(1, 6)
        End If

        ' Here the two codes are adjacent six-character blocks, so sPasscode needs at least 12
        ' characters. "123456654321" gives sAuth "654321" and sAuth2 "123456".
        If Mode = eMode.ONETIME And AppSettings.b3OneTimeCodes = True Then
            sAuth = sPasscode.Substring(6, 6)
            sAuth2 = sPasscode.Substring(0, 6)
        End If

        If bSendOldDayCode = False Then
            'generate a passcode
            sNewPasscode = oCrypt.Random(6)
            mydebug.message("a", "sendauthcode3.Authentication Code=" & New String("*"c, Len(sNewPasscode)), "")
        Else
            ' A resent day code is characters 6–11, so sDayCodes needs at least 12 characters.
            sNewPasscode = sDayCodes.Substring(6, 6)
        End If

        ' sSetUserPassword is a field and is only assigned here. A value from an earlier call on
        ' this instance is still present when this condition is false, and it decides between the
        ' AUTHNT and AUTH commands below.
        If Mode = eMode.DAYCODE And envm.bMSPasswordUpdate = True And bUserCreatePin = False Then
            'set the password to the fixed pin + the passcode
            sSetUserPassword = sStoredPin + sNewPasscode
        End If

        ' This must run before the message is built because it supplies $PASSCODE2$ and stores
        ' sNewPasscode in the directory. RawGen stays empty for online requests.
        If bOffline = True Then
            RawGen = offlinecode(sDN, sNewPasscode)
        End If

        sPasscodeSpaces = sNewPasscode
        Dim sPasscodeSpacingChar As String = AppSettings.sPasscodeSpacingChar
        If sPasscodeSpacingChar = "" Then sPasscodeSpacingChar = " "

        ' Spacing 2 splits "123456" with "-" into "12-34-56", and spacing 1 gives "1-2-3-4-5-6".
        ' Any other value leaves the codes unspaced. Both branches assume six characters.
        If AppSettings.iPasscodeSpacing = 2 Then
            sPasscodeSpaces = sNewPasscode.Substring(0, 2) & sPasscodeSpacingChar & sNewPasscode.Substring(2, 2) & sPasscodeSpacingChar & sNewPasscode.Substring(4, 2)

            If (Mode = eMode.ONETIME And AppSettings.b3OneTimeCodes = True) Or (Mode = eMode.THREECODES) Then
                sAuth = sAuth.Substring(0, 2) & sPasscodeSpacingChar & sAuth.Substring(2, 2) & sPasscodeSpacingChar & sAuth.Substring(4, 2)
                sAuth2 = sAuth2.Substring(0, 2) & sPasscodeSpacingChar & sAuth2.Substring(2, 2) & sPasscodeSpacingChar & sAuth2.Substring(4, 2)
            End If
        ElseIf AppSettings.iPasscodeSpacing = 1 Then
            sPasscodeSpaces = sNewPasscode.Substring(0, 1) & sPasscodeSpacingChar & sNewPasscode.Substring(1, 1) & sPasscodeSpacingChar & sNewPasscode.Substring(2, 1) & sPasscodeSpacingChar & sNewPasscode.Substring(3, 1) & sPasscodeSpacingChar & sNewPasscode.Substring(4, 1) & sPasscodeSpacingChar & sNewPasscode.Substring(5, 1)

            If (Mode = eMode.ONETIME And AppSettings.b3OneTimeCodes = True) Or (Mode = eMode.THREECODES) Then
                sAuth = sAuth.Substring(0, 1) & sPasscodeSpacingChar & sAuth.Substring(1, 1) & sPasscodeSpacingChar & sAuth.Substring(2, 1) & sPasscodeSpacingChar & sAuth.Substring(3, 1) & sPasscodeSpacingChar & sAuth.Substring(4, 1) & sPasscodeSpacingChar & sAuth.Substring(5, 1)
                sAuth2 = sAuth2.Substring(0, 1) & sPasscodeSpacingChar & sAuth2.Substring(1, 1) & sPasscodeSpacingChar & sAuth2.Substring(2, 1) & sPasscodeSpacingChar & sAuth2.Substring(3, 1) & sPasscodeSpacingChar & sAuth2.Substring(4, 1) & sPasscodeSpacingChar & sAuth2.Substring(5, 1)
            End If
        End If

        If InStr(sUserID, "\") = 0 And InStr(sUserID, "@") = 0 And AppSettings.sLdapMultiDomain <> "" Then
            'final check - the userid must have a full domain in it - if not then this is a single domain user and works as always
            'if multi - domain - then use the domain number from the session, it's not contained in the dn which we are passing just name and dn
            sUserID = sUserID & "@" & seldap.getdomainname(sDomainNumber)
        Else
            'if a server was passed clean it off - only grab the middle of servername\userid@domain.com
            If InStr(sUserID, "\") > 0 Then
                sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
            End If
            If InStr(sUserID, "@") > 0 Then
                sUserID = Left(sUserID, InStr(sUserID, "@") - 1)
            End If
        End If
        mydebug.message("a", "sendauthcode3.userid=" & sUserID, "")

        ' The branches are tested in this order, so a third-party recipient wins over every
        ' enrolment flag, and the enrolment flags win over bUserCreatePin.
        If bRecipient = True Then
            'send Mailbox reset to a 3rd party
            sMessage = "KEEP THIS PASSCODE! Your MailBoxID (" & sMailboxID & ") has a new Passcode: " & sNewPasscode

        ElseIf bMobile_Enrol = True Then
            'user is enrolling - use a message with all the enrol information
            'use template 8
            sMessage = secommon.GetMultiDomainTemplate(sMailTemplate, "mobilenumberenrol.txt", sUserID)
            mydebug.message("a", "sendauthcode3.mobilenumberenrol.txt=" & sMessage, "")
            sMessage = Replace(sMessage, "$CUSTOMER$", AppSettings.sCustomerName)
            sMessage = Replace(sMessage, "$ENROLURL$", AppSettings.sURLSetpin & "?userid=" & seURLEncode(sUserID))
            sMessage = Replace(sMessage, "$ENROLURL_NOUSERID$", AppSettings.sURLSetpin)
            ' A PIN code chosen by the user, when present, replaces the generated passcode in the
            ' template.
            If sUserCreatePinCode.Length > 0 Then : sMessage = Replace(sMessage, "$PASSCODE$", sUserCreatePinCode) : Else : sMessage = Replace(sMessage, "$PASSCODE$", sPasscodeSpaces) : End If

        ElseIf bSoftToken_Enrol = True Then
            'user is enrolling - use a message with all the enrol information
            'use template 34
            sMessage = secommon.GetMultiDomainTemplate(sMailTemplate, "softtokenenrol.txt", sUserID)
            mydebug.message("a", "sendauthcode3.softtokenenrol.txt=" & sMessage, "")
            sMessage = Replace(sMessage, "$CUSTOMER$", AppSettings.sCustomerName)
            sMessage = Replace(sMessage, "$ENROLURL$", AppSettings.sURLSetpin & "?userid=" & seURLEncode(sUserID))
            sMessage = Replace(sMessage, "$ENROLURL_NOUSERID$", AppSettings.sURLSetpin)
            If sUserCreatePinCode.Length > 0 Then : sMessage = Replace(sMessage, "$PASSCODE$", sUserCreatePinCode) : Else : sMessage = Replace(sMessage, "$PASSCODE$", sPasscodeSpaces) : End If
        ElseIf bVoiceCall_Enrol = True Then
            'user is enrolling at the IVR
            'use template 35
            sMessage = secommon.GetMultiDomainTemplate(sMailTemplate, "voicecallenrol.txt", sUserID)
            sMessage = Replace(sMessage, "$CUSTOMER$", AppSettings.sCustomerName)
            sMessage = Replace(sMessage, "$ENROLURL$", AppSettings.sURLSetpin & "?userid=" & seURLEncode(sUserID))
            sMessage = Replace(sMessage, "$ENROLURL_NOUSERID$", AppSettings.sURLSetpin)
            If sUserCreatePinCode.Length > 0 Then : sMessage = Replace(sMessage, "$PASSCODE$", sUserCreatePinCode) : Else : sMessage = Replace(sMessage, "$PASSCODE$", sPasscodeSpaces) : End If

        ElseIf bHelpdesk_Enrol = True Then
            'user is enrolling - use a message with all the enrol information
            'use template 5
            sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smshelpdeskenrol.txt", sUserID)
            sMessage = Replace(sMessage, "$CUSTOMER$", AppSettings.sCustomerName)
            sMessage = Replace(sMessage, "$URLHELPDESK$", AppSettings.sURLSetpin & "?userid=" & seURLEncode(sUserID))
            ' This blanking must run before the $PASSCODE$ replacement below. Once the token is
            ' gone, that later replacement finds nothing, so no code appears in a real-time
            ' enrolment message.
            If bRealTimeSMSEnrol = True Then
                'for real-time pin dont send the real-time passcode
                sMessage = Replace(sMessage, "$PASSCODE$", "")

                'now the realtime and security feature removes the pin from the enrolment sms
                'so also remove the passcode parameter from the macro.
                'so removing "passcode=,"
                sMessage = Replace(sMessage, "passcode=,", "")
            End If
            If sUserCreatePinCode.Length > 0 Then : sMessage = Replace(sMessage, "$PASSCODE$", sUserCreatePinCode) : Else : sMessage = Replace(sMessage, "$PASSCODE$", sPasscodeSpaces) : End If
        ElseIf bUserCreatePin = True Then
            'the user is setting the pin use template 12
            sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smscreatepin.txt", sUserID)
            sMessage = Replace(sMessage, "$CUSTOMER$", AppSettings.sCustomerName)
            sMessage = Replace(sMessage, "$URLHELPDESK$", AppSettings.sURLSetpin & "?userid=" & sUserID)
            If Mode = eMode.REALTIME Then
                sMessage = Replace(sMessage, "$PASSCODE$", "that will be sent during login")
            ElseIf Mode = eMode.SOFTTOKEN Then
                sMessage = Replace(sMessage, "$PASSCODE$", "from your soft token")
            Else
                If sUserCreatePinCode.Length > 0 Then
                    sMessage = Replace(sMessage, "$PASSCODE$", sUserCreatePinCode)
                Else
                    sMessage = Replace(sMessage, "$PASSCODE$", sPasscodeSpaces)
                End If
            End If
        Else
            'see if Ice is enabled or not
            If Enabled = eEnabled.ICE Then
                'we are here if the user is trying to reset their own pin, ice is enabled and the userid AD key is null. suggest using ice
                'use template 13
                sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smsice.txt", sUserID)
            Else
                'send the normal 6 digit passcode
                If bOffline = True Then
                    'is the request from the offline portal
                    If Left(sMobile, 5) = "EMAIL" Then
                        'if offline is yes and the mobile then starts with EMAIL send via email and show error info
                        'use template 21
                        sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscodeviaemailoffline.txt", sUserID)
                    Else
                        'passcode is being sent for the offline token portal so change the error information
                        'use template 4
                        sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscodeoffline.txt", sUserID)
                    End If
                ElseIf Left(sMobile, 5) = "EMAIL" Then
                    'we are here if user is trying to reset their own pin, ice is disabled and userid SMS key starts with EMAIL and offline=no.
                    'send the sms via email with error information
                    'use template 20
                    sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscodeviaemail.txt", sUserID)
                Else
                    'use template 4
                    sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscode.txt", sUserID)
                End If
            End If

            ' Only the generic passcode templates get $PASSCODE2$, the two extra codes and the
            ' footer. Enrolment and PIN messages never do.
            sMessage = Replace(sMessage, "$CUSTOMER$", AppSettings.sCustomerName)
            sMessage = Replace(sMessage, "$PASSCODE$", sPasscodeSpaces)
            sMessage = Replace(sMessage, "$PASSCODE2$", RawGen)
            If (Mode = eMode.ONETIME And AppSettings.b3OneTimeCodes = True) Or (Mode = eMode.THREECODES) Then
                sMessage = sMessage & vbCrLf & sAuth & vbCrLf & sAuth2
            End If

            If AppSettings.bBlockPoweredBy = False And Enabled = eEnabled.ENABLED Then
                sMessage = sMessage & vbCrLf & "Powered by LorviLin"
            End If
        End If

        ' $USERID$ is filled for every template with the normalised id. Encoding happens after all
        ' tokens are replaced so the replacements work on plain text.
        sMessage = Replace(sMessage, "$USERID$", sUserID)
        sMessage = seURLEncode(sMessage)

        Dim bRealTime As Boolean = False
        ' REALTIME is set only for real-time mode outside SMS enrolment.
        If Mode = eMode.REALTIME And bRealTimeSMSEnrol = False Then
            bRealTime = True
        End If

        mydebug.message("a", "sendauthcode3.sSetUserPassword=" & New String("*"c, Len(sSetUserPassword)), "")

        'gateways like Mindwire can charge 2.5 credits for a VOICE enabled SMS so we must switch off VOICE we are adding our own
        If sSetUserPassword <> "" Then
            sCmd = "FLAG AUTHNT" & vbCrLf
        Else
            sCmd = "FLAG AUTH" & vbCrLf
        End If
        If bSimpleSMS = True Then
            ' The number follows "SIMPLE" with no space between them.
            sCmd = sCmd & "MOBILE_NUMBER SIMPLE" & sMobile & vbCrLf
        Else
            sCmd = sCmd & "MOBILE_NUMBER " & sMobile & vbCrLf
        End If
        sCmd = sCmd & "MESSAGE " & sMessage & vbCrLf
        sCmd = sCmd & "SENDER " & sUserID & vbCrLf
        If sSetUserPassword <> "" Then
            sCmd = sCmd & "NTPASSWORD " & sSetUserPassword & vbCrLf
            sCmd = sCmd & "DN " & sDN & vbCrLf
        Else
            ' The Boolean is concatenated as its text form, "True" or "False".
            sCmd = sCmd & "REALTIME " & bRealTime & vbCrLf
            sCmd = sCmd & "VOICECALL False "
        End If

        SMSId = secommon.writesmsid(sCmd)
        If SMSId = "ERROR" Then
            Return "######"
        Else
            mydebug.message("a", "sendauthcode3.returning " & New String("*"c, Len(sNewPasscode)), "")
            Return sNewPasscode
        End If

        Exit Function

vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "sendauthcode3.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Reads the whole file in the encoding named by sStringEncoding.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        'get the contents of the template
        Dim myEncoder1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
        Dim myStream As New System.IO.StreamReader(sFile, myEncoder1)
        Dim sContent As String
        mydebug.message("a", "getfile.opening file " & sFile, "")
        sContent = myStream.ReadToEnd
        myStream.Close()
        getfile = sContent
    End Function

    Public Function randompin() As String
        'generate a random pin using the pin length and character settings of the domain

        On Error GoTo vbErrorHandler

        ' The domain must be switched first so the PIN length and character settings come from
        ' this user's domain.
        envm.SwitchDomain(sDomainNumber)

        Dim sPin As String
        sPin = oCrypt.RandomPin(envm.iPinLength, envm.iPinUpper, envm.iPinLower)
        mydebug.message("a", "randompin.Random Pin=" & New String("*"c, Len(sPin)), "")
        randompin = sPin
        Exit Function

vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "randompin.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Returns the offline code to show the user, or "UNKNOWN". Whatever it finds, it writes back
    ''' the updated dates and the previous code plus sNewPasscode to the directory.
    ''' </summary>
    Private Function offlinecode(ByVal sDN As String, ByVal sNewPasscode As String) As String
        'fetch existing old offline passcode generated and fetch the last login details and offline passcode issued date.
        'attribute 18 is the passcodes followed by the two offline dates 60 digits   (17 is the OFFLINE all thumbprints)

        On Error GoTo vbErrorHandler

        Dim Result As String
        ' The call fills LDAPValue with the date blocks and LDAPValue2 with the stored codes.
        Result = seldap.gettwopropertymulti(sDN, seldap.sLdapAttribute2, 0, False, 1, True)

        If Left(Result, 3) = "ERR" Then
            offlinecode = "UNKNOWN"
        End If

        Dim sOfflineData As String
        sOfflineData = seldap.LDAPValue
        Dim sPasscodeData As String
        sPasscodeData = seldap.LDAPValue2

        'ldapvalue is split across oldpasscode and sLdap in the offline portal
        'ldapvalue2 is split across sPinXML and sStoredPin

        'dates look like this 010211123659010211123659
        '                     DDMMYYHHMMSSDDMMYYHHMMSS
        'passcodes look like this 1234561234561234567890
        '                         000000000000------
        Dim oldLastLoginDate As String
        Dim nowdate As Date
        Dim nowMonth As String
        Dim nowDay As String
        Dim nowHour As String
        Dim nowMinutes As String
        Dim newOfflineDate As String
        Dim NewDateInfoAndCodes As String
        Dim NewOfflinePasscodeData As String

        mydebug.message("a", "offlinecode.Dates=" & sOfflineData, "")
        mydebug.message("a", "offlinecode.Passcodes=" & New String("*"c, Len(sPasscodeData)), "")

        If sOfflineData <> "" Then
            'we already have an offline passcode existing so let's check the dates inside it.

            If sOfflineData.Substring(0, 10) = "0000000000" Then
                mydebug.message("a", "offlinecode.Last Login Time Unknown", "")
                offlinecode = "UNKNOWN"
            Else
                ' Only the first ten characters of each date block are read (DDMMYYHHMM). The
                ' two-digit year goes into DateTime unchanged, so "0102111236" becomes year 11,
                ' month 2, day 1, 12:36. The comparison below only orders dates correctly within
                ' one century.
                Dim dateLastLogin As New DateTime(CInt(sOfflineData.Substring(4, 2)), CInt(sOfflineData.Substring(2, 2)), CInt(sOfflineData.Substring(0, 2)), CInt(sOfflineData.Substring(6, 2)), CInt(sOfflineData.Substring(8, 2)), 0)
                mydebug.message("a", "offlinecode.Last Login Time=" & dateLastLogin.ToString, "")

                If sOfflineData.Substring(10, 10) = "0000000000" Then
                    mydebug.message("a", "offlinecode.Last Sent Passcode Time Unknown", "")
                    offlinecode = "UNKNOWN"
                Else
                    Dim dateLastSend As New DateTime(CInt(sOfflineData.Substring(14, 2)), CInt(sOfflineData.Substring(12, 2)), CInt(sOfflineData.Substring(10, 2)), CInt(sOfflineData.Substring(16, 2)), CInt(sOfflineData.Substring(18, 2)), 0)
                    mydebug.message("a", "offlinecode.Last Send Passcode Time=" & dateLastSend.ToString, "")

                    mydebug.message("a", "offlinecode.Last Two Passcodes=" & sOfflineData, "")

                    ' If the user has logged in since the last send, the newer stored code
                    ' (characters 6–11) is used; otherwise the older one (characters 0–5).
                    ' "######" marks an empty slot and turns back into "UNKNOWN".
                    If dateLastLogin > dateLastSend Then
                        offlinecode = sPasscodeData.Substring(6, 6)
                        mydebug.message("a", "offlinecode.user is upto date, using " & New String("*"c, Len(offlinecode)), "")
                    Else
                        offlinecode = sPasscodeData.Substring(0, 6)
                        mydebug.message("a", "offlinecode.user is NOT up to date, using " & New String("*"c, Len(offlinecode)), "")
                    End If

                    If offlinecode = "######" Then
                        offlinecode = "UNKNOWN"
                    End If
                End If
            End If

            ' The last-login date is carried over unchanged, and only the send date is replaced.
            oldLastLoginDate = sOfflineData.Substring(0, 10)
        Else
            offlinecode = "UNKNOWN"
            oldLastLoginDate = "0000000000"
        End If

        mydebug.message("a", "offlinecode.Offline Code=" & New String("*"c, Len(offlinecode)), "")

        'store the new passcode together with the date it was issued
        nowdate = DateTime.UtcNow
        nowMonth = nowdate.Month
        If Len(nowMonth) = 1 Then : nowMonth = "0" & nowMonth : End If

        nowDay = nowdate.Day
        If Len(nowDay) = 1 Then : nowDay = "0" & nowDay : End If

        nowHour = nowdate.Hour
        If Len(nowHour) = 1 Then : nowHour = "0" & nowHour : End If

        nowMinutes = nowdate.Minute
        If Len(nowMinutes) = 1 Then : nowMinutes = "0" & nowMinutes : End If

        ' Day 5, month 3, year ending 31, 09:07 UTC gives "0503310907", matching the ten-character
        ' layout read above.
        newOfflineDate = nowDay & nowMonth & Right(CStr(nowdate.Year), 2) & nowHour & nowMinutes

        ' The stored date value is 20 characters: the old last-login block followed by the new
        ' send block.
        NewDateInfoAndCodes = oldLastLoginDate & newOfflineDate
        mydebug.message("a", "offlinecode.New Offline Date Info=" & NewDateInfoAndCodes, "")

        NewOfflinePasscodeData = offlinecode
        If NewOfflinePasscodeData = "UNKNOWN" Then : NewOfflinePasscodeData = "######" : End If

        mydebug.message("a", "offlinecode.New Offline Passcode Data=" & New String("*"c, Len(NewOfflinePasscodeData & sNewPasscode)), "")

        seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 0, NewDateInfoAndCodes, False, 1, NewOfflinePasscodeData & sNewPasscode, True)

        Exit Function

vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "offlinecode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Keeps the last-login date, zeroes the send date and replaces both codes with twelve '#'. As
    ''' a result, the next offlinecode call returns "UNKNOWN".
    ''' </summary>
    Private Sub offlinereset(ByVal sDN As String)
        'When the user resets their pin they may have been on holiday or lost their device
        'so in their absence they cant enrol online to remove their old offline code
        'also when they call to reset their SMS PIN we will remove it on behalf of them
        'reset the dates to unknown and dont care what the passcodes are.
        'attribute 18 is the passcodes followed by the two offline dates 60 digits   (17 is the OFFLINE all thumbprints)

        On Error GoTo vbErrorHandler

        mydebug.message("a", "offlinereset.calling seldap", "")
        Dim Result As String
        Dim sOfflineData As String
        Dim sPasscodeData As String
        Dim existingLoginDateSeconds As String
        Dim NewOfflineData As String
        Dim Reset As String

        sOfflineData = ""
        sPasscodeData = ""
        'homedirectory or UPN passed in sDN currently
        mydebug.message("a", "offlinereset.calling getldap", "")
        Result = seldap.gettwopropertymulti(sDN, seldap.sLdapAttribute2, 0, False, 1, True)
        If Left(Result, 3) = "OK" Then
            sOfflineData = seldap.LDAPValue
            sPasscodeData = seldap.LDAPValue2
        End If

        mydebug.message("a", "offlinereset.Dates=" & sOfflineData, "")
        mydebug.message("a", "offlinereset.Passcodes=" & New String("*"c, Len(sPasscodeData)), "")

        If sOfflineData <> "" Then
            existingLoginDateSeconds = sOfflineData.Substring(0, 10)
            mydebug.message("a", "offlinereset.Existing Login Data=" & existingLoginDateSeconds, "")
        Else
            existingLoginDateSeconds = "0000000000"
        End If

        NewOfflineData = existingLoginDateSeconds & "0000000000"

        mydebug.message("a", "offlinereset.New Offline Data=" & NewOfflineData, "")

        Reset = "############"
        mydebug.message("a", "offlinereset.Resetting Offline Passcode Data to in SE1 to " & Reset, "")

        seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 0, NewOfflineData, False, 1, Reset, True)

        Exit Sub

vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "offlinereset.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the decrypted license only when it has D at 0, P at 5, T at 8 and ends with END.
    ''' Anything else yields the built-in default license.
    ''' </summary>
    Private Function getlicinfo(ByVal sLicense As String) As String
        'decide on what to do with license info
        'D0100P00T1U10CLorviLinI0Z0END
        'D euse = "0" disttype = "1" eftype = "0"
        'P clientlimit = "00"
        '    if clientlimit = "--" then doesnt check - means unlimited
        'T tokens = "1"
        'U userlimit = "10"
        '    if userlimit = "--" then doesnt check - means unlimited
        'C customer = "LorviLin"
        'I sn = "0"
        'Z zn = "0"
        'END

        On Error GoTo vbErrorHandler

        Dim sKey As String
        Dim key As New LicenseKey
        sKey = key.getkey("LICENSE_KEY_SEED_PLACEHOLDER")

        Dim sDecrypted As String

        sDecrypted = _aesCipher.DecryptASCII7(sLicense, sKey)

        mydebug.message("a", "GetLicInfo.Decrypted License=" & sDecrypted, "")

        If Len(sDecrypted) > 8 AndAlso sDecrypted.Substring(0, 1) = "D" AndAlso sDecrypted.Substring(5, 1) = "P" AndAlso sDecrypted.Substring(8, 1) = "T" AndAlso sDecrypted.EndsWith("END") Then
            getlicinfo = sDecrypted
        Else
            mydebug.message("a", "GetLicInfo.Failed to decrypt correctly, returning default license D0100P00T1U10CunknownI0Z0END", "")
            getlicinfo = "D0100P00T1U10CunknownI0Z0END"
        End If
        Exit Function

vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "GetLicInfo.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
End Class
