Option Explicit On
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Web.Security

Partial Class auth
    ' Variables
    Dim mydebug As mydebug
    Dim log As log
    Dim aes As aes
    Dim oCrypt As scrypt
    Friend seldap As seldap
    Dim softtoken As softtoken
    Dim secommon As secommon
    Dim envm As envm
    ''' <summary>
    ''' Compared against "NONE" when failed counts are adjusted in the real-time and two-step modes,
    ''' and against "LORVILIN" when deciding whether the PIN part of the record is still unset.
    ''' </summary>
    Friend sPinSource As String
    Friend sUserID As String
    ''' <summary>
    ''' Read by updateuser only for a LORVILIN PIN that is still unset: with a successful
    ''' authentication it stops the next passcode being sent as a new PIN.
    ''' </summary>
    Friend bPinMustBeBlank As Boolean
    Friend sRemoteIPAddress As String
    Friend bCalledByEnrol As Boolean
    Friend bCalledBySecurPassword As Boolean
    Friend bMobileNumberEnrol As Boolean
    Friend bSoftTokenEnrol As Boolean
    Friend bVoiceCallEnrol As Boolean
    Friend sDN As String
    ''' <summary>
    ''' Passcode section of the user record, from character 18 onward; its first character selects
    ''' the mode (D, R, V, S, M, PW, T or anything else).
    ''' </summary>
    Friend sLdapPasscodes As String
    Friend bRealTimePostChallenge As Boolean
    Friend bUseTwoStepAuthentication As Boolean
    Friend sRemoteID As String
    ''' <summary>
    ''' The updateuser parameter of the same name shadows this field, so updateuser edits its own
    ''' copy and leaves this field unchanged.
    ''' </summary>
    Dim sUserData As String
    ''' <summary>
    ''' Number of characters of PIN data that start at character 3 of the user record.
    ''' </summary>
    Dim iPinLength As Short
    Dim sMobile As String
    Dim sSMSTemplateDir As String
    ''' <summary>
    ''' Only read in D mode, where it decides whether the code number moves to 2/3 (passcode 1 used)
    ''' or to 4/5.
    ''' </summary>
    Dim bPasscode1Used As Boolean
    Dim bIceEnabled As Boolean
    Dim bPinEnrol As Boolean
    Dim bHelpdesk_Enrol As Boolean
    ''' <summary>
    ''' Hold the passcode slots in reverse order (slot 3, 2, 1) for the message that sends
    ''' multi-passcode users a link.
    ''' </summary>
    Dim sMultiPasscode1 As String
    Dim sMultiPasscode2 As String
    Dim sMultiPasscode3 As String
    ''' <summary>
    ''' Failed authentication count, kept as the single character at position 11 of the user record,
    ''' so it is always capped at 9 before being written back.
    ''' </summary>
    Dim iFailedAuth As Integer
    ''' <summary>
    ''' Built only in R mode, two-step mode or when bNextTokenRequied is set: "SE" plus a SHA-1 hash
    ''' of record characters 18 to 35 and the LDAP key.
    ''' </summary>
    Dim sNewSessionKey As String
    Dim bNextTokenRequied As Boolean
    Dim sUserIDFQ As String
    Dim bDoingEnrol As Boolean
    Dim bPasswordWarning As Boolean

    ''' <summary>
    ''' Updates the user record after an authentication attempt: it adjusts the failed count and
    ''' last login day, rotates or masks passcodes, optionally sends a new passcode, disables the
    ''' user at the failure limit, then encrypts the record and writes it to LDAP. It returns "OK",
    ''' an "ERR," message, or the error text returned by setldap.
    ''' </summary>
    Private Function updateuser(ByVal sUserData As String, ByVal bAuthOK As Boolean, ByVal bSendPassCode As Boolean, ByVal sMobile As String, ByVal sPCodeToLock As String) As String
        Dim msg As String
        Dim sNewUserData As String
        Dim sTemp As String
        Dim sPasscodes As String()
        Dim sNewPasscodes As String
        Dim sCodes As String

        ' Debug
        On Error GoTo e1
        mydebug.message("a", "auth.updateuser.sPCodeToLock received")
        mydebug.message("a", "auth.updateuser.sMobile=" & sMobile)

        ' Reads the 11th character as the failed count; a non-digit there raises an error and
        ' sends control to e1.
        iFailedAuth = CInt(Left(Mid(sUserData, 11), 1))
        sLdapPasscodes = Mid(sUserData, 18)
        mydebug.message("a", "auth.updateuser.LDAP Passcodes read")

        ' initialise passcodes array
        ReDim sPasscodes(3)
        ' Splits the passcode section into three slots. Default example: "111111222222333333"
        ' gives "111111", "222222" and "333333". V mode takes 7 characters for slot 3, keeping its
        ' trailing flag. M mode skips the "M" prefix first. S mode keeps the whole section, or the
        ' soft token's passcodes when set, in slot 1.
        If sLdapPasscodes.Substring(0, 1) = "S" Then
            If softtoken.sPasscodes = "" Then
                sPasscodes(1) = sLdapPasscodes
            Else
                sPasscodes(1) = softtoken.sPasscodes
            End If
            sPasscodes(2) = ""
            sPasscodes(3) = ""
        ElseIf sLdapPasscodes.Substring(0, 1) = "V" Then
            sPasscodes(1) = Left(sLdapPasscodes, 6)
            sPasscodes(2) = Mid(sLdapPasscodes, 7)
            sPasscodes(2) = Left(sPasscodes(2), 6)
            sPasscodes(3) = Right(sLdapPasscodes, 7)
        ElseIf sLdapPasscodes.Substring(0, 1) = "M" Then
            sCodes = Mid(sLdapPasscodes, 2)
            mydebug.message("a", "auth.updateuser.sCodes read")
            sPasscodes(1) = Left(sCodes, 6)
            sPasscodes(2) = Mid(sCodes, 7)
            sPasscodes(2) = Left(sPasscodes(2), 6)
            sPasscodes(3) = Right(sCodes, 6)
        Else
            sPasscodes(1) = Left(sLdapPasscodes, 6)
            sPasscodes(2) = Mid(sLdapPasscodes, 7)
            sPasscodes(2) = Left(sPasscodes(2), 6)
            sPasscodes(3) = Right(sLdapPasscodes, 6)
        End If

        mydebug.message("a", "auth.updateuser.sPcode1 read")
        mydebug.message("a", "auth.updateuser.sPcode2 read")
        mydebug.message("a", "auth.updateuser.sPcode3 read")

        If bAuthOK Then
            Dim sTempUserDate As String
            Dim sEnableDate As String
            Dim sAccessPasword As String
            Dim sTemp2 As String

            ' Last logon date update
            Dim dtNow As DateTime = DateTime.Now
            Dim dtStart As New Date(630822816000000000)
            Dim dtFirstofYear As DateTime = Now()
            ' Whole days from the fixed start date to now; this becomes the stored last login day.
            Dim iNumberOfDays As Long = DateDiff(DateInterval.Day, dtStart, dtNow)
            mydebug.message("a", "auth.updateuser.Number Of Days sense 1/1/2000= " & iNumberOfDays)

            ' This LDAP attribute holds three parts: a 5-character date, a 5-character enable date
            ' and a one-character access flag. A missing part keeps the "00000" or empty default.
            If bIceEnabled = False And bCalledByEnrol = False Then
                sTempUserDate = "00000"
                sEnableDate = "00000"
                sAccessPasword = ""
                seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 10, True)
                sTemp2 = CStr(seldap.LDAPValue)
                If sTemp2 <> "" Then
                    sTempUserDate = Left(sTemp2, 5)
                    mydebug.message("a", "auth.updateuser.Existing sTempUserDate=" & sTempUserDate)
                    If sTemp2.Length > 5 Then
                        sEnableDate = Mid(sTemp2, 6)
                        If sEnableDate.Length > 5 Then
                            sAccessPasword = sEnableDate.Substring(5, 1)
                            sEnableDate = Left(sEnableDate, 5)
                        End If
                    End If
                End If
                mydebug.message("a", "auth.updateuser.Existing sEnableDate=" & sEnableDate)
                mydebug.message("a", "auth.updateuser.Existing sAccessPasword=" & sAccessPasword)

                ' The access flag records which caller has authenticated. Each caller writes its
                ' own letter, "P" or "A", but writes "B" when the flag already holds the other
                ' caller's letter. Example: stored "A" followed by a call with
                ' bCalledBySecurPassword set gives "B".
                If bCalledBySecurPassword = True Then
                    ' Calling program is SecurPassword
                    If sAccessPasword = "A" Then
                        sAccessPasword = "B"
                    Else
                        sAccessPasword = "P"
                    End If
                Else
                    ' Calling program is SecureAuth
                    If sAccessPasword = "P" Then
                        sAccessPasword = "B"
                    Else
                        sAccessPasword = "A"
                    End If
                End If
                seldap.setonepropertymulti(sDN, seldap.sLdapAttribute2, 10, sTempUserDate & sEnableDate & sAccessPasword, True)
            End If

            Dim sLastLoginDate As String
            ' Pads the day count to 5 characters, e.g. 8500 becomes "08500"; counts of 10000 and
            ' above are used as they are.
            If iNumberOfDays < 10000 Then
                sLastLoginDate = "0" & CStr(iNumberOfDays)
            Else
                sLastLoginDate = CStr(iNumberOfDays)
            End If
            ' Enrolment keeps the existing last login day (record characters 13 to 17) rather than
            ' stamping today.
            If bCalledByEnrol = True Then
                sLastLoginDate = sUserData.Substring(12, 5)
            End If
            sNewUserData = Left(sUserData, 12)
            ' Rebuilds the record as characters 1 to 12, then the 5-character day, then the
            ' passcode section from character 18 onward.
            sUserData = sNewUserData & sLastLoginDate & Mid(sUserData, 18)
            mydebug.message("a", "auth.updateuser.Last login date set to " & sLastLoginDate)

            bHelpdesk_Enrol = False
            If bMobileNumberEnrol Then bSendPassCode = False
            If bSoftTokenEnrol Then bSendPassCode = False
            If bVoiceCallEnrol Then bSendPassCode = False

            ' Reset Failed Authentication Count
            If ((sLdapPasscodes.Substring(0, 1) = "R") And Not bRealTimePostChallenge) Or (bUseTwoStepAuthentication And Not bRealTimePostChallenge) Or (sLdapPasscodes.Substring(0, 1) = "V") And Not bRealTimePostChallenge Then
                If sPinSource = "NONE" Then
                    iFailedAuth += 1
                    mydebug.message("a", "auth.updateuser.failed auth updated to " & CStr(iFailedAuth))
                End If

                If envm.bGroupDeploySentAtEnrol And bCalledByEnrol Then
                    bSendPassCode = True
                End If

            Else
                iFailedAuth = 0
                mydebug.message("a", "auth.updateuser.Failed Auth Reset To 0")
            End If

            ' Decrement or Reset user passcode type
            If sLdapPasscodes.Substring(0, 1) = "D" Then
                ' The second character is a code number. Values 2 and 3 are left alone. If
                ' passcode 1 was used, 0 or 4 becomes 2 and any other value becomes 3, and the
                ' stored digits are masked with "#". Otherwise 0 or 4 becomes 4, other values
                ' become 5, and characters 3 to 6 are kept, e.g. "D0abcd" becomes "D4abcd".
                Dim iCodeNo As Short = CShort(sLdapPasscodes.Substring(1, 1))
                If iCodeNo < 2 Or iCodeNo > 3 Then
                    ' code is used
                    If bPasscode1Used Then
                        If iCodeNo = 0 Or iCodeNo = 4 Then
                            iCodeNo = 2
                        Else
                            iCodeNo = 3
                        End If
                        sPasscodes(1) = "D" & iCodeNo & "####"
                        sPasscodes(2) = "##" & sLdapPasscodes.Substring(8, 4)
                    Else
                        If iCodeNo = 0 Or iCodeNo = 4 Then
                            iCodeNo = 4
                        Else
                            iCodeNo = 5
                        End If
                        sPasscodes(1) = "D" & iCodeNo & sLdapPasscodes.Substring(2, 4)
                    End If
                End If

            ElseIf sLdapPasscodes.Substring(0, 1) = "R" Then
                ' Real-time mode masks all stored passcodes after use, so each next code must come
                ' from a fresh send.
                sPasscodes(1) = "R#####"
                sPasscodes(2) = "######"
                sPasscodes(3) = "######"

            ElseIf sLdapPasscodes.Substring(0, 1) = "V" Then
                sPasscodes(1) = "V#####"
                sPasscodes(2) = "######"
                ' The voice mode keeps character 19 of the passcode section as a suffix on slot 3,
                ' so that setting survives the masking.
                sPasscodes(3) = "######" & sLdapPasscodes.Substring(18, 1)

            ElseIf sLdapPasscodes.Substring(0, 1) = "S" Then
                If softtoken.sPasscodes = "" Then
                    sPasscodes(1) = sLdapPasscodes
                Else
                    sPasscodes(1) = softtoken.sPasscodes
                End If
                sPasscodes(2) = ""
                sPasscodes(3) = ""

            ElseIf sLdapPasscodes.Substring(0, 1) = "M" Then
                ' Each slot equal to the code just used is replaced with a new 6-character random
                ' value, so it cannot be used again.
                For iCodeNo As Integer = 1 To 3
                    If sPasscodes(iCodeNo) = sPCodeToLock Then
                        mydebug.message("a", "auth.updateuser.Replacing Passcode " & iCodeNo)
                        sPasscodes(iCodeNo) = oCrypt.Random(6)
                    End If
                Next

            Else
                ' MS Passcodes or falled through for an unknown environment e.g. ldap passcodes empty as were never set
                For iCodeNo As Integer = 1 To 3
                    ' A used code becomes a random value in three-code mode. Otherwise it becomes
                    ' the "######" placeholder, which the send step later drops by shifting the
                    ' slots.
                    If sPasscodes(iCodeNo) = sPCodeToLock Then
                        mydebug.message("a", "auth.updateuser.Deleting Passcode " & iCodeNo)
                        If env.b3OneTimeCodes Then
                            sPasscodes(iCodeNo) = oCrypt.Random(6)
                        Else
                            sPasscodes(iCodeNo) = "######"
                        End If
                    End If
                Next
            End If
        Else
            ' Authentication failed

            If sLdapPasscodes.Substring(0, 1) = "R" Then
                ' On failure, R and V mode codes are still masked, so a wrong attempt invalidates
                ' the outstanding code. The other modes keep their codes.
                sPasscodes(1) = "R#####"
                sPasscodes(2) = "######"
                sPasscodes(3) = "######"

            ElseIf sLdapPasscodes.Substring(0, 1) = "V" Then
                sPasscodes(1) = "V#####"
                sPasscodes(2) = "######"
                sPasscodes(3) = "######" & sLdapPasscodes.Substring(18, 1)
            End If
            mydebug.message("a", "auth.updateuser.passcodes reset")

            ' Reset Failed Authentication Count
            If ((sLdapPasscodes.Substring(0, 1) = "R") And bRealTimePostChallenge) Or (bUseTwoStepAuthentication And bRealTimePostChallenge) Or (sLdapPasscodes.Substring(0, 1) = "V") And bRealTimePostChallenge Then
                If sPinSource = "NONE" Then
                    iFailedAuth += -1
                    mydebug.message("a", "auth.updateuser.failed auth updated to " & CStr(iFailedAuth))
                End If
            End If

            ' Increment Failed Authentication Count
            iFailedAuth += 1
            mydebug.message("a", "auth.updateuser.Failed Auth Updated To " & CStr(iFailedAuth))

        End If

        ' During enrolment, resending is suppressed unless resend-after-auth is set or a password
        ' warning is pending. In the real-time post-challenge case it is forced on, falling back
        ' to the mail attribute as an "EMAIL"-prefixed destination when there is no mobile number.
        If bCalledByEnrol = True And bDoingEnrol = True Then
            If envm.bEnrolResendPasscodeAfterAuth = False And bPasswordWarning = False And sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V" Then
                mydebug.message("a", "auth.updateuser.EnrolResendPasscodeAfterAuth=False so skipping passcode resend")
                bSendPassCode = False
            End If
            If bRealTimePostChallenge = True And envm.bEnrolResendPasscodeAfterAuth = True And envm.bGroupDeploySentAtEnrol = False And sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V" Then
                mydebug.message("a", "auth.updateuser.EnrolResendPasscodeAfterAuth=True so passcode resend required")
                If sMobile = "" Then
                    sMobile = "EMAIL" & seldap.getoneproperty(sDN, seldap.sLdapMailAttribute)
                End If
                bSendPassCode = True
            End If
        End If
        mydebug.message("a", "auth.updateuser.bSendPassCode=" & bSendPassCode)
        ' The send path also runs when the failure limit is reached, so a locked-out user's
        ' passcodes are still regenerated and sent before the account is disabled.
        If bSendPassCode = True Or iFailedAuth >= envm.iMaxFailedLogin Then
            ' this is a special case where the passcode just updates the valid from date so do not send a passcode
            If sLdapPasscodes.Substring(0, 2) = "PW" Or sLdapPasscodes.Substring(0, 1) = "T" Or sLdapPasscodes.Substring(0, 1) = "S" Then
                mydebug.message("a", "auth.updateuser.this passcode mode does not need updating")

                ' Send warning of password due to expire
                If bPasswordWarning = True And sMobile <> "" And sMobile <> "User Enrol" Then
                    sendauthcode2(sMobile, False, False)
                End If

            Else
                ' update passcodes and send SMS
                mydebug.message("a", "auth.updateuser.Mobile Number=" & sMobile)
                ' This error message is kept as the return value unless the LDAP write itself
                ' returns an ERR, but the rest of the update still runs.
                If sMobile = "" Then
                    mydebug.message("a", "auth.updateuser.No Mobile number found")
                    msg = "ERR,No mobile or email found, can't send next Passcode"
                End If

                ' create a new passcode
                mydebug.message("a", "auth.updateuser.Creating New Passcode")
                Dim bIsNewMSPin As Boolean = False
                ' A PIN region made entirely of "#" (iPinLength characters from position 3) means
                ' no PIN is set yet. The code sent is then treated as a new PIN, unless
                ' authentication succeeded and the PIN must stay blank.
                If sPinSource = "LORVILIN" Then
                    ' Determine if this is an MS Pin update (if date range is all #'s then its a new pin)
                    sTemp = Mid(sUserData, 3)
                    sTemp = Left(sTemp, iPinLength)

                    ' Build a string iPinLength long of #'s
                    Dim sTempPin As String = ""
                    For iCount As Short = 1 To iPinLength
                        sTempPin += "#"
                    Next

                    If sTemp = sTempPin Then
                        bPinEnrol = True
                        If bAuthOK = True And bPinMustBeBlank = True Then
                            bIsNewMSPin = False
                        Else
                            bIsNewMSPin = True
                        End If
                    Else
                        bPinEnrol = False
                    End If
                End If

                ' Insert a new one time passcode
                If Left(sLdapPasscodes, 1) <> "D" And Left(sLdapPasscodes, 1) <> "R" And Left(sLdapPasscodes, 1) <> "V" Then
                    If env.b3OneTimeCodes = True Then
                        ' add a new value for Passcode 3 into position 2
                        If sPasscodes(2) = "######" Then
                            sPasscodes(2) = oCrypt.Random(6)
                            mydebug.message("a", "auth.updateuser.Passcode 2 updated")
                        End If

                        ' add a new value for Passcode 1 into position 3
                        If sPasscodes(1) = "######" Then
                            sPasscodes(1) = oCrypt.Random(6)
                            mydebug.message("a", "auth.updateuser.Passcode 3 updated")
                        End If
                    End If
                End If

                ' for multi passcodes insert random numbers to replace those used
                If Left(sLdapPasscodes, 1) = "M" Then
                    If sPasscodes(2) = "######" Then
                        sPasscodes(2) = oCrypt.Random(6)
                        mydebug.message("a", "auth.updateuser.Passcode 2 updated")
                    End If
                    If sPasscodes(1) = "######" Then
                        sPasscodes(1) = oCrypt.Random(6)
                        mydebug.message("a", "auth.updateuser.Passcode 3 updated")
                    End If
                End If

                ' Global variables used for sending multi users a link to authenticate
                sMultiPasscode1 = sPasscodes(3)
                sMultiPasscode2 = sPasscodes(2)
                sMultiPasscode3 = sPasscodes(1)

                Dim bSendMS As Boolean = False
                ' D mode sends a password update only when envm.bMSPasswordUpdate is set.
                If Left(sLdapPasscodes, 1) = "D" And envm.bMSPasswordUpdate = True Then
                    bSendMS = True
                End If
                sNewPasscodes = sendauthcode2(sMobile, bIsNewMSPin, bSendMS)

                ' D mode's passcode section is not rewritten in this branch. The D code changes
                ' above are stored only on the no-send path.
                If Left(sLdapPasscodes, 1) <> "D" Then
                    If sLdapPasscodes.Substring(0, 1) = "R" Then
                        mydebug.message("a", "auth.updateuser.Sending Real Time Passcode")
                        ' R and V records hold the newly sent passcode plus the send time from
                        ' getdatetime(). V also keeps its trailing flag.
                        sNewUserData = "R" & sNewPasscodes & getdatetime()

                    ElseIf sLdapPasscodes.Substring(0, 1) = "V" Then
                        mydebug.message("a", "auth.updateuser.Sending Voice Call Passcode Request")
                        sNewUserData = "V" & sNewPasscodes & getdatetime() & sLdapPasscodes.Substring(18, 1)

                    ElseIf sLdapPasscodes.Substring(0, 1) = "M" Then
                        sNewUserData = "M" & sPasscodes(1) & sPasscodes(2) & sPasscodes(3)
                    Else
                        If env.b3OneTimeCodes = True Then
                            sNewUserData = sPasscodes(1) & sPasscodes(2) & sPasscodes(3)
                        Else
                            ' Outside three-code mode the slots shift left: slot 1 is dropped and
                            ' the new code is appended. Example: "######", "222222", "333333" with
                            ' new "444444" gives "222222333333444444".
                            sNewUserData = sPasscodes(2) & sPasscodes(3) & sNewPasscodes
                        End If
                    End If

                    mydebug.message("a", "auth.updateuser.New LDAP Passcodes set")
                    ' Keeps record characters 1 to 17 (status, PIN, failed count, last login day)
                    ' and replaces only the passcode section.
                    sUserData = Left(sUserData, 17) & sNewUserData
                End If

            End If
        Else
            ' Do not send Passcode
            If sLdapPasscodes.Substring(0, 1) = "M" Then
                ' Without a send, the three slots are joined back together, so masked or replaced
                ' codes are saved. M mode restores its prefix.
                sNewUserData = "M" & sPasscodes(1) & sPasscodes(2) & sPasscodes(3)
            Else
                sNewUserData = sPasscodes(1) & sPasscodes(2) & sPasscodes(3)
            End If
            mydebug.message("a", "auth.updateuser.New LDAP Passcodes set")
            sUserData = Left(sUserData, 17) & sNewUserData
        End If

        mydebug.message("a", "auth.updateuser.envm.iMaxFailedLogin=" & envm.iMaxFailedLogin)
        ' At the failure limit the event is logged and an account-disabled message is prepared
        ' from the template when the user has a mail address. The status character then changes
        ' from "2" to "5", or to "0" for any other status.
        If iFailedAuth >= envm.iMaxFailedLogin Then
            mydebug.message("a", "auth.updateuser.Disable this user")

            log.Add(log.MessageType.Information, sUserIDFQ, "Too Many Failed Authentications User Disabled Client IP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.UserDisabled)

            Dim sEmail As String = CStr(seldap.getoneproperty(sDN, seldap.sLdapMailAttribute))
            Dim sDisabledMessage As String
            If sEmail <> "" Then
                sDisabledMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smsaccountdisabled.txt", sUserID)
                sDisabledMessage = Replace(sDisabledMessage, "$CUSTOMER$", env.sCustomerName)
            End If

            ' disable user if failed authentications exceeds the limit
            If CDbl(sUserData.Substring(0, 1)) = 2 Then
                sUserData = "5" & Mid(sUserData, 2)
            Else
                sUserData = "0" & Mid(sUserData, 2)
            End If

            ' The count is stored as one character, so a limit above 9 is written as 9 to keep the
            ' record layout intact.
            If envm.iMaxFailedLogin > 9 Then   'ST-1196 10+ failed logins for inactive user was causing a Error
                iFailedAuth = 9
            Else
                iFailedAuth = envm.iMaxFailedLogin
            End If
            ' END ST-1196
        End If

        If iFailedAuth > 9 Then iFailedAuth = 9
        mydebug.message("a", "auth.updateuser.Updating Failed Auth Count to " & iFailedAuth)
        sNewUserData = Left(sUserData, 10)
        ' Places the capped count back at character 11, between the first 10 characters and the
        ' rest of the record.
        sUserData = sNewUserData & CStr(iFailedAuth) & Mid(sUserData, 12)

        mydebug.message("a", "auth.updateuser.Updating LDAP")
        If sLdapPasscodes.Substring(0, 1) = "R" Or bUseTwoStepAuthentication = True Or bNextTokenRequied Then
            ' Needs a record of at least 35 characters; a shorter one raises an error and the LDAP
            ' write is skipped.
            sNewUserData = sUserData.Substring(17, 18)
            mydebug.message("a", "auth.updateuser.hashing passcode data with sKey")
            sNewSessionKey = "SE" & oCrypt.HashSha1(sNewUserData & seldap.sKey)
            mydebug.message("a", "auth.updateuser.SessionKey created")
        End If
        ' The record is AES-encrypted with the LDAP key and cut to at most 64 characters before
        ' being stored.
        sNewUserData = aes.EncryptASCII7(sUserData, seldap.sKey)
        sNewUserData = Left(sNewUserData, 64)
        mydebug.message("a", "auth.updateuser.Encryped LDAP data=" & sNewUserData)
        sTemp = seldap.setldap(sNewUserData)
        ' An ERR result from setldap replaces any earlier message. Otherwise "OK" is returned only
        ' when no earlier message was set.
        If Left(sTemp, 3) = "ERR" Then
            msg = sTemp
        ElseIf msg = "" Then
            msg = "OK"
        End If

        updateuser = msg
        Exit Function

' Any runtime error before this point skips the LDAP write and returns "ERR," followed by the
' error description.
e1:
        If Err.Number <> 0 Then
            ' log error message and return the error
            mydebug.message("a", "auth.updateuser.---------- WARNING ERROR " & Err.Description)
            updateuser = "ERR," & Err.Description
            Exit Function
        End If

    End Function

End Class
