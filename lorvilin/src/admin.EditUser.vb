' Updates one directory user's passcode account from an administrator's edit request held in the
' admin class's fields, and writes the result back to LDAP. edituser checks the request, then
' either starts a record for a new user or decrypts the stored one, compares old and new settings
' to write audit entries, move the user between the ICE and non-ICE counts, and decide whether
' passcodes must be cleared and sent again. It then rebuilds a fixed-position user data string
' (state digit, admin/offline digit, eight-character PIN, failed count, send-mode letter,
' five-character last-auth value, passcode data), encrypts it with seldap.sKey and stores it in
' seldap.sLdapAttribute. The hidden mobile, temp-user dates and Yubikey serial go into numbered
' slots of seldap.sLdapAttribute2. The class fields are both input and output: Mode, Enabled,
' sPin, sMobile, sPasscode and others are rewritten during the call so the caller can redisplay
' them, and the returned string begins with OK on success.
Option Explicit On

Imports System.IO
Imports System.Web
Imports System.Text
Imports System.DirectoryServices


Partial Public Class admin


    ''' <summary>
    ''' Returns a status string and works entirely through the class's fields; a non-OK result from
    ''' Init is returned as it is, and on a non-primary domain the directory and environment
    ''' settings are switched before any LDAP read. An early error return can follow directory
    ''' writes already made in this call, such as a new mobile number or email address, and can
    ''' leave fields partly changed.
    ''' </summary>
    Public Function edituser() As String


        ' Any runtime error jumps to ErrorHandler at the end, which logs it and resumes at the
        ' following statement. A failing step, such as converting a mobile number that is not
        ' numeric, therefore does not stop the edit.
        On Error GoTo ErrorHandler

        ' sReturn takes each helper's status: the count helpers are compared with "OK", and seldap
        ' calls are checked for a leading "ERR,".
        Dim sReturn As String
        Dim sEncryptedUserData As String
        Dim sUserData As String
        Dim sExistingData As String
        Dim sExistingEmail As String
        Dim sExistingMobile As String
        Dim sExistingPasscode As String
        Dim sOldUserData As String
        Dim lLastAuth As Long
        Dim bUserCreatePin As Boolean
        ' Set when the user becomes newly enabled: a new enabled user, ICE to enabled, or any
        ' disabled state to a state that is not disabled. It later resets the last-auth value to
        ' "#####" and stamps today's day number as the enable day.
        Dim bIceEnableUser As Boolean
        Dim sNewUserIDFQ As String
        Dim sTmpCodeTime As String
        Dim sNumDays As String
        Dim sNewMode As String
        Dim sNewPasscode As String
        Dim sStreamWriter As String
        Dim sTokenReturn As String
        Dim sTemplatePath As String
        Dim sTemplate As String
        Dim bOK As Boolean
        Dim sDayCodeText As String
        Dim bWeekendDayCodes As Boolean
        Dim sSoftTokenEnrolURLText As String
        ' Keeps the send mode as requested, because enrolment forces SendMode to EMAIL further
        ' down and the requested value is put back before the send-mode letter is written.
        Dim sNewSendMode As eSendMode
        Dim sOptions2 As String
        Dim sCropPasscodes As String
        Dim nowDate As DateTime
        Dim baseDate As DateTime
        Dim baseDiff As Int64
        Dim sEndTime As String
        Dim sTempUserDate As String
        Dim sEnableDate As String
        Dim sAccessPasword As String
        Dim sStartTime As String
        Dim sStartDate As String
        Dim iTempUserStart As Int64
        Dim iTempUserEnd As Int64
        Dim iChar As Int16
        Dim iPad As Int16
        Dim iDayMode As Int16
        ' These three flags mean the submitted value is not just a row of asterisks. False means
        ' the form posted back the masked value, so the stored value must be kept.
        Dim bPasswordOK As Boolean
        Dim bTmpPasswordOK As Boolean
        Dim bPinOK As Boolean
        Dim sNewModeText As String
        Dim sNow As String = ">>################## edituser Called #####################"
        mydebug.message("a", sNow, "")

        sNewUserIDFQ = ""
        bIceEnableUser = False

        ' Init runs on first use only; a failed Init ends the edit with Init's own message.
        If bInitOK = False Then 'run init
            mydebug.message("a", "edituser.init has not run yet, calling it", "")
            sReturn = Init()
            If sReturn <> "OK" Then
                Return sReturn
            End If
        End If

        ' Default result. Later branches either replace it with more specific success text or
        ' return early with an error.
        edituser = "OK"

        ' For a domain other than 1, seldap is pointed at the remote directory before envm
        ' switches its settings, so every later LDAP call and configuration lookup uses that
        ' domain; a failed remote setup ends the edit.
        If sDomainNumber <> "" Or sDomainNumber <> "1" Then
            seldap.sDomainNumber = sDomainNumber
            If sDomainNumber <> "1" Then
                If seldap.remoteldap(sDomainNumber) = False Then
                    edituser = "ERR,Multi Domain Setup Error, Check Log File For Details"
                    Return edituser
                End If
            End If

            envm.SwitchDomain(sDomainNumber)
        End If

        seldap.sInstallDir = sInstallDir

        ' Nothing values become empty strings so that the Length checks below cannot fail on a
        ' missing password or PIN.
        If sPassword = Nothing Then
            sPassword = ""
        End If

        If sTmpPassword = Nothing Then
            sTmpPassword = ""
        End If

        If sPin = Nothing Then
            sPin = ""
        End If

        ' In passcode-only LDAP mode no PIN is used, so iPinLength zeros stand in for it. With
        ' iPinLength 4 the PIN becomes "0000", which passes the PIN length check below.
        If seldap.bLdapPasscodeOnly = True Then
            sPin = ""
            For iChar = 1 To envm.iPinLength
                sPin = sPin & "0"
            Next
        End If

        If bResend = True Then
        End If

        ' An empty PIN becomes the "User Create" sentinel. Later it leaves the stored PIN as '#'
        ' padding and forces a resend.
        If sPin.Length = 0 Then
            sPin = "User Create"
        End If

        sPINStars = ""

        ' A mask of the same length detects a PIN that was shown as asterisks and posted back
        ' unchanged: "1234" gives "****" and counts as entered, while "****" sets bPinOK to False.
        ' "User Create" never equals its own mask, so it always counts as entered.
        For iChar = 1 To sPin.Length
            sPINStars = sPINStars & "*"
        Next

        mydebug.message("a", "edituser.sPINStars=" & sPINStars, "")

        If sPin = sPINStars Then
            bPinOK = False
        Else
            bPinOK = True
        End If

        ' The static password gets the same mask test, but only in STATICPW mode and only when
        ' something was entered; in every other case it is treated as entered.
        If Mode = eMode.STATICPW And sPassword.Length > 0 Then
            sPWStars = ""
            For iChar = 1 To sPassword.Length
                sPWStars = sPWStars & "*"
            Next

            If sPassword = sPWStars Then
                bPasswordOK = False
            Else
                bPasswordOK = True
            End If
        Else
            bPasswordOK = True
        End If

        ' The temporary password gets the same test in TemporaryPassword mode. sPWStars is shared
        ' with the static test and is rebuilt later from the stored record.
        If Mode = eMode.TemporaryPassword And sTmpPassword.Length > 0 Then
            sPWStars = ""
            For iChar = 1 To sTmpPassword.Length
                sPWStars = sPWStars & "*"
            Next

            If sTmpPassword = sPWStars Then
                bTmpPasswordOK = False
            Else
                bTmpPasswordOK = True
            End If
        Else
            bTmpPasswordOK = True
        End If

        ' Readable mode name for debug output and for the "Switched From ... To ..." audit
        ' messages. A Mode value outside these cases leaves it empty.
        sNewModeText = ""
        Select Case Mode
            Case eMode.DAYCODE
                sNewModeText = "Day Code"
            Case eMode.ONETIME
                sNewModeText = "One Time Code"
            Case eMode.THREECODES
                sNewModeText = "Three One Time Codes"
            Case eMode.STATICPW
                sNewModeText = "Static Code"
            Case eMode.TemporaryPassword
                sNewModeText = "Tmp Code"
            Case eMode.REALTIME
                sNewModeText = "Real Time Code"
            Case eMode.SOFTTOKEN
                sNewModeText = "Soft Token"
            Case eMode.VOICECALL
                sNewModeText = "Voice Call"
            Case eMode.NONE
                sNewModeText = "None"
        End Select

        ' Request values are logged before anything is changed; passwords, PINs and resync codes
        ' are written as (hidden).
        mydebug.message("a", "edituser.DN=" & DistinguishedName, "")
        mydebug.message("a", "edituser.Enabled=" & Enabled.ToString, "")
        mydebug.message("a", "edituser.Temp User=" & bTempUser, "")
        mydebug.message("a", "edituser.TempUser Days=" & iTempUserDays, "")
        mydebug.message("a", "edituser.TempUser Start Date=" & dTempUserStartDate.ToString, "")
        mydebug.message("a", "edituser.TempUser End Date=" & dTempUserEndDate.ToString, "")
        mydebug.message("a", "edituser.UnManage=" & bUnManage, "")
        mydebug.message("a", "edituser.Admin=" & Admin.ToString, "")
        mydebug.message("a", "edituser.Offline=" & bOffline, "")
        mydebug.message("a", "edituser.Pin=(hidden)", "")
        mydebug.message("a", "edituser.Pin isn't all stars=" & bPinOK, "")
        mydebug.message("a", "edituser.Mobile=" & sMobile, "")
        mydebug.message("a", "edituser.Hidden Mobile=" & bHiddenMobile, "")
        mydebug.message("a", "edituser.resend=" & bResend, "")
        mydebug.message("a", "edituser.failedreset=" & bFailedReset, "")
        mydebug.message("a", "edituser.Mode=" & sNewModeText.ToString, "")
        mydebug.message("a", "edituser.Static Password isn't all stars=" & bPasswordOK, "")
        mydebug.message("a", "edituser.Static Password=(hidden)", "")
        mydebug.message("a", "edituser.Tmp Password isn't all stars=" & bTmpPasswordOK, "")
        mydebug.message("a", "edituser.Tmp Password=(hidden)", "")
        mydebug.message("a", "edituser.Tmp Days=" & iTmpDays, "")
        mydebug.message("a", "edituser.Tmp NotLost=" & bTmpNotLost, "")
        mydebug.message("a", "edituser.DayCode Number Of Days=" & iNumDays, "")
        mydebug.message("a", "edituser.Weekend=" & bWeekend, "")
        mydebug.message("a", "edituser.Send Mode=" & SendMode.ToString, "")
        mydebug.message("a", "edituser.Email=" & sEmail, "")
        mydebug.message("a", "edituser.Helpdesk Enrol=" & bHelpdesk_Enrol, "")
        mydebug.message("a", "edituser.Mobile Number Enrol=" & bMobile_Enrol, "")
        mydebug.message("a", "edituser.Soft Token Enrol=" & bSoftToken_Enrol, "")
        mydebug.message("a", "edituser.Domain Number=" & sDomainNumber, "")
        mydebug.message("a", "edituser.HelpDesk Group=" & sHelpDeskGroup, "")
        mydebug.message("a", "edituser.Simple SMS Message=" & bSimpleSMS, "")
        mydebug.message("a", "edituser.SoftToken Enrol URL=(hidden)", "")
        mydebug.message("a", "edituser.SoftToken ReSync=" & bResyncToken, "")
        mydebug.message("a", "edituser.SoftToken ReSync Code1=(hidden)", "")
        mydebug.message("a", "edituser.SoftToken ReSync Code2=(hidden)", "")
        mydebug.message("a", "edituser.Voice Call Enrol=" & bVoiceCall_Enrol, "")
        mydebug.message("a", "edituser.Voice Call Hash Only=" & bVoiceCall_HashOnly, "")
        mydebug.message("a", "edituser.bCalledByGroupDeploy=" & bCalledByGroupDeploy, "")

        sNewSendMode = SendMode

        ' From here on an empty domain number means domain 1, both for the fully qualified ID and
        ' for later lookups.
        If sDomainNumber = "" Then sDomainNumber = "1"

        ' The user ID is read from the directory entry, not taken from the request. The
        ' user@domain form is used in the audit messages, while the plain ID is used for the soft
        ' token seed and the mail template.
        sUserID = seldap.getoneproperty(DistinguishedName, seldap.sLdapUserIDAttribute)
        mydebug.message("a", "edituser.UserID=" & sUserID, "")
        sNewUserIDFQ = sUserID & "@" & seldap.getdomainname(sDomainNumber)
        mydebug.message("a", "edituser.UserIDFQ=" & sNewUserIDFQ, "")

        ' The directory account configured as seldap.sLdapAdminUser is refused before anything is
        ' written.
        If DistinguishedName = seldap.sLdapAdminUser Then
            'can not set this up, it causes lots of issues
            mydebug.message("a", "The LorviLin LDAP Admin Account can not be used for authentication", "")
            Return "ERROR, The LorviLin LDAP Admin Account can not be used for authentication"
        End If

        If Admin = eAdmin.HELPDESK Then
            seldap.getgroup()
            sHelpDeskGroup = seldap.sGroup
        End If

        ' "User Enrol" in the mobile field is a request sentinel. It turns on one enrol flag
        ' chosen by the mode (voice call, soft token, otherwise mobile) and is then cleared, so it
        ' is never stored as a number.
        If sMobile = ("User Enrol") Then 'need to send enrol sms
            If Mode = eMode.VOICECALL Then
                bVoiceCall_Enrol = True
            Else
                If Mode = eMode.SOFTTOKEN Then
                    bSoftToken_Enrol = True
                Else
                    bMobile_Enrol = True
                End If
            End If
            sMobile = ""
        End If

        'both cant be on
        If bVoiceCall_Enrol = True Then
            ' Enrol kinds rank voice call, soft token, mobile, helpdesk. The highest one that is
            ' set switches off those below it, so at most one survives.
            bMobile_Enrol = False
            bHelpdesk_Enrol = False
            bSoftToken_Enrol = False
        Else
            If bSoftToken_Enrol = True Then
                bMobile_Enrol = False
                bHelpdesk_Enrol = False
            Else
                If bMobile_Enrol = True Then
                    bHelpdesk_Enrol = False
                End If
            End If
        End If

        If bCalledByEnrol Then 'already enrolled so turn off enrol
            bVoiceCall_Enrol = False
            bMobile_Enrol = False
            bHelpdesk_Enrol = False
            bSoftToken_Enrol = False
        End If

        ' Mode NONE is shown as "Yubikey Only" and sends no codes, so every enrol request is
        ' dropped.
        If Mode = eMode.NONE Then
            bVoiceCall_Enrol = False
            bMobile_Enrol = False
            bHelpdesk_Enrol = False
            bSoftToken_Enrol = False
        End If

        mydebug.message("a", "bVoiceCall_Enrol=" & bVoiceCall_Enrol, "")
        mydebug.message("a", "bSoftToken_Enrol=" & bSoftToken_Enrol, "")
        mydebug.message("a", "bMobile_Enrol=" & bMobile_Enrol, "")
        mydebug.message("a", "bHelpdesk_Enrol=" & bHelpdesk_Enrol, "")

        ' A temporary code cannot be set while a mobile enrolment is pending. This check must come
        ' before mobile enrolment rewrites Mode to ONETIME a few steps below.
        If Mode = eMode.TemporaryPassword And bMobile_Enrol = True Then
            Return "ERROR, User Must Enrol a Mobile Number Before Setting Tmp Code"
        End If

        ' The configured maximum is checked for every mode. In TemporaryPassword mode the value is
        ' checked again against 1-99.
        If iTmpDays > envm.iTmpCodeMaxDays Then
            Return "ERROR, Tmp Days Must Not Be Larger That " & envm.iTmpCodeMaxDays
        End If

        ' Mobile enrolment needs a code that can be sent, so any mode except STATICPW becomes
        ' ONETIME.
        If bMobile_Enrol = True And Not Mode = eMode.STATICPW Then
            Mode = eMode.ONETIME
        End If

        'unmanage user
        If bUnManage = True Then
            ' Unmanaging backs up the stored attributes, lowers the matching user count, deletes
            ' the attributes and resets the fields to defaults. It returns before any of the
            ' checks that follow it.
            mydebug.message("a", "Unmanaging This User", "")
            sExistingData = seldap.getoneproperty(DistinguishedName, seldap.sLdapAttribute)
            ' seldap getters report failure with a result starting "ERR,", and that text becomes
            ' the method's result.
            If Left(sExistingData, 4) = "ERR," Then
                mydebug.message("a", "edituser.Error returned " & sExistingData, "")
                Return sExistingData
            End If

            If sExistingData <> "" Then

                ' The backup is an LDIF modify record: a dn line, a changetype line and a replace
                ' block holding the encrypted value. When the secondary attribute is separate, a
                ' second replace block lists each of its values. Each block ends with a "-" line.
                sStreamWriter = "dn: " & DistinguishedName & vbNewLine & "changetype: modify" & vbNewLine & "replace: " & seldap.sLdapAttribute & vbNewLine
                sStreamWriter = sStreamWriter & seldap.sLdapAttribute & ": " & sExistingData & vbNewLine & "-" & vbNewLine

                If seldap.sLdapAttribute2 <> seldap.sLdapAttribute Then
                    sStreamWriter = sStreamWriter & "replace: " & seldap.sLdapAttribute2 & vbNewLine
                    ' Loads every value of the secondary attribute into seldap.sReturnAll, which
                    ' the loop then writes out.
                    seldap.getonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 1, False)
                    For Each owner As String In seldap.sReturnAll
                        sStreamWriter = sStreamWriter & seldap.sLdapAttribute2 & ": " & owner & vbNewLine
                    Next
                    sStreamWriter = sStreamWriter & "-" & vbNewLine
                End If
                mydebug.message("a", "edituser.updating backup with the following:" & vbNewLine & sStreamWriter, "")

                ' Backups go to a BACKUP folder under the data directory, created on first use.
                If Directory.Exists(AppSettings.sDirData + "\BACKUP") = False Then
                    Directory.CreateDirectory(AppSettings.sDirData + "\BACKUP")
                End If

                Dim encoding1 As Encoding = Encoding.Unicode
                Dim objStreamFile As StreamWriter
                ' There is one file per day, named day_month abbreviation_year.ldf, opened for
                ' append and written as UTF-16. Backups of several users unmanaged on the same day
                ' collect in one file.
                objStreamFile = New StreamWriter(AppSettings.sDirData & "\BACKUP\" & Now.Day & "_" & Now.ToString("MMM") & "_" & Now.Year & ".ldf", True, encoding1)
                objStreamFile.Write(sStreamWriter + vbNewLine)
                objStreamFile.Close()


                ' The record is decrypted only to read its state digit. Digits 2 (ICE) and 5
                ' (disabled after ICE) lower the ICE count by one; every other digit lowers the
                ' non-ICE count.
                sUserData = _aesCipher.DecryptASCII7(sExistingData, seldap.sKey)
                mydebug.message("a", "edituser.Decrypted LDAP User Data=(hidden)", "")

                If sUserData.Substring(0, 1) = "2" Or sUserData.Substring(0, 1) = "5" Then
                    sReturn = iceusercount(-1)
                    If sReturn <> "OK" Then
                        mydebug.message("a", "edituser.iceusercount returned " & sReturn, "")
                        Return sReturn
                    End If
                Else
                    sReturn = noniceusercount(-1)
                    If sReturn <> "OK" Then
                        mydebug.message("a", "edituser.noniceusercount returned " & sReturn, "")
                        Return sReturn
                    End If
                End If

            End If

            ' Email and mobile are read back before deletion so the form still shows them after
            ' unmanaging.
            sEmail = CStr(seldap.getoneproperty(DistinguishedName, seldap.sLdapMailAttribute))
            sMobile = CStr(seldap.getoneproperty(DistinguishedName, seldap.sLdapMobileAttribute))
            ' The attributes are deleted even when no record was stored, so leftover secondary
            ' data is removed as well.
            seldap.deloneproperty(DistinguishedName, seldap.sLdapAttribute)
            If seldap.sLdapAttribute2 <> seldap.sLdapAttribute Then
                seldap.deloneproperty(DistinguishedName, seldap.sLdapAttribute2)
            End If
            log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " No Longer Managed", AuditLog.AlertType.None)
            ' The fields go back to defaults so the caller redisplays an unmanaged user: disabled,
            ' no admin, ONETIME codes sent by mobile, no offline access and no PIN or passwords.
            Enabled = eEnabled.DISABLED
            Admin = eAdmin.NONE
            Mode = eMode.ONETIME
            SendMode = eSendMode.MOBILE
            bOffline = False
            sPin = ""
            bPinOK = False
            sPassword = ""
            sTmpPassword = ""
            sPINStars = ""
            sPWStars = ""

            ' A hidden number was kept only in the secondary attribute that was just deleted, so
            ' it is not shown any more.
            If bHiddenMobile = True Then
                sMobile = ""
            End If


            ' The hidden-mobile flag goes back to the configured default for newly enrolled
            ' numbers.
            bHiddenMobile = envm.bEnrolMobilePrivate

            Return "OK User Un-Managed"
        End If
        'unmanage user end

        If iTmpDays < 10 Then
            ' Day counts are written as two digits for the passcode layouts: 7 becomes "07" and 14
            ' stays "14". In TemporaryPassword mode iTmpDays is limited to 1-99, so its count
            ' always fits.
            sTmpCodeTime = "0" & iTmpDays
        Else
            sTmpCodeTime = iTmpDays
        End If

        If iNumDays < 10 Then
            sNumDays = "0" & iNumDays
        Else
            sNumDays = iNumDays
        End If

        ' Each mode must be enabled in the token-type configuration. These checks come after the
        ' unmanage block, so unmanaging works whatever mode is requested.
        If Mode = eMode.THREECODES And envm.bOneTimeThreeCodesAllowed = False Then
            Return "ERROR, One Time Codes With Three Codes Are Not Enabled in Config Token Types"
        End If


        If Mode = eMode.DAYCODE And envm.bDayCodeAllowed = False Then
            Return "ERROR, Day Codes Are Not Enabled in Config Token Types"
        End If

        If Mode = eMode.ONETIME And envm.bOneTimePreLoadAllowed = False Then
            Return "ERROR, One Time Pre Loaded Codes Are Not Enabled in Config Token Types"
        End If

        If Mode = eMode.REALTIME And envm.bRealTimeCodes = False Then
            Return "ERROR, Real Time Codes Are Not Enabled in Config Token Types"
        End If

        If Mode = eMode.SOFTTOKEN And envm.bSoftTokenAllowed = False Then
            Return "ERROR, Soft Tokens Are Not Enabled in Config Token Types"
        End If

        If Mode = eMode.VOICECALL And envm.bVoiceCallAllowed = False Then
            Return "ERROR, Voice Call is Not Enabled in Config Token Types"
        End If


        If sEmail <> "" Then
            ' Only the presence of '@' is checked.
            If InStr(sEmail, "@") = 0 Then
                Return "ERROR, Email Address Must Include @"
            End If
        End If

        ' Resync works on stored soft token data and needs two consecutive codes from the device.
        If bResyncToken = True And Mode <> eMode.SOFTTOKEN Then
            Return "ERROR, ReSync Requires a Soft Token"
        End If

        If bResyncToken = True Then
            If sResyncCode1 = "" Or sResyncCode2 = "" Then
                Return "ERROR, ReSync Requires Two Consecutive Passcodes Entering"
            End If
        End If

        ' Voice call needs the mobile send mode.
        If Mode = eMode.VOICECALL And SendMode = eSendMode.EMAIL Then
            Return "ERROR, Voice Call can not use send code to email change to mobile"
        End If

        ' Days outside 1-99 reset iTmpDays to 1 and clear the mask before returning, so the form
        ' shows a valid value again. The message quotes the configured maximum.
        If (Mode = eMode.TemporaryPassword And iTmpDays < 1) = True Or (Mode = eMode.TemporaryPassword And iTmpDays > 99) = True Then
            mydebug.message("a", "edituser.Days must be 1-99, sending error", "")
            sPWStars = ""
            iTmpDays = 1
            Return "ERROR, Temp Code Days must be 1-" & envm.iTmpCodeMaxDays
        End If

        ' The PIN source decides the rules. With WINDOWS a static code must be exactly 6
        ' characters; with any other source up to 14 are allowed, and STATICPW needs at least one.
        ' With 14 characters the static layout "PW" plus code is 16 long and still gets '#'
        ' padding, and the temporary layout "T", two day digits, code and '#' fills exactly 18.
        If bPasswordOK = True Then
            If envm.sPinSource = "WINDOWS" Then
                If Mode = eMode.STATICPW Then
                    If sPassword.Length <> 6 Then
                        mydebug.message("a", "edituser.Error, Passcode Length must be 6", "")
                        sPWStars = ""
                        Return "Static Passcode Must Be 6 Long"
                    End If
                End If
            Else
                If sPassword.Length > 14 Then
                    mydebug.message("a", "edituser.Error, Max Passcode Length 14", "")
                    sPWStars = ""
                    Return "Maximum Static Code Length 14"
                End If

                If sPassword.Length = 0 And Mode = eMode.STATICPW Then
                    mydebug.message("a", "edituser.Error, Static Passcode Length 0", "")
                    sPWStars = ""
                    Return "ERROR, Static Code Must Exist"
                End If
            End If
        End If

        If bTmpPasswordOK = True Then
            If envm.sPinSource = "WINDOWS" Then
                If Mode = eMode.TemporaryPassword Then
                    If sTmpPassword.Length <> 6 Then
                        mydebug.message("a", "edituser.Error, Tmp Passcode Length must be 6", "")
                        Return "Tmp Passcode Must Be 6 Long"
                    End If
                End If
            Else
                If sTmpPassword.Length > 14 Then
                    mydebug.message("a", "edituser.Error, Max Tmp Passcode Length 14", "")
                    Return "Max Tmp Passcode Length 14"
                End If

                If sTmpPassword.Length = 0 And Mode = eMode.TemporaryPassword Then
                    mydebug.message("a", "edituser.Error, Tmp Passcode Length 0", "")
                    sPWStars = ""
                    Return "Tmp Passcode Must Exist"
                End If
            End If
        End If

        ' "User Create" and an empty PIN are exempt; any other entered PIN must be exactly
        ' iPinLength characters long.
        If bPinOK = True Then
            If Not sPin.Length = envm.iPinLength _
                And Not sPin = "User Create" _
                And Not sPin = "" Then
                mydebug.message("a", "edituser.Error, PIN Length incorrect", "")
                Return "ERROR, PIN Length must be " & envm.iPinLength

            End If
        End If

        If Mode = eMode.DAYCODE Then
            ' sDayCodeMax is a configuration string, converted to a number for the comparison.
            If iNumDays < 1 Or iNumDays > CDbl(envm.sDayCodeMax) Then
                mydebug.message("a", "edituser.Error, Number Of Days Must be between 1 and " & envm.sDayCodeMax, "")
                Return "ERROR, Number Of days must be between 1 and " & envm.sDayCodeMax
            End If
        End If

        ' Zero days is allowed. Without an explicit start date the end day becomes today's day
        ' number plus the days plus one.
        If (bTempUser = True And iTempUserDays < 0) Or (bTempUser = True And iTempUserDays > 999) Then
            mydebug.message("a", "edituser.Temp User Days must be 0-999, sending error", "")
            Return "ERROR, Temp User Days must be 0-999"
        End If

        If bMobile_Enrol = False And bVoiceCall_Enrol = False Then
            ' A hidden number is cleaned with the configured country code and cleanup rules before
            ' it is compared or stored, because the hidden form is later converted to a 64-bit
            ' integer. If cleanup fails, its message becomes the result.
            If sMobile <> "" And bHiddenMobile = True Then
                Dim sNumber As String = ""
                Dim sMessage As String = ""

                'process mobile number
                bOK = mobilenumber.cleanupnumber(sMobile, sNumber, sMessage, AppSettings.sCountryCode, envm.iMobileNumberMinLength, envm.sMobileNumberRemoveBetween1, envm.sMobileNumberRemoveBetween2, envm.sMobileNumberRemoveChar, envm.sMobileNumberRemoveLeadingNumbers, envm.sMobileNumberReplaceLeadingNumber, envm.sMobileNumberTooShortCountryCode1, envm.iMobileNumberTooShortCCLength1)
                If bOK = False Then
                    edituser = sMessage
                    mydebug.message("a", "edituser." & sMessage, "")
                    Return edituser
                End If

                sMobile = sNumber
            End If
        End If

        ' Slot 17 of the secondary attribute holds the Yubikey serial. It is read here for the
        ' NONE-mode check and read again after the record is saved.
        seldap.getonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 17, True)
        sYubikeySerialNumber = seldap.LDAPValue

        'check yubi option for none type
        If Mode = eMode.NONE Then
            ' Yubikey-only mode needs a key that is either already stored or being enrolled in
            ' this request.
            If sYubikeySerialNumber = "" Then
                If sYubikeyEnrol = "" Then
                    mydebug.message("a", "edituser.Error, None token type must have a yubikey selected", "")
                    Return "ERROR, None token type must have a yubikey selected"
                End If
            End If
        End If

        sExistingPasscode = ""

        mydebug.message("a", "edituser.Getting Encrypted User Data", "")

        ' The encrypted record in the primary attribute decides the branch: an empty value means a
        ' new user.
        sExistingData = seldap.getoneproperty(DistinguishedName, seldap.sLdapAttribute)
        If Left(sExistingData, 4) = "ERR," Then
            mydebug.message("a", "edituser.Error returned " & sExistingData, "")
            Return sExistingData
        End If

' Re-entry point for an existing record whose decrypted state digit is invalid. sExistingData is
' emptied before the jump, so it lands in the new-user branch.
loop1:

        If sExistingData = "" Then

            mydebug.message("a", "edituser.This is a new User", "")

            ' A new user cannot start straight away with a soft token, or with a voice call and no
            ' number. Such users are enrolled first and get ONETIME as their working mode.
            If Mode = eMode.SOFTTOKEN Then
                bSoftToken_Enrol = True
                Mode = eMode.ONETIME
            End If

            If Mode = eMode.VOICECALL Then
                If sMobile = "" Or sMobile = "DELETE" Then
                    bVoiceCall_Enrol = True
                    Mode = eMode.ONETIME
                End If
            End If
            mydebug.message("a", "edituser.bVoiceCall_Enrol=" & bVoiceCall_Enrol, "")

            ' A new record starts with 18 '#' characters of empty passcode data, a last-auth value
            ' of "#####", a failed count of zero and a pending resend.
            sPasscode = "##################"
            sDate = "#####"
            bResend = True
            mydebug.message("a", "edituser.Passcode data=" & sPasscode, "")

            sFailed = "0"

            If Enabled = eEnabled.ENABLED Then
                bIceEnableUser = True
            End If

            ' And binds tighter than Or. With the LORVILIN source a new user needs a PIN or "User
            ' Create".
            If bPinOK = False And envm.sPinSource = "LORVILIN" Or sPin = "" And envm.sPinSource = "LORVILIN" Then 'need to enrol so return value requried
                mydebug.message("a", "edituser.No PIN entered, this is required for new user activation", "")
                Return "Pin or User Create Pin Required"
            End If

            ' The PIN entered for a new user becomes the stored PIN, which starts the Windows
            ' password when MS password updates are on.
            sStoredPin = sPin

            sPINStars = ""

            ' "User Create" gets no stars, so the form shows an empty PIN mask.
            If sPin <> "User Create" Then
                For iChar = 1 To sPin.Length
                    sPINStars = sPINStars & "*"
                Next
            End If

            ' "DELETE" is the request value for removing a number. For a new user it simply means
            ' no number is written.
            If sMobile <> "" And sMobile <> "DELETE" Then
                ' A hidden number is never put in the visible mobile attribute; it goes,
                ' encrypted, into slot 2 of the secondary attribute. A visible number goes to the
                ' mobile attribute, and slot 2 is emptied.
                If bHiddenMobile = True Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Mobile Number (Hidden) Set To " & sMobile, AuditLog.AlertType.None)
                    ' CLng converts the cleaned number, and BitConverter gives its eight bytes in
                    ' the machine's byte order, which are then encrypted with seldap.sKey.
                    Dim lMobile As System.Int64 = CLng(sMobile)
                    Dim bytes() As Byte = BitConverter.GetBytes(lMobile)
                    Dim sEncryptedMobile As String = _aesCipher.EncryptASCII7BinIn(bytes, seldap.sKey)
                    mydebug.message("a", "edituser.Encrypted mobile data=" & sEncryptedMobile, "")
                    sReturn = seldap.setonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 2, sEncryptedMobile, False)
                Else
                    sReturn = seldap.setoneproperty(DistinguishedName, seldap.sLdapMobileAttribute, sMobile)
                    sReturn = seldap.setonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 2, "", False)
                End If

                If Left(sReturn, 4) = "ERR," Then
                    mydebug.message("a", "edituser.Error returned " & sReturn, "")
                    Return sReturn
                End If

            End If

            mydebug.message("a", "edituser.checking if email has changed", "")

            ' Email, first name and last name are written only when they differ from the
            ' directory, and each change is audited. The same checks run again for existing users.
            If sEmail <> "" Then

                sExistingEmail = seldap.getoneproperty(DistinguishedName, seldap.sLdapMailAttribute)
                If Left(sExistingEmail, 4) = "ERR," Then
                    mydebug.message("a", "edituser.Error returned " & sExistingEmail, "")
                    Return sExistingEmail
                End If

                If sEmail <> sExistingEmail Then
                    mydebug.message("a", "edituser.email address changed to " & sEmail, "")

                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Email Address Set To " & sEmail, AuditLog.AlertType.None)

                    sReturn = seldap.setoneproperty(DistinguishedName, seldap.sLdapMailAttribute, sEmail)
                    If Left(sReturn, 4) = "ERR," Then
                        mydebug.message("a", "edituser.Error returned " & sReturn, "")
                        Return sReturn
                    End If
                Else
                    mydebug.message("a", "edituser.No change found", "")
                End If
            Else
                mydebug.message("a", "edituser.No email address set", "")
            End If

            mydebug.message("a", "edituser.checking if first name has changed", "")

            If sFirstName <> "" Then
                ' givenName and sn are the standard LDAP attributes for first name and surname.
                Dim sExistingFirstName As String = seldap.getoneproperty(DistinguishedName, "givenName")
                If Left(sExistingFirstName, 4) = "ERR," Then
                    mydebug.message("a", "edituser.Error returned " & sExistingFirstName, "")
                    Return sExistingFirstName
                End If

                If sFirstName <> sExistingFirstName Then
                    mydebug.message("a", "edituser.first name changed to " & sFirstName, "")

                    ' On Active Directory the name is not changed; the request only sets sWarning.
                    If seldap.sLdapType = "AD" Then
                        sWarning = "Warning sFirstName can not be changed on LDAP type AD"
                    Else
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " First Name Set To " & sFirstName, AuditLog.AlertType.None)
                        sReturn = seldap.setoneproperty(DistinguishedName, "givenName", sFirstName)
                        If Left(sReturn, 4) = "ERR," Then
                            mydebug.message("a", "edituser.Error returned " & sReturn, "")
                            Return sReturn
                        End If
                    End If

                Else
                    mydebug.message("a", "edituser.No change found", "")
                End If
            Else
                mydebug.message("a", "edituser.No first name set", "")
            End If

            mydebug.message("a", "edituser.checking if last name has changed", "")

            If sLastName <> "" Then
                Dim sExistingLastName As String = seldap.getoneproperty(DistinguishedName, "sn")
                If Left(sExistingLastName, 4) = "ERR," Then
                    mydebug.message("a", "edituser.Error returned " & sExistingLastName, "")
                    Return sExistingLastName
                End If

                If sLastName <> sExistingLastName Then
                    mydebug.message("a", "edituser.last name changed to " & sLastName, "")

                    If seldap.sLdapType = "AD" Then
                        sWarning = "Warning sLastName can not be changed on LDAP type AD"
                    Else
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Last Name Set To " & sLastName, AuditLog.AlertType.None)
                        sReturn = seldap.setoneproperty(DistinguishedName, "sn", sLastName)
                        If Left(sReturn, 4) = "ERR," Then
                            mydebug.message("a", "edituser.Error returned " & sReturn, "")
                            Return sReturn
                        End If
                    End If
                Else
                    mydebug.message("a", "edituser.No change found", "")
                End If
            Else
                mydebug.message("a", "edituser.No last name set", "")
            End If

            ' A new user adds one to the ICE or non-ICE count, chosen by the requested state.
            ' Unmanaging later subtracts from the count chosen by the stored state digit.
            If Enabled = eEnabled.ICE Then
                sReturn = iceusercount(1)
                If sReturn <> "OK" Then
                    mydebug.message("a", "edituser.iceusercount returned " & sReturn, "")
                    Return sReturn
                End If
            Else
                sReturn = noniceusercount(1)
                If sReturn <> "OK" Then
                    mydebug.message("a", "edituser.iceusercount returned " & sReturn, "")
                    Return sReturn
                End If
            End If

            log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Created", AuditLog.AlertType.None)


            mydebug.message("a", "edituser.Mode=" & Mode.ToString, "")

            'force a resend unless static or realtime mode
            If Mode = eMode.REALTIME Or Mode = eMode.TemporaryPassword Or Mode = eMode.STATICPW Or Mode = eMode.VOICECALL Then
                ' TemporaryPassword and VOICECALL are excluded as well. These four modes reject a
                ' pending resend later on, so leaving it set would fail the new user's creation.
                mydebug.message("a", "edituser.setting bResend to False", "")
                bResend = False
            End If

            ' get helpdesk enrol
            If Mode = eMode.STATICPW Then
            Else
                ' Helpdesk self-enrolment is offered to a new user only outside STATICPW, ICE and
                ' NONE. It follows the helpdesk setting and is forced on when password support and
                ' secret questions are both enabled.
                If Enabled = eEnabled.ICE Then
                Else
                    If Mode = eMode.NONE Then
                    Else
                        bHelpdesk_Enrol = envm.bHelpdesk_Enabled
                        If envm.bPassword_Enabled = True And envm.bUse_Secret_Questions = True Then
                            bHelpdesk_Enrol = True
                        End If
                    End If
                End If
            End If

            mydebug.message("a", "edituser.End of new user settings bResend=" & bResend, "")

            'end of new user stuff
        Else
            mydebug.message("a", "edituser.This is an existing user", "")
            ' Existing users: the record is decrypted with the same key that is used to save it at
            ' the end.
            sUserData = _aesCipher.DecryptASCII7(sExistingData, seldap.sKey)
            mydebug.message("a", "edituser.Decrypted LDAP User Data=(hidden)", "")

            mydebug.message("a", "edituser.checking Decrypted data is OK", "")
            ' A valid record starts with a state digit from 0 to 5. Anything else is discarded
            ' together with the secondary attribute, and the user is rebuilt as new.
            If Left(sUserData, 1) <> "0" And Left(sUserData, 1) <> "1" And Left(sUserData, 1) <> "2" And Left(sUserData, 1) <> "3" And Left(sUserData, 1) <> "4" And Left(sUserData, 1) <> "5" Then
                'this is invalid data, ignore it

                mydebug.message("a", "edituser.Decrypted data failed to start with 0,1 or 2, ignoring it", "")
                sExistingData = ""
                If seldap.sLdapAttribute2 <> seldap.sLdapAttribute Then
                    seldap.deloneproperty(DistinguishedName, seldap.sLdapAttribute2)
                End If
                GoTo loop1
            End If

            'pins and passcodes 
            Dim sExistingLastLogin As String = sUserData.Substring(12, 5)

            ' A masked PIN keeps the stored one with its '#' padding cut off, so a stored
            ' "1234####" gives "1234".
            If bPinOK = False Then
                sStoredPin = sUserData.Substring(2, 8)
            Else
                sStoredPin = sPin
            End If

            If InStr(sStoredPin, "#") > 0 Then
                sStoredPin = Left(sStoredPin, InStr(sStoredPin, "#") - 1)
            End If

            mydebug.message("a", "edituser.Stored Pin=(hidden)", "")

            mydebug.message("a", "edituser.setting up Pin stars", "")
            sPINStars = ""
            ' For a masked PIN, the stars are counted from the non-'#' characters of the eight
            ' stored PIN positions.
            If bPinOK = False Then
                For iChar = 2 To 9
                    If sUserData.Substring(iChar, 1) = "#" Then
                    Else
                        sPINStars = sPINStars & "*"
                    End If
                Next
            Else
                If Not sPin = "User Create" Then
                    For iChar = 1 To sPin.Length
                        sPINStars = sPINStars & "*"
                    Next
                End If
            End If
            mydebug.message("a", "edituser.sPINStars set to " & sPINStars, "")

            sPWStars = ""
            If Mode = eMode.STATICPW Then
                mydebug.message("a", "edituser.setting up static password stars", "")

                ' For a masked static password, the stars are counted from the stored code after
                ' the "PW" marker at index 17, up to its first '#'. A temporary code starts at
                ' index 20, after "T" and the two-digit day count.
                If bPasswordOK = False Then
                    If sUserData.Substring(17, 2) = "PW" Then
                        For iChar = 19 To 35
                            If sUserData.Substring(iChar, 1) = "#" Then
                                Exit For
                            Else
                                sPWStars = sPWStars & "*"
                            End If
                        Next
                    End If
                Else
                    For iChar = 1 To sPassword.Length
                        sPWStars = sPWStars & "*"
                    Next
                End If
                mydebug.message("a", "edituser.sPWStars set to " & sPWStars, "")
            End If

            If Mode = eMode.TemporaryPassword Then
                mydebug.message("a", "edituser.setting up tmp static password stars", "")

                If bTmpPasswordOK = False Then
                    If sUserData.Substring(17, 1) = "T" Then
                        For iChar = 20 To 35
                            If sUserData.Substring(iChar, 1) = "#" Then
                                Exit For
                            Else
                                sPWStars = sPWStars & "*"
                            End If
                        Next
                    End If
                Else
                    For iChar = 1 To sTmpPassword.Length
                        sPWStars = sPWStars & "*"
                    Next
                End If
                mydebug.message("a", "edituser.sPWStars set to " & sPWStars, "")
            End If


            ' The passcode data is everything from index 17, up to 35 characters. Its first
            ' characters identify the stored mode.
            sPasscode = Mid(sUserData, 18)
            sPasscode = Left(sPasscode, 35)
            mydebug.message("a", "edituser.Existing Passcode data=(hidden)", "")

            ' Resync loads the soft token from the stored passcode data and resynchronises it with
            ' the two codes. On success it keeps the first 17 characters of the record, replaces
            ' only the passcode data, and jumps straight to the save, skipping every other change
            ' in this request.
            If bResyncToken = True Then
                mydebug.message("a", "ReSync Token Request", "")
                Mode = eMode.SOFTTOKEN
                softtoken.sPasscodes = sPasscode
                ' GetInfo must succeed first, because resync works on the token state that GetInfo
                ' loads from sPasscodes.
                sTokenReturn = softtoken.GetInfo()
                If Left(sTokenReturn, 2) <> "OK" Then
                    mydebug.message("a", "softtoken returned error " & sTokenReturn, "")
                    Return "ERROR, Failed To Extract Soft Token Data"
                End If


                sTokenReturn = softtoken.resync(sResyncCode1, sResyncCode2)
                ' Only the exact text "OK,True" counts as a successful resync.
                If sTokenReturn = "OK,True" Then
                    sWarning = "OK Soft Token Now in Sync"
                    sUserData = Left(sUserData, 17) & softtoken.sPasscodes
                    mydebug.message("a", "updated user data=(hidden)", "")
                    GoTo tmpOK
                Else
                    Return "ERROR, Soft Token Failed To Sync"
                End If
            Else
                ' These warnings reach the caller only through the result text that is built after
                ' a resend.
                If Enabled = eEnabled.DISABLED Then
                    mydebug.message("a", "edituser.User is disabled, setting warning message", "")
                    sWarning = "Warning User is Disabled"
                End If

                If Enabled = eEnabled.ICE Then
                    mydebug.message("a", "edituser.User in ICE Mode, setting warning message", "")
                    sWarning = "Warning User in ICE Mode"
                End If

                ' Stored states 0, 3 and 5 are the disabled ones, as the state digit written below
                ' shows; the digits are compared as numbers through VB conversion. When such a
                ' user is enabled again in a mode that sends codes, the old passcodes are
                ' discarded and, except for voice call, sent again.
                If (Left(sUserData, 1) = 0) Or (Left(sUserData, 1) = 3) Or (Left(sUserData, 1) = 5) Then
                    If Not (Enabled = eEnabled.DISABLED) Then
                        If Not Mode = eMode.STATICPW Then
                            If Not Mode = eMode.TemporaryPassword Then
                                If Not Mode = eMode.SOFTTOKEN Then
                                    If Not Mode = eMode.REALTIME Then
                                        'was disabled now enabled, clear past passcodes and force a resend
                                        mydebug.message("a", "edituser.User being reenabled, clearing existing passcodes and setting resend passcode", "")
                                        sPasscode = "##################"
                                        If Not Mode = eMode.REALTIME Then
                                            If Not Mode = eMode.VOICECALL Then
                                                bResend = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' A stored 0 or 1 going to ICE moves the user from the non-ICE count to the ICE count.
            ' A stored 2 or 5 going to ENABLED does the reverse and also marks the user as newly
            ' enabled.
            If (sUserData.Substring(0, 1) = 0 Or sUserData.Substring(0, 1) = 1) And Enabled = eEnabled.ICE Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Changed From Enabled To ICE", AuditLog.AlertType.None)

                sReturn = noniceusercount(-1)
                If sReturn <> "OK" Then
                    mydebug.message("a", "edituser.iceusercount returned " & sReturn, "")
                    Return sReturn
                End If

                sReturn = iceusercount(1)
                If sReturn <> "OK" Then
                    mydebug.message("a", "edituser.iceusercount returned " & sReturn, "")
                    Return sReturn
                End If
            End If

            If (sUserData.Substring(0, 1) = 2 Or sUserData.Substring(0, 1) = 5) And Enabled = eEnabled.ENABLED Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Changed From ICE To Enabled", AuditLog.AlertType.None)

                bIceEnableUser = True
                sReturn = noniceusercount(1)
                If sReturn <> "OK" Then
                    mydebug.message("a", "edituser.iceusercount returned " & sReturn, "")
                    Return sReturn
                End If

                sReturn = iceusercount(-1)
                If sReturn <> "OK" Then
                    mydebug.message("a", "edituser.iceusercount returned " & sReturn, "")
                    Return sReturn
                End If
            End If

            ' Temp users are stored as 3 (disabled) or 4 (enabled). These two checks only write
            ' audit entries; the digit itself is rebuilt near the end.
            If (sUserData.Substring(0, 1) = 3 Or sUserData.Substring(0, 1) = 4) And bTempUser = False Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Changed To Permanent User", AuditLog.AlertType.None)
            End If

            If (sUserData.Substring(0, 1) = 0 Or sUserData.Substring(0, 1) = 1) And bTempUser = True Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Changed To Temp User Start Month " & dTempUserStartDate.Month & " Day " & dTempUserStartDate.Day & " Year " & dTempUserStartDate.Year & " End Month " & dTempUserEndDate.Month & " Day " & dTempUserEndDate.Day & " Year " & dTempUserEndDate.Year, AuditLog.AlertType.None)
            End If

            ' Folds the stored admin/offline digit into an admin level that can be compared with
            ' Admin: 1 or 3 give 3, 6 or 7 give 2, 4 or 5 give 1, and anything else gives 0.
            sOptions2 = sUserData.Substring(1, 1)

            If sOptions2 = "1" Or sOptions2 = "3" Then
                sOptions2 = (3)
            ElseIf sOptions2 = (6) Or sOptions2 = (7) Then
                sOptions2 = (2)
            ElseIf sOptions2 = (4) Or sOptions2 = (5) Then
                sOptions2 = (1)
            Else
                sOptions2 = (0)
            End If

            mydebug.message("a", "edituser.Existing Admin=" & sOptions2, "")
            mydebug.message("a", "edituser.New Admin=" & Admin, "")

            If sOptions2 <> Admin Then
                ' A user who was stored with a helpdesk digit (4 or 5) and whose level changes has
                ' helpdesk group slots 8 and 9 emptied in one call.
                If sOptions2 = (1) Then
                    mydebug.message("a", "edituser.deleting helpdesk admin group", "")
                    seldap.settwopropertymulti(DistinguishedName, seldap.sLdapAttribute2, 8, "", False, 9, "", False)
                End If
                ' UNCHANGED keeps the current level, so no audit entry is written for it.
                If Admin <> eAdmin.UNCHANGED Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Administrator Access Changed To " & Admin.ToString, AuditLog.AlertType.None)
                End If
            End If

            'check Offline changed
            sOptions2 = Mid(sUserData, 2)

            If Left(sOptions2, 1) = "0" And bOffline = True Or Left(sOptions2, 1) = "1" And bOffline = True Or Left(sOptions2, 1) = "4" And bOffline = True Or Left(sOptions2, 1) = "6" And bOffline = True Or Left(sOptions2, 1) = "8" And bOffline = True Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Offline Access Enabled", AuditLog.AlertType.None)
                bOfflineUpdated = True
                ' Turning offline on for a day-code user while MS password updates are on forces a
                ' resend.
                If envm.bMSPasswordUpdate = True Then
                    If Mode = eMode.DAYCODE Then
                        'force resend of offline code
                        bResend = True
                    End If
                End If
            End If
            If Left(sOptions2, 1) = "2" And bOffline = False Or Left(sOptions2, 1) = "3" And bOffline = False Or Left(sOptions2, 1) = "5" And bOffline = False Or Left(sOptions2, 1) = "7" And bOffline = False Or Left(sOptions2, 1) = "9" And bOffline = False Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Offline Access Disabled", AuditLog.AlertType.None)
                bOfflineUpdated = True
            End If

            'check eSendModeMOBILE changed
            If Mode <> eMode.SOFTTOKEN Then
                If Mode <> eMode.STATICPW Then
                    If Mode <> eMode.VOICECALL Then
                        ' The send-mode letter at index 11 is E or Z for email, and M, S, T or N
                        ' for mobile. Switching between the two empties code data that belongs to
                        ' sent-code modes, while data starting with P, T, S, R or V is kept.
                        ' SOFTTOKEN, STATICPW and VOICECALL skip this check.
                        If sUserData.Substring(11, 1) = "E" Or sUserData.Substring(11, 1) = "Z" Then
                            If SendMode = eSendMode.MOBILE Then
                                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Send Mode Changed To Mobile", AuditLog.AlertType.None)
                                If Left(sPasscode, 1) <> "P" And Left(sPasscode, 1) <> "T" And Left(sPasscode, 1) <> "S" And Left(sPasscode, 1) <> "R" And Left(sPasscode, 1) <> "V" Then
                                    sPasscode = "##################"
                                End If
                            End If
                        End If
                        'check email changed
                        If sUserData.Substring(11, 1) = "M" Or sUserData.Substring(11, 1) = "S" Or sUserData.Substring(11, 1) = "T" Or sUserData.Substring(11, 1) = "N" Then
                            If SendMode = eSendMode.EMAIL Then
                                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Send Mode Changed To Email", AuditLog.AlertType.None)
                                If Left(sPasscode, 1) <> "P" And Left(sPasscode, 1) <> "T" And Left(sPasscode, 1) <> "S" And Left(sPasscode, 1) <> "R" And Left(sPasscode, 1) <> "V" Then
                                    sPasscode = "##################"
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Stored states 1, 2 and 4 are the active ones. Disabling empties sent-code data and
            ' cancels the resend, so nothing is sent to a disabled user.
            If (sUserData.Substring(0, 1) = "2" Or sUserData.Substring(0, 1) = "1" Or sUserData.Substring(0, 1) = "4") And Enabled = eEnabled.DISABLED Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Disabled", AuditLog.AlertType.None)
                If Left(sPasscode, 1) <> "P" And Left(sPasscode, 1) <> "T" And Left(sPasscode, 1) <> "S" And Left(sPasscode, 1) <> "R" And Left(sPasscode, 1) <> "V" Then
                    sPasscode = "##################"
                    bResend = False
                End If
            End If

            'If disabled, enable
            If (sUserData.Substring(0, 1) = "0" Or sUserData.Substring(0, 1) = "3" Or sUserData.Substring(0, 1) = "5") And Enabled <> eEnabled.DISABLED Then
                ' Any move out of a disabled state counts as a new enable, which later resets the
                ' last-auth value and stamps the enable day.
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Enabled", AuditLog.AlertType.None)
                bIceEnableUser = True
            End If

            mydebug.message("a", "edituser.sPasscodes=(hidden)", "")

            tmpbackup()

            'check code mode
            mydebug.message("a", "edituser.Checking change mode logic", "")
            ' NONE appears as "Yubikey Only" in the switch audit messages.
            sNewMode = sNewModeText
            If sNewMode = "None" Then
                sNewMode = "Yubikey Only"
            End If
            ' Mode changes are keyed on the stored passcode data: PW static, T temporary, D day
            ' code, R real time, S soft token, M three codes, V voice call, NA Yubikey only, and
            ' anything else one-time codes. In each switch branch a real change is audited and the
            ' data is emptied, and ONETIME, DAYCODE and THREECODES get a resend.
            If Left(sPasscode, 2) = "PW" Then
                mydebug.message("a", "edituser.was in static passcode mode", "")
                If Mode <> eMode.STATICPW Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Static Code To " & sNewMode, AuditLog.AlertType.None)
                    mydebug.message("a", "edituser.Resetting Passcode data", "")
                    sPasscode = "##################"
                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If

                    ' In the switch branches, a soft token with no seed URL yet, or a voice call
                    ' with no mobile number, is turned into an enrolment, and the user works with
                    ' ONETIME codes meanwhile.
                    If Mode = eMode.SOFTTOKEN Then
                        If sSoftTokenEnrolURL = "" Then
                            bSoftToken_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If Mode = eMode.VOICECALL Then
                        If sMobile = "" Or sMobile = "DELETE" Then
                            bVoiceCall_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    ' Last-auth values 00001 to 00003 are pending-enrolment markers. They are
                    ' reset so that the enrol state is decided again from this request's flags.
                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If

            ElseIf Left(sPasscode, 1) = "T" Then
                mydebug.message("a", "edituser.was in tmp passcode mode", "")
                If Mode <> eMode.TemporaryPassword Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Tmp Code To " & sNewMode, AuditLog.AlertType.None)
                    mydebug.message("a", "edituser.Resetting Passcode data", "")
                    sPasscode = "##################"
                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If
                    If Mode = eMode.SOFTTOKEN Then
                        If sSoftTokenEnrolURL = "" Then
                            bSoftToken_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If Mode = eMode.VOICECALL Then
                        If sMobile = "" Or sMobile = "DELETE" Then
                            bVoiceCall_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If
                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If

            ElseIf Left(sPasscode, 1) = "D" Then
                mydebug.message("a", "edituser.was in Day Code mode", "")
                If Mode <> eMode.DAYCODE Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Day Code To " & sNewMode, AuditLog.AlertType.None)
                    mydebug.message("a", "edituser.Resetting Passcode data", "")
                    sPasscode = "##################"

                    If bOffline = True Then
                        offlinereset(DistinguishedName)
                    End If

                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If
                    If Mode = eMode.SOFTTOKEN Then
                        If sSoftTokenEnrolURL = "" Then
                            bSoftToken_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If Mode = eMode.VOICECALL Then
                        If sMobile = "" Or sMobile = "DELETE" Then
                            bVoiceCall_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If

            ElseIf Left(sPasscode, 1) = "R" Then
                mydebug.message("a", "edituser.was in realtime passcode mode", "")
                If Mode <> eMode.REALTIME Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Real Time Code To " & sNewMode, AuditLog.AlertType.None)
                    mydebug.message("a", "edituser.Resetting Passcode data", "")
                    sPasscode = "##################"
                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If
                    If Mode = eMode.SOFTTOKEN Then
                        If sSoftTokenEnrolURL = "" Then
                            bSoftToken_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If Mode = eMode.VOICECALL Then
                        If sMobile = "" Or sMobile = "DELETE" Then
                            bVoiceCall_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If

            ElseIf Left(sPasscode, 1) = "S" Or sExistingLastLogin = "00002" Then
                mydebug.message("a", "edituser.was in softtoken mode", "")
                If Mode <> eMode.SOFTTOKEN Then
                    If sNewModeText = "Soft Token" Then
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Soft Token Enrol Resent", AuditLog.AlertType.None)
                    Else
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Soft Token To " & sNewMode, AuditLog.AlertType.None)
                    End If
                    mydebug.message("a", "edituser.Resetting Passcode data", "")
                    sPasscode = "##################"
                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If

                    If Mode = eMode.VOICECALL Then
                        If sMobile = "" Or sMobile = "DELETE" Then
                            bVoiceCall_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If

            ElseIf Left(sPasscode, 1) = "M" Then
                mydebug.message("a", "edituser.was in three one time codes mode", "")
                If Mode <> eMode.THREECODES Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Three One Time Codes To " & sNewMode, AuditLog.AlertType.None)
                    mydebug.message("a", "edituser.Resetting Passcode data", "")
                    sPasscode = "##################"
                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If
                    If Mode = eMode.SOFTTOKEN Then
                        If sSoftTokenEnrolURL = "" Then
                            bSoftToken_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If Mode = eMode.VOICECALL Then
                        If sMobile = "" Or sMobile = "DELETE" Then
                            bVoiceCall_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If

                'voice call mode
            ElseIf Left(sPasscode, 1) = "V" Then
                mydebug.message("a", "edituser.was in voice call mode", "")
                If Mode <> eMode.VOICECALL Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Voice Call To " & sNewMode, AuditLog.AlertType.None)
                    mydebug.message("a", "edituser.Resetting Passcode data", "")
                    sPasscode = "##################"
                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If
                    If Mode = eMode.SOFTTOKEN Then
                        If sSoftTokenEnrolURL = "" Then
                            bSoftToken_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If


                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If
                'voice call mode end

            ElseIf Left(sPasscode, 2) = "NA" Then
                mydebug.message("a", "adminAPI.edituser.was none mode", "")
                If Mode <> eMode.NONE Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From Yubikey Only To " & sNewMode, AuditLog.AlertType.None)
                    mydebug.message("a", "adminAPI.edituser.Resetting Passcode data", "")
                    sPasscode = "##################"
                    If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                        bResend = True
                    End If
                    If Mode = eMode.VOICECALL Then
                        If sMobile = "" Or sMobile = "DELETE" Then
                            bVoiceCall_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If

                    If Mode = eMode.SOFTTOKEN Then
                        If sSoftTokenEnrolURL = "" Then
                            bSoftToken_Enrol = True
                            Mode = eMode.ONETIME
                        End If
                    End If


                    If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                        sDate = "#####"
                    End If
                End If

            ElseIf Mode <> eMode.ONETIME Then
                mydebug.message("a", "edituser.was in ONETIME mode", "")
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Switched From One Time Passcode To " & sNewMode, AuditLog.AlertType.None)
                mydebug.message("a", "edituser.Resetting Passcode data", "")
                sPasscode = "##################"
                If Mode = eMode.ONETIME Or Mode = eMode.DAYCODE Or Mode = eMode.THREECODES Then
                    bResend = True
                End If
                If Mode = eMode.SOFTTOKEN Then
                    If sSoftTokenEnrolURL = "" Then
                        bSoftToken_Enrol = True
                        Mode = eMode.ONETIME
                    End If
                End If

                If Mode = eMode.VOICECALL Then
                    If sMobile = "" Or sMobile = "DELETE" Then
                        bVoiceCall_Enrol = True
                        Mode = eMode.ONETIME
                    End If
                End If

                If sExistingLastLogin = "00001" Or sExistingLastLogin = "00002" Or sExistingLastLogin = "00003" Then
                    sDate = "#####"
                End If
            End If

            mydebug.message("a", "edituser.checking if mobile number has changed", "")
            ' check mobile number
            If sMobile <> "" Then

                ' Z, S and T are the letters written when the number is hidden, so seldap is told
                ' the stored number is hidden before it reads it.
                If sUserData.Substring(11, 1) = "Z" Or sUserData.Substring(11, 1) = "S" Or sUserData.Substring(11, 1) = "T" Then
                    'hidden mobile
                    seldap.bHiddenMobile = True
                End If

                'get existing mobile
                sExistingMobile = seldap.getmobilenumber()
                mydebug.message("a", "edituser.Existing Mobile Number=" & sExistingMobile, "")
                mydebug.message("a", "edituser.New Mobile Number=" & sMobile, "")

                If Left(sExistingMobile, 3) = "ERR" Then
                    Return sExistingMobile
                End If

                ' A changed number empties one-time, three-code and day-code data, keeping the M
                ' or D marker, and forces a resend. A pending mobile enrolment (00001) ends, since
                ' a number has now been given.
                If sMobile <> sExistingMobile Then
                    mydebug.message("a", "edituser.mobile number changed to " & sMobile, "")

                    'update last auth time
                    If sUserData.Substring(12, 5) = "00001" Then
                        sDate = "#####"
                    End If

                    If Mode = eMode.ONETIME Then
                        sPasscode = "##################"
                        mydebug.message("a", "nullpasscodes.deleting existing passcode data", "")
                        bResend = True
                    ElseIf Mode = eMode.THREECODES Then
                        sPasscode = "M##################"
                        mydebug.message("a", "nullpasscodes.deleting existing passcode data", "")
                        bResend = True
                    ElseIf Mode = eMode.DAYCODE Then
                        sPasscode = "D#################"
                        mydebug.message("a", "nullpasscodes.deleting existing passcode data", "")
                        bResend = True
                    End If

                    'now write out to AD
                    If bHiddenMobile = True Then
                        If sMobile = "DELETE" Then
                            If sExistingMobile <> "" Then
                                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Mobile Number (Hidden) Deleted", AuditLog.AlertType.None)
                                sReturn = seldap.setonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 2, "", False)
                            End If
                            sMobile = ""
                        Else
                            log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Mobile Number (Hidden) Set To " & sMobile, AuditLog.AlertType.None)
                            Dim lMobile As System.Int64 = CLng(sMobile)
                            Dim bytes() As Byte = BitConverter.GetBytes(lMobile)
                            Dim sEncryptedMobile As String = _aesCipher.EncryptASCII7BinIn(bytes, seldap.sKey)
                            mydebug.message("a", "edituser.Encrypted mobile data=" & sEncryptedMobile, "")
                            sReturn = seldap.setonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 2, sEncryptedMobile, False)
                        End If
                    Else
                        If sMobile = "DELETE" Then
                            sMobile = ""
                        Else
                            log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Mobile Number Changed", AuditLog.AlertType.None)
                            sReturn = seldap.setoneproperty(DistinguishedName, seldap.sLdapMobileAttribute, sMobile)
                            sReturn = seldap.setonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 2, "", False)
                        End If
                    End If

                    If Left(sReturn, 4) = "ERR," Then
                        mydebug.message("a", "edituser.Error returned " & sReturn, "")
                        Return sReturn
                    End If
                Else
                    mydebug.message("a", "edituser.No change found", "")
                End If
            Else
                mydebug.message("a", "edituser.No mobile number set", "")
            End If


            mydebug.message("a", "edituser.checking if email has changed", "")

            If sEmail <> "" Then

                sExistingEmail = seldap.getoneproperty(DistinguishedName, seldap.sLdapMailAttribute)
                If Left(sExistingEmail, 4) = "ERR," Then
                    mydebug.message("a", "edituser.Error returned " & sExistingEmail, "")
                    Return sExistingEmail
                End If

                If sEmail <> sExistingEmail Then
                    mydebug.message("a", "edituser.email address changed to " & sEmail, "")
                    ' An email change empties and resends one-time and day-code data; three-code
                    ' data is left as it is.
                    If Mode = eMode.ONETIME Then
                        sPasscode = "##################"
                        mydebug.message("a", "nullpasscodes.deleting existing passcode data", "")
                        bResend = True
                    ElseIf Mode = eMode.DAYCODE Then
                        sPasscode = "D#################"
                        mydebug.message("a", "nullpasscodes.deleting existing passcode data", "")
                        bResend = True
                    End If

                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Email Address Set To " & sEmail, AuditLog.AlertType.None)

                    sReturn = seldap.setoneproperty(DistinguishedName, seldap.sLdapMailAttribute, sEmail)
                    If Left(sReturn, 4) = "ERR," Then
                        mydebug.message("a", "edituser.Error returned " & sReturn, "")
                        Return sReturn
                    End If
                Else
                    mydebug.message("a", "edituser.No change found", "")
                End If
            Else
                mydebug.message("a", "edituser.No email address set", "")
            End If

            mydebug.message("a", "edituser.checking if first name has changed", "")

            If sFirstName <> "" Then
                Dim sExistingFirstName As String = seldap.getoneproperty(DistinguishedName, "givenName")
                If Left(sExistingFirstName, 4) = "ERR," Then
                    mydebug.message("a", "edituser.Error returned " & sExistingFirstName, "")
                    Return sExistingFirstName
                End If

                If sFirstName <> sExistingFirstName Then
                    mydebug.message("a", "edituser.first name changed to " & sFirstName, "")

                    If seldap.sLdapType = "AD" Then
                        sWarning = "Warning sFirstName can not be changed on LDAP type AD"
                    Else
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " First Name Set To " & sFirstName, AuditLog.AlertType.None)
                        sReturn = seldap.setoneproperty(DistinguishedName, "givenName", sFirstName)
                        If Left(sReturn, 4) = "ERR," Then
                            mydebug.message("a", "edituser.Error returned " & sReturn, "")
                            Return sReturn
                        End If
                    End If

                Else
                    mydebug.message("a", "edituser.No change found", "")
                End If
            Else
                mydebug.message("a", "edituser.No first name set", "")
            End If

            mydebug.message("a", "edituser.checking if last name has changed", "")

            If sLastName <> "" Then
                Dim sExistingLastName As String = seldap.getoneproperty(DistinguishedName, "sn")
                If Left(sExistingLastName, 4) = "ERR," Then
                    mydebug.message("a", "edituser.Error returned " & sExistingLastName, "")
                    Return sExistingLastName
                End If

                If sLastName <> sExistingLastName Then
                    mydebug.message("a", "edituser.last name changed to " & sLastName, "")

                    If seldap.sLdapType = "AD" Then
                        sWarning = "Warning sLastName can not be changed on LDAP type AD"
                    Else
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Last Name Set To " & sLastName, AuditLog.AlertType.None)
                        sReturn = seldap.setoneproperty(DistinguishedName, "sn", sLastName)
                        If Left(sReturn, 4) = "ERR," Then
                            mydebug.message("a", "edituser.Error returned " & sReturn, "")
                            Return sReturn
                        End If
                    End If
                Else
                    mydebug.message("a", "edituser.No change found", "")
                End If
            Else
                mydebug.message("a", "edituser.No last name set", "")
            End If

            If Mode = eMode.DAYCODE Then
                ' Positions 17-18 of the day code data hold the day count. A different count keeps
                ' the first 14 characters and appends the new count twice: changing from 5 to 10
                ' days turns the tail "0505" into "1010", and a resend is forced.
                If Not Mid(sPasscode, 17, 2) = sNumDays Then
                    ' change of the number of days for a users day codes
                    sPasscode = Left(sPasscode, 14) & sNumDays & sNumDays

                    bResend = True
                    mydebug.message("a", "edituser.Number of Days Changed to " & iNumDays, "")
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Number of Days Changed to " & iNumDays, AuditLog.AlertType.None)
                End If
                ' Character 2 of the day code data is a digit whose odd values (1, 3, 5) mean
                ' codes also run at weekends, and '#' counts as 0. A change keeps the digit's pair
                ' (0-1, 2-3 or 4-5) and picks the odd member only for weekends, so "2" becomes "3"
                ' when weekends are switched on.
                bWeekendDayCodes = False
                'get current week day code mode
                If Mid(sPasscode, 2, 1) = "1" Or Mid(sPasscode, 2, 1) = "3" Or Mid(sPasscode, 2, 1) = "5" Then
                    bWeekendDayCodes = True
                End If
                If Not bWeekendDayCodes = bWeekend Then
                    If Mid(sPasscode, 2, 1) = "#" Then
                        iDayMode = 0
                    Else
                        iDayMode = CShort(Mid(sPasscode, 2, 1))
                    End If
                    If iDayMode < 2 Then
                        If bWeekend Then
                            sOptions2 = "1"
                        Else
                            sOptions2 = "0"
                        End If
                    ElseIf iDayMode < 4 Then
                        If bWeekend Then
                            sOptions2 = "3"
                        Else
                            sOptions2 = "2"
                        End If
                    Else
                        If bWeekend Then
                            sOptions2 = "5"
                        Else
                            sOptions2 = "4"
                        End If
                    End If

                    ' Only character 2 is replaced, and the change forces a resend.
                    sPasscode = "D" & sOptions2 & Mid(sPasscode, 3)
                    bResend = True
                    mydebug.message("a", "edituser.Day Codes Run at Weekends Changed to " & bWeekend, "")
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Day Codes Run at Weekends Changed to " & bWeekend, AuditLog.AlertType.None)
                End If
            End If

            mydebug.message("a", "edituser.Setup last auth date", "")
            ' safe to write out new last auth date
            If sDate = "" Then
                sDate = Mid(sUserData, 13)
                sDate = Left(sDate, 5)
            End If

        End If

        ' A newly enabled user has not authenticated since being enabled, so the value becomes
        ' "#####". An enrol marker chosen below can still replace it.
        If bIceEnableUser = True Then
            sDate = "#####"
        End If

        'finished new / existing user

        If bVoiceCall_Enrol = True And Enabled <> eEnabled.DISABLED Then
            sDate = "00003"
            If sUserData.Substring(12, 5) <> "00003" Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Self Voice Call Number Enrolment Enabled", AuditLog.AlertType.None)
                If Mode = eMode.REALTIME Or Mode = eMode.TemporaryPassword Or Mode = eMode.STATICPW Or Mode = eMode.VOICECALL Then
                    bResend = False
                Else
                    bResend = True
                End If
            End If
        Else
            If bSoftToken_Enrol = True And Enabled <> eEnabled.DISABLED Then
                sDate = "00002"
                If sUserData.Substring(12, 5) <> "00002" Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Self Soft Token Enrolment Enabled", AuditLog.AlertType.None)
                    If Mode = eMode.REALTIME Or Mode = eMode.TemporaryPassword Or Mode = eMode.STATICPW Or Mode = eMode.VOICECALL Then
                        bResend = False
                    Else
                        bResend = True
                    End If
                End If
            Else
                If bMobile_Enrol = True And Enabled <> eEnabled.DISABLED Then
                    sDate = "00001"
                    If sUserData.Substring(12, 5) <> "00001" Then
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Self Mobile Number Enrolment Enabled", AuditLog.AlertType.None)
                        If Mode = eMode.REALTIME Or Mode = eMode.TemporaryPassword Or Mode = eMode.STATICPW Or Mode = eMode.VOICECALL Then
                            bResend = False
                        Else
                            bResend = True
                        End If
                    End If
                Else
                    If bHelpdesk_Enrol = True And Enabled <> eEnabled.DISABLED Then
                        sDate = "00000"
                        If Not sUserData.Substring(12, 5) = "00000" Then
                            log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Self HelpDesk Enrolment Enabled", AuditLog.AlertType.None)
                            If Mode = eMode.REALTIME Or Mode = eMode.TemporaryPassword Or Mode = eMode.STATICPW Or Mode = eMode.VOICECALL Then
                                bResend = False
                            Else
                                bResend = True
                            End If
                        End If
                    Else
                        ' With helpdesk enrolment switched off, a leftover 00000 marker becomes
                        ' "#####" and the change is audited.
                        If sDate = "00000" Then
                            sDate = "#####"
                            log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Self HelpDesk Disabled", AuditLog.AlertType.None)
                        End If
                    End If
                End If
            End If
        End If

        mydebug.message("a", "edituser.sDate=" & sDate, "")

        ' A resend is refused where nothing can be sent: temporary and static codes, real-time
        ' codes, and voice call outside enrolment. A soft token with stored S data cannot be
        ' resent, while one without it becomes an enrolment with ONETIME codes.
        If bResend = True Then
            If Mode = eMode.TemporaryPassword Then
                mydebug.message("a", "edituser.Cant Resend in TMP STATIC CODE MODE, sending error", "")
                Return "ERROR, Can't resend tmp static code"
            End If
            If Mode = eMode.STATICPW Then
                mydebug.message("a", "edituser.Cant Resend in STATIC CODE MODE, sending error", "")
                Return "ERROR, Can't resend static code"
            End If
            If Mode = eMode.REALTIME Then
                mydebug.message("a", "edituser.Cant Resend in REAL TIME MODE, sending error", "")
                Return "ERROR, Can't resend real time code"
            End If
            If Mode = eMode.VOICECALL Then
                If bVoiceCall_Enrol = False Then
                    mydebug.message("a", "edituser.Cant Resend in VOICE CALL MODE, sending error", "")
                    Return "ERROR, Can't resend voice call code"
                End If
            End If
            If Mode = eMode.SOFTTOKEN Then
                If Left(sPasscode, 1) = "S" Then
                    mydebug.message("a", "edituser.Cant Resend in SOFT TOKEN MODE, sending error", "")
                    Return "ERROR, Can't resend Soft Token"
                Else
                    bSoftToken_Enrol = True
                    Mode = eMode.ONETIME
                End If
            End If
        End If

        mydebug.message("a", "bSoftToken_Enrol=" & bSoftToken_Enrol, "")
        mydebug.message("a", "bVoiceCall_Enrol=" & bVoiceCall_Enrol, "")

        ' Enrolment messages go by email, so SendMode becomes EMAIL here. The requested mode is
        ' put back before the send-mode letter is written.
        If bMobile_Enrol = True Or bSoftToken_Enrol = True Or bVoiceCall_Enrol = True Then
            'force email if currently mobile
            SendMode = eSendMode.EMAIL
            bResend = True
            mydebug.message("a", "Enrol required SendMode set to EMAIL", "")
        End If

        If SendMode = eSendMode.MOBILE Then
            mydebug.message("a", "edituser.mode = " & Mode.ToString, "")
            ' By mobile, a number is required except in STATICPW, SOFTTOKEN, VOICECALL and NONE
            ' modes, and a "User Create" PIN or helpdesk enrolment also needs one. Each failure
            ' clears a "DELETE" request and calls cleanlicense before returning.
            If (sMobile = "" And Not Mode = eMode.STATICPW And Not Mode = eMode.SOFTTOKEN And Not Mode = eMode.VOICECALL And Not Mode = eMode.NONE) Or (sMobile = "DELETE" And Not Mode = eMode.STATICPW And Not Mode = eMode.SOFTTOKEN And Not Mode = eMode.VOICECALL And Not Mode = eMode.NONE) Then
                mydebug.message("a", "edituser.No Mobile Number entered, this is required in this mode", "")
                edituser = "ERROR Mobile Number Required"
                If sMobile = "DELETE" Then
                    sMobile = ""
                End If
                cleanlicense()
                Return edituser
            End If

            If (sMobile = "" And sPin = "User Create" And envm.sPinSource = "LORVILIN" And Not Mode = eMode.SOFTTOKEN And Not Mode = eMode.VOICECALL) Or (sMobile = "DELETE" And sPin = "User Create" And envm.sPinSource = "LORVILIN" And Not Mode = eMode.SOFTTOKEN And Not Mode = eMode.VOICECALL) Then
                mydebug.message("a", "edituser.No Mobile Number entered, this is required for user create pin", "")
                edituser = "ERROR User Create Pin Needs Mobile Number"
                If sMobile = "DELETE" Then
                    sMobile = ""
                End If
                cleanlicense()
                Return edituser
            End If

            mydebug.message("a", "edituser.bHelpdesk_Enrol = " & bHelpdesk_Enrol, "")
            If (sMobile = "" And bHelpdesk_Enrol = True) Or (sMobile = "DELETE" And bHelpdesk_Enrol = True) Then
                mydebug.message("a", "edituser.No Mobile Number entered, this is required for helpdesk enrol", "")
                edituser = "ERROR Helpdesk Enrol Needs Mobile Number"
                If sMobile = "DELETE" Then
                    sMobile = ""
                End If
                cleanlicense()
                Return edituser
            End If
        Else
            ' By email, a mail host must be configured, and an address is needed unless the mode
            ' is STATICPW or SOFTTOKEN. "User Create" PINs and helpdesk enrolment need an address
            ' as well.
            If AppSettings.sMailHost = "" Then
                mydebug.message("a", "edituser.eMail host is not setup", "")
                edituser = "ERROR, eMail server host needs adding in Advanced Config"
                cleanlicense()
                Return edituser
            End If

            If (sEmail = "" And Not Mode = eMode.STATICPW And Not Mode = eMode.SOFTTOKEN) Then
                mydebug.message("a", "edituser.No email address entered, this is required in this mode", "")
                edituser = "ERROR Email Address Required"
                cleanlicense()
                Return edituser
            End If

            If sEmail = "" And sPin = "User Create" And envm.sPinSource = "LORVILIN" Then
                mydebug.message("a", "edituser.No email address entered, this is required for user create pin", "")
                edituser = "ERROR User Create Pin Needs Email Address"
                cleanlicense()
                Return edituser
            End If

            If sEmail = "" And bHelpdesk_Enrol = True Then
                mydebug.message("a", "edituser.No email address entered, this is required for helpdesk enrol", "")
                edituser = "ERROR Helpdesk Enrol Needs Email Address"
                cleanlicense()
                Return edituser
            End If
        End If

        ' During group deployment with codes sent at enrolment, the user becomes REALTIME. The
        ' real-time step then leaves the resend off, so nothing is sent now.
        If envm.bGroupDeploySentAtEnrol = True And bCalledByGroupDeploy = True Then
            Mode = eMode.REALTIME
        End If

        If Mode = eMode.NONE Then
            mydebug.message("a", "adminAPI.edituser.Processing No Softtoken Request", "")
            ' Yubikey-only users store the "NA" marker followed by '#' padding.
            sPasscode = "NA######"
            edituser = "OK"
        End If

        If Mode = eMode.STATICPW Then
            If bPasswordOK = True Then
                mydebug.message("a", "edituser.Processing Static Passcode Request", "")
                mydebug.message("a", "edituser.New Password Entered", "")
                ' A new static code is stored as "PW", the code, then '#' padding up to 18
                ' characters, so "abc123" gives "PWabc123##########". A masked password keeps the
                ' stored data.
                sNewPasscode = "PW" & sPassword
                For iChar = sNewPasscode.Length + 1 To 18
                    sNewPasscode = sNewPasscode & "#"
                Next

                ' An unchanged code is written back without an audit entry.
                If sNewPasscode <> sPasscode Then
                    'passwords are different so must be a change here
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Given a Static Password", AuditLog.AlertType.None)
                End If

                sPasscode = sNewPasscode

                'stop any resend from failing
                bResend = False


                ' With MS password updates, the Windows password becomes the stored PIN followed
                ' by the code. This is skipped while the PIN is "User Create" or empty, and only
                ' an enabled user is updated.
                If envm.bMSPasswordUpdate = True Then
                    If Enabled = eEnabled.ENABLED Then
                        If sStoredPin = "" Or sPin = "User Create" Then
                            mydebug.message("a", "edituser.Not updating Windows password as Pin is set to User Create", "")
                        Else
                            mydebug.message("a", "edituser.Updating Windows Password", "")
                            sSetUserPassword = sStoredPin & sPassword
                            edituser = "OK Windows Password Updated"
                        End If
                    End If

                End If
            End If
        End If

        If Mode = eMode.TemporaryPassword Then
            mydebug.message("a", "edituser.Processing Tmp Static passcode request", "")
            If bTmpPasswordOK = True Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Given a New Temporary Static Password for " & iTmpDays & " Days", AuditLog.AlertType.None)
                ' Temporary data is "T", the two-digit day count, the code, a '#' and padding up
                ' to 18 characters. Seven days and "123456" give "T07123456" followed by nine '#'.
                sPasscode = "T" & sTmpCodeTime & sTmpPassword & "#"
                For iPad = Len(sPasscode) To 17
                    sPasscode = sPasscode & "#"
                Next
                'stop any resend from failing
                bResend = False

                If envm.bMSPasswordUpdate = True Then
                    If Enabled = eEnabled.ENABLED Then
                        If sStoredPin = "" Or sPin = "User Create" Then
                            mydebug.message("a", "edituser.Not updating Windows password as Pin is set to User Create", "")
                        Else
                            mydebug.message("a", "edituser.Updating Windows Password", "")
                            sSetUserPassword = sStoredPin & sTmpPassword
                            edituser = "OK Windows Password Updated"
                        End If
                    End If

                End If
            Else
                mydebug.message("a", "edituser.just updating Tmp Days", "")
                ' A masked temporary password keeps the code and only rewrites the day count, so
                ' "T05..." becomes "T07...".
                sPasscode = "T" & sTmpCodeTime & Mid(sPasscode, 4)
            End If
        End If

        If Mode = eMode.REALTIME Then
            mydebug.message("a", "edituser.Processing Real Time passcode request", "")

            ' Real-time data is "R" followed by '#' padding, and normally nothing is sent. Group
            ' deployment without sending at enrolment is the exception: when helpdesk is enabled,
            ' or password support together with secret questions, a resend is set and
            ' bRealTimeSMSEnrol is flagged. The gateway for the chosen channel must pass its check
            ' either way.
            sPasscode = "R#################"
            'stop any resend from failing
            bResend = False

            If envm.bHelpdesk_Enabled = True Or envm.bPassword_Enabled = True And envm.bUse_Secret_Questions = True Then
                If envm.bGroupDeploySentAtEnrol = False And bCalledByGroupDeploy = True Then
                    bResend = True
                    bRealTimeSMSEnrol = True
                    mydebug.message("a", "edituser.sending sms message to prompt user to enrol", "")
                End If
            End If

            Dim sPasscodeReturn As String = ""
            If SendMode = eSendMode.MOBILE Then
                sPasscodeReturn = secommon.gateway_check(secommon.Gateway_To_Check.SMS, False)
            Else
                sPasscodeReturn = secommon.gateway_check(secommon.Gateway_To_Check.EMAIL, False)
            End If
            If Left(sPasscodeReturn, 3) = "ERR" Then
                edituser = sPasscodeReturn
                cleanlicense()
                Return edituser
            End If
        End If

        If Mode = eMode.SOFTTOKEN Then
            mydebug.message("a", "edituser.Processing Soft Token request", "")
            ' With bCreateSeed, a seed URL is created if none was supplied. The value of its
            ' secret= parameter, up to the next '&', is Base32-decoded into the token seed.
            If bCreateSeed = True Then
                'set up
                If sSoftTokenEnrolURL = "" Then
                    sSoftTokenEnrolURL = softtoken.CreateSeedURL(sUserID, "", False)
                End If
                sSoftTokenEnrolURLText = Mid(sSoftTokenEnrolURL, InStr(sSoftTokenEnrolURL, "secret=") + 7)
                If InStr(sSoftTokenEnrolURLText, "&") > 0 Then
                    sSoftTokenEnrolURLText = Left(sSoftTokenEnrolURLText, InStr(sSoftTokenEnrolURLText, "&") - 1)
                End If
                mydebug.message("a", "edituser.Base64 Seed=(hidden)", "")
                softtoken.bytSeed = secommon.Base32Decode(sSoftTokenEnrolURLText)

                ' The token is set up as TOTP, with eight digits when bSofttoken60Seconds is on,
                ' and SetInfo produces the passcode data stored in the record.
                softtoken.bTOTP = True


                softtoken.b8DigitCode = envm.bSofttoken60Seconds


                softtoken.SetInfo()
                sPasscode = softtoken.sPasscodes
                'LDAP will not have been updated yet so send for save at the end using send mode
                SendMode = sNewSendMode
            End If

            'need to send email or sms to user, this is done at a later point
            bResend = False
        End If

        If Mode = eMode.VOICECALL Then
            mydebug.message("a", "edituser.Processing Voice Call passcode request", "")

            ' Voice call data is "V", '#' padding and a final character that is 1 when
            ' bVoiceCall_HashOnly is set and 0 otherwise. Alphanumeric passcodes are refused, and
            ' the voice gateway must pass its check.
            sPasscode = "V"
            If bVoiceCall_HashOnly = True Then
                sPasscode = sPasscode & "#################1"
            Else
                sPasscode = sPasscode & "#################0"
            End If

            If AppSettings.bUseAlphanumericPasscodes Then
                edituser = "ERR,Alphanumeric Passcodes Can't Be Used With Voice Call Try Setting UseAlphanumericPasscodes=False in server.ini"
                cleanlicense()
                Return edituser
            End If
            Dim sPasscodeReturn As String = ""
            sPasscodeReturn = secommon.gateway_check(secommon.Gateway_To_Check.VOICE, False)

            If Left(sPasscodeReturn, 3) = "ERR" Then
                edituser = sPasscodeReturn
                cleanlicense()
                Return edituser
            End If
            'stop any resend from failing
            bResend = False
            'end of processing voice call
        End If

        ' THREECODES and ONETIME always start from empty code slots here and are always resent, so
        ' new codes are made in the sending step below.
        If Mode = eMode.THREECODES Then
            mydebug.message("a", "edituser.Processing Three passcodes request", "")
            sPasscode = "M##################"
            bResend = True
        End If

        If Mode = eMode.ONETIME Then
            mydebug.message("a", "edituser.Processing preloaded passcodes request", "")
            sPasscode = "##################"
            bResend = True
        End If

        mydebug.message("a", "edituser.Change mode logic complete, sPasscode=(hidden)", "")

        mydebug.message("a", "edituser.Pin Source=" & envm.sPinSource, "")

        ' PIN handling applies only with the LORVILIN PIN source or an ADAM directory.
        If envm.sPinSource = "LORVILIN" Or seldap.sLdapType = "ADAM" Then

            mydebug.message("a", "edituser.Processing pin", "")

            ' The current code is extracted for the Windows password: for static, after "PW" up to
            ' the first '#'; for temporary, after "T" and two digits; for day codes, index 8-13.
            ' Both static and temporary layouts keep a '#' after a code of up to 14 characters, so
            ' the InStr result is positive.
            If Mode = eMode.STATICPW Then
                sExistingPasscode = Mid(sPasscode, 3)
                sExistingPasscode = Left(sExistingPasscode, InStr(sExistingPasscode, "#") - 1)
            Else
                If Mode = eMode.TemporaryPassword Then
                    sExistingPasscode = Mid(sPasscode, 4)
                    sExistingPasscode = Left(sExistingPasscode, InStr(sExistingPasscode, "#") - 1)
                Else
                    If Mode = eMode.DAYCODE Then
                        sExistingPasscode = sPasscode.Substring(8, 6)
                    End If
                End If
            End If


            ' A masked PIN keeps the eight stored PIN characters, '#' padding included.
            If bPinOK = False Then
                mydebug.message("a", "edituser.Using existing pin data", "")
                sPin = Mid(sUserData, 3)
                sPin = Left(sPin, 8)
                mydebug.message("a", "edituser.Existing PIN data=(hidden)", "")
            Else
                ' "User Create" stores iPinLength '#' characters and forces a resend. If a real
                ' PIN was stored before, the reset is audited, and it needs a mobile number unless
                ' the code goes by email or an enrolment is pending.
                If sPin = "User Create" Then

                    bUserCreatePin = True
                    bResend = True
                    sPin = ""
                    For iChar = 1 To envm.iPinLength
                        sPin = sPin & "#"
                    Next
                    ' All '#' at index 2-9 of the old record means the PIN was already "User
                    ' Create".
                    If sUserData.Substring(2, 8) <> ("########") Then
                        mydebug.message("a", "edituser.Pin changed to User Create", "")
                        If sMobile = "" And bSoftToken_Enrol = False And bMobile_Enrol = False And SendMode <> eSendMode.EMAIL Then
                            edituser = "ERROR User Create Pin Needs Mobile Number"
                            cleanlicense()
                            Return edituser

                        End If
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Pin Reset To User Create", AuditLog.AlertType.None)
                    End If
                Else
                    mydebug.message("a", "edituser.New Pin created", "") 'changing or creating
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " New Pin Created", AuditLog.AlertType.None)

                    ' A new PIN on an enabled user, with MS password updates on, no resend pending
                    ' and a mode other than ONETIME, sets the Windows password to stored PIN plus
                    ' current code and requests a resend.
                    If Enabled = eEnabled.ENABLED Then
                        If bResend = False Then
                            If envm.bMSPasswordUpdate = True Then
                                If Not Mode = eMode.ONETIME Then
                                    mydebug.message("a", "edituser.Current Passcode=(hidden)", "")
                                    sSetUserPassword = sStoredPin & sExistingPasscode
                                    bResend = True
                                    edituser = "OK Windows Password Updated"
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        End If

        sTempUserDate = "00000"
        sEnableDate = "00000"
        sAccessPasword = ""

        ' Slot 10 of the secondary attribute packs three values: five characters of temp-user end
        ' day, five of enable day and one access-password character. Missing parts default to
        ' "00000", "00000" and empty, so an 11-character value splits 5, 5, 1.
        seldap.getonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 10, True)
        sCropPasscodes = seldap.LDAPValue
        If sCropPasscodes <> "" Then
            sTempUserDate = Left(sCropPasscodes, 5)
            If sCropPasscodes.Length > 5 Then
                sEnableDate = Mid(sCropPasscodes, 6)
                If sEnableDate.Length > 5 Then
                    sAccessPasword = sEnableDate.Substring(5, 1)
                    sEnableDate = Left(sEnableDate, 5)
                End If
            End If
        End If


        mydebug.message("a", "edituser.Existing sTempUserDate=" & sTempUserDate, "")
        mydebug.message("a", "edituser.Existing sEnableDate=" & sEnableDate, "")
        mydebug.message("a", "edituser.Existing sAccessPasword=" & sAccessPasword, "")

        ' Slot 16 packs a two-digit end hour, a five-digit start day and a two-digit start hour. A
        ' user who is not temp gets an empty end hour, "00000" and "00", which writes "0000000".
        sEndTime = ""
        sStartDate = "00000"
        sStartTime = "00"

        nowDate = DateTime.Now
        baseDate = #1/1/2000#
        Dim dateNow As DateTime = DateAndTime.Now
        ' Dates are stored as whole days counted from baseDate and padded to five digits.
        baseDiff = DateAndTime.DateDiff(DateInterval.Day, baseDate, nowDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        mydebug.message("a", "edituser.Temp User Number Of Days After 1/1/2000 for Today= " & baseDiff, "")
        If bTempUser = True Then

            'check for set dates
            Dim setDate2 As DateTime = #1/1/2015#
            ' A start date after setDate2 means explicit dates were given, so the end day comes
            ' from dTempUserEndDate. Otherwise it is today's day number plus iTempUserDays plus
            ' one: day 9000 with 30 days gives 9031, stored as "09031".
            If dTempUserStartDate > setDate2 Then
                iTempUserEnd = DateAndTime.DateDiff(DateInterval.Day, baseDate, dTempUserEndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            Else
                iTempUserEnd = baseDiff + iTempUserDays + 1

            End If

            mydebug.message("a", "auth.updateuser.Temp User Number Of End Days sense 1/1/2000= " & iTempUserEnd, "")

            If (iTempUserEnd < 10000) Then
                sTempUserDate = "0" & CStr(iTempUserEnd)
            Else
                sTempUserDate = CStr(iTempUserEnd)
            End If

            ' Hours are padded to two digits, so 7 becomes "07".
            sEndTime = dTempUserEndDate.Hour
            If sEndTime.Length = 1 Then
                sEndTime = "0" & sEndTime
            End If

            If dTempUserEndDate > setDate2 Then
                iTempUserStart = DateAndTime.DateDiff(DateInterval.Day, baseDate, dTempUserStartDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                mydebug.message("a", "auth.updateuser.Temp User Number Of Start Days sense 1/1/2000= " & iTempUserStart, "")
                If (iTempUserStart < 10000) Then
                    sStartDate = "0" & CStr(iTempUserStart)
                Else
                    sStartDate = CStr(iTempUserStart)
                End If

                sStartTime = dTempUserStartDate.Hour
                If sStartTime.Length = 1 Then
                    sStartTime = "0" & sStartTime
                End If
            End If
        End If

        ' A newly enabled user records today's day number as the enable day.
        If bIceEnableUser = True Then
            If (baseDiff < 10000) Then
                sEnableDate = "0" & CStr(baseDiff)
            Else
                sEnableDate = CStr(baseDiff)
            End If
        End If
        ' Both slots are written in one call. For a user who is not temp, the end day and access
        ' character already stored in slot 10 are written back as read.
        seldap.settwopropertymulti(DistinguishedName, seldap.sLdapAttribute2, 10, sTempUserDate & sEnableDate & sAccessPasword, True, 16, sEndTime & sStartDate & sStartTime, True)


        ' Codes are sent only to users who are not disabled. One-time sends outside ICE,
        ' three-code and day-code sends first check the gateway for the chosen channel and return
        ' its ERR result after cleanlicense.
        If bResend = True And Enabled <> eEnabled.DISABLED Then

            If Mode = eMode.ONETIME Then
                mydebug.message("a", "edituser.Processing onetime passcode request", "")

                ' ICE users get no message. In ICE only the last slot of the one-time data is
                ' filled, with oCrypt.Random(6), when it is empty, and twelve '#' are kept in
                ' front of it.
                If Enabled = eEnabled.ICE Then
                    mydebug.message("a", "edituser.skipping sending of one time code and user it ICE", "")
                    ' update version number if required
                    Dim sLast As String = sPasscode.Substring(12, 6)
                    If sLast = "######" Then
                        sLast = oCrypt.Random(6)
                        sPasscode = "############" & sLast
                    End If
                Else 'if not ice
                    Dim senReturn As String = ""
                    If SendMode = eSendMode.MOBILE Then
                        senReturn = secommon.gateway_check(secommon.Gateway_To_Check.SMS, False)
                    Else
                        senReturn = secommon.gateway_check(secommon.Gateway_To_Check.EMAIL, False)
                    End If
                    If Left(senReturn, 3) = "ERR" Then
                        edituser = senReturn
                        cleanlicense()
                        Return edituser
                    End If


                    mydebug.message("a", "edituser.Creating new ONE TIME Passcode", "")

                    ' One-time data works as a window of code slots: the first six characters are
                    ' dropped and the code returned by sendauthcode3 is appended. With
                    ' b3OneTimeCodes on, empty slots are filled by oCrypt.Random(6), so fresh data
                    ' of 18 '#' becomes two random codes followed by the sent one.
                    sPasscode = Mid(sPasscode, 7)
                    mydebug.message("a", "edituser.Passcode trimmed to (hidden)", "")

                    If AppSettings.b3OneTimeCodes = True Then

                        Dim scode1 As String = sPasscode.Substring(0, 6)
                        Dim scode2 As String = sPasscode.Substring(6, 6)

                        If scode1 = "######" Then
                            scode1 = oCrypt.Random(6)
                        End If

                        If scode2 = "######" Then
                            scode2 = oCrypt.Random(6)
                        End If

                        sPasscode = scode1 & scode2

                        mydebug.message("a", "edituser.First 2 Passcodes updated to (hidden)", "")

                    End If


                    mydebug.message("a", "edituser.Creating a new one time Passcode", "")
                    If SendMode = eSendMode.MOBILE Then
                        ' Prefixing "EMAIL" to the address tells sendauthcode3 to use email;
                        ' otherwise the mobile number is the target.
                        sPasscode = sPasscode & sendauthcode3(sMobile, False, bUserCreatePin, "", False, "", "", False)
                    Else
                        sPasscode = sPasscode & sendauthcode3("EMAIL" & sEmail, False, bUserCreatePin, "", False, "", "", False)
                    End If
                    ' The Windows password is not changed on this path, and the warning is
                    ' appended to the result.
                    If envm.bMSPasswordUpdate = True Then
                        sWarning = "Windows Password NOT Updated"
                    End If 'Update WIndows password on reset


                End If 'if not ice

            Else 'if onetime
                If Mode = eMode.THREECODES Then
                    mydebug.message("a", "edituser.Processing three passcodes request", "")

                    Dim sendReturn As String = ""
                    If SendMode = eSendMode.MOBILE Then
                        sendReturn = secommon.gateway_check(secommon.Gateway_To_Check.SMS, False)
                    Else
                        sendReturn = secommon.gateway_check(secommon.Gateway_To_Check.EMAIL, False)
                    End If
                    If Left(sendReturn, 3) = "ERR" Then
                        edituser = sendReturn
                        cleanlicense()
                        Return edituser
                    End If


                    mydebug.message("a", "edituser.Creating new ONE TIME Passcode", "")
                    ' Three-code data keeps its "M" marker. The two slots after it are filled from
                    ' oCrypt.Random(6) when empty, and the sent code is appended.
                    Dim scode1 As String = sPasscode.Substring(1, 6)
                    Dim scode2 As String = sPasscode.Substring(7, 6)

                    If scode1 = "######" Then
                        scode1 = oCrypt.Random(6)

                    End If

                    If scode2 = "######" Then
                        scode2 = oCrypt.Random(6)

                    End If

                    sPasscode = "M" & scode1 & scode2

                    mydebug.message("a", "edituser.First 2 Passcodes updated to (hidden)", "")

                    mydebug.message("a", "edituser.Creating a new one time Passcode", "")
                    If SendMode = eSendMode.MOBILE Then
                        sPasscode = sPasscode & sendauthcode3(sMobile, False, bUserCreatePin, "", False, "", "", False)
                    Else
                        sPasscode = sPasscode & sendauthcode3("EMAIL" & sEmail, False, bUserCreatePin, "", False, "", "", False)
                    End If


                    If envm.bMSPasswordUpdate = True Then
                        sWarning = "Windows Password NOT Updated"
                    End If 'Update WIndows password on reset

                Else 'Three passcodes
                    If Mode = eMode.DAYCODE Then
                        mydebug.message("a", "edituser.Processing day code request", "")

                        Dim sendReturn As String = ""
                        If SendMode = eSendMode.MOBILE Then
                            sendReturn = secommon.gateway_check(secommon.Gateway_To_Check.SMS, False)
                        Else
                            sendReturn = secommon.gateway_check(secommon.Gateway_To_Check.EMAIL, False)
                        End If
                        If Left(sendReturn, 3) = "ERR" Then
                            edituser = sendReturn
                            cleanlicense()
                            Return edituser
                        End If


                        ' Without weekend codes, a day-code send on Saturday or Sunday is refused
                        ' when the number of days is a multiple of 7.
                        If bWeekend = False And (DateTime.Now.DayOfWeek() = DayOfWeek.Saturday Or DateTime.Now.DayOfWeek() = DayOfWeek.Sunday) Then
                            'its the weekend and next month has a sat or sun then 
                            If (iNumDays Mod 7 = 0) Then
                                mydebug.message("a", "edituser.ERROR cant send week codes on a Sat or Sun, Enable Sat-Sun", "")
                                edituser = "ERROR cant send week codes on a Sat or Sun, Enable Sat-Sun"
                                cleanlicense()
                                Return edituser
                            End If
                        End If


                        ' Index 2-13 holds the day code pair. When it is all '#', a new code is
                        ' sent and the data is rebuilt as "D", the weekend digit (1 or 0), the
                        ' code from index 8-13, the returned text and the day count twice.
                        ' Otherwise the stored codes are sent again, with True as the last
                        ' argument.
                        Dim sIceDayCode As String = sPasscode.Substring(2, 12)
                        mydebug.message("a", "edituser.sDayCodes=(hidden)", "")

                        If sIceDayCode = "############" Then
                            'create new sDayCodes

                            mydebug.message("a", "edituser.Creating new DAY Code", "")


                            If SendMode = eSendMode.MOBILE Then
                                sDayCodeText = sendauthcode3(sMobile, False, bUserCreatePin, "", bOffline, DistinguishedName, sIceDayCode, False)
                            Else
                                sDayCodeText = sendauthcode3("EMAIL" & sEmail, False, bUserCreatePin, "", bOffline, DistinguishedName, sIceDayCode, False)
                            End If


                            If bWeekend = True Then
                                sOptions2 = "1"
                            Else
                                sOptions2 = "0"
                            End If
                            sPasscode = "D" & sOptions2 & sPasscode.Substring(8, 6) & sDayCodeText

                            sPasscode = sPasscode & sNumDays & sNumDays

                            mydebug.message("a", "edituser.Passcodes updated to (hidden)", "")
                        Else
                            mydebug.message("a", "edituser.Resending existing DAY Code", "")
                            If SendMode = eSendMode.MOBILE Then
                                sDayCodeText = sendauthcode3(sMobile, False, bUserCreatePin, "", bOffline, DistinguishedName, sIceDayCode, True)
                            Else
                                sDayCodeText = sendauthcode3("EMAIL" & sEmail, False, bUserCreatePin, "", bOffline, DistinguishedName, sIceDayCode, True)
                            End If
                        End If

                        If envm.bMSPasswordUpdate = True Then
                            If bUserCreatePin = True Then
                                mydebug.message("a", "edituser.User Create Pin set, NOT updating Windows Password", "")
                            Else
                                sWarning = "Windows Password Updated"
                            End If 'Update WIndows password on reset
                        End If

                    Else
                        ' if not onetime passcode validate correctly

                        If Mode = eMode.STATICPW Then
                            sExistingPasscode = Mid(sPasscode, 3)
                            sExistingPasscode = Left(sExistingPasscode, InStr(sExistingPasscode, "#") - 1)
                        Else
                            If Mode = eMode.TemporaryPassword Then
                                sExistingPasscode = Mid(sPasscode, 4)
                                sExistingPasscode = Left(sExistingPasscode, InStr(sExistingPasscode, "#") - 1)
                            Else
                                If Mode = eMode.REALTIME Then
                                    sExistingPasscode = ""
                                Else
                                    If Mode = eMode.SOFTTOKEN Then
                                        Dim sReturnString As String = ""
                                        sReturnString = secommon.gateway_check(secommon.Gateway_To_Check.EMAIL, False)
                                        If Left(sReturnString, 3) = "ERR" Then
                                            edituser = sReturnString
                                            cleanlicense()
                                            Return edituser
                                        End If
                                        sExistingPasscode = ""
                                    Else
                                        If Mode = eMode.VOICECALL Then
                                            sExistingPasscode = ""
                                        Else
                                            ' it must be one time passcode mode
                                            sExistingPasscode = ""
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        mydebug.message("a", "edituser.Static tmpcode or realtime, existing passcode=(hidden)", "")
                        If SendMode = eSendMode.MOBILE Then
                            ' sOptions2 receives the send result here, but the result text built
                            ' just below replaces it.
                            sOptions2 = sendauthcode3(sMobile, False, bUserCreatePin, sExistingPasscode, False, "", "", False)
                        Else
                            sOptions2 = sendauthcode3("EMAIL" & sEmail, False, bUserCreatePin, sExistingPasscode, False, "", "", False)
                        End If
                    End If
                End If 'three passcode


            End If

            mydebug.message("a", "edituser.New sPasscode=(hidden)", "")

            ' Result text: enrolments report an email, "User Create" PINs and helpdesk enrolment
            ' report the SMS gateway, real time, ICE and NONE report plain OK, and anything else a
            ' sent passcode. Any sWarning follows after a space.
            If bVoiceCall_Enrol = True Then
                sOptions2 = "OK, User Enrol Sent Via eMail"
            Else
                If bSoftToken_Enrol = True Then
                    sOptions2 = "OK, User Enrol Sent Via eMail"
                Else
                    If bMobile_Enrol = True Then
                        sOptions2 = "OK, User Enrol Sent Via eMail"
                    Else
                        If bUserCreatePin = True Or bHelpdesk_Enrol = True Then
                            sOptions2 = "OK, User Enrol Sent Via SMS Gateway"
                        Else
                            If Mode = eMode.REALTIME Or Enabled = eEnabled.ICE Or Mode = eMode.NONE Then
                                sOptions2 = "OK"
                            Else
                                sOptions2 = "OK, Passcode Sent To Gateway"
                            End If
                        End If
                    End If

                End If
            End If


            If sWarning.Length > 0 Then
                edituser = sOptions2 & " " & sWarning
            Else
                edituser = sOptions2
            End If
        End If

        ' A disabled user always ends with "OK User Disabled", replacing any send result. When
        ' configured, the user is told by email using the smsaccountadmindisabled.txt template
        ' with $CUSTOMER$ filled in.
        If Enabled = eEnabled.DISABLED Then
            edituser = "OK User Disabled"
            If AppSettings.bNotifyUserAdminDisabled Then

                If sEmail <> "" Then
                    sTemplatePath = AppSettings.sDirData & "\" & "SMSTEMPLATE\"
                    sTemplate = secommon.GetMultiDomainTemplate(sTemplatePath, "smsaccountadmindisabled.txt", sUserID)
                    sTemplate = Replace(sTemplate, "$CUSTOMER$", AppSettings.sCustomerName)
                    log.sendmail(sTemplate, sEmail, True)
                End If
            End If
        End If

        mydebug.message("a", "edituser.checking Failed Reset", "")
        ' An admin reset sets the failed count to 0. Otherwise a count that is not zero is taken
        ' from index 10 of the stored record, unless a user stored as state 0 is now enabled,
        ' which resets it.
        If bFailedReset = True Then
            sFailed = "0"
            log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sNewUserIDFQ & " Failed Count Reset To Zero", AuditLog.AlertType.None)
        End If

        mydebug.message("a", "edituser.setting up failed auth", "")
        If Not sFailed = "0" Then
            If Left(sUserData, 1) = "0" And Enabled <> eEnabled.DISABLED Then
                sFailed = "0"
                mydebug.message("a", "edituser.User being re-enabled, setting sFailed to " & sFailed, "")
            Else
                sFailed = Mid(sUserData, 11)
                sFailed = Left(sFailed, 1)
            End If
        End If

        ' The old record is kept so the admin/offline digit can be copied when Admin is UNCHANGED.
        sOldUserData = sUserData

        mydebug.message("a", "edituser.Creating new user data block", "")
        ' State digit: 1 enabled, 4 enabled temp user, 2 ICE, 3 disabled temp user, 5 disabled
        ' after ICE, and 0 any other disabled user. enableuserinldap is called for every enabled
        ' user.
        If Enabled = eEnabled.ENABLED Then
            If bTempUser = True Then
                sUserData = (4)
            Else
                sUserData = (1)
            End If
            enableuserinldap()
        ElseIf Enabled = eEnabled.ICE Then
            sUserData = (2)
        ElseIf Enabled = eEnabled.DISABLED Then
            If bTempUser = True Then
                sUserData = (3)
            Else
                If Left(sUserData, 1) = 2 Then
                    sUserData = (5)
                Else
                    sUserData = (0)
                End If
            End If
        Else
            sUserData = (0)
        End If

        ' Admin/offline digit: FULL 1 or 3, NONE with offline 2, HELPDESK 4 or 5, CONFIG 6 or 7,
        ' LOG 8 or 9; the first of each pair is without offline. NONE without offline falls
        ' through to 0.
        If Admin = eAdmin.FULL And bOffline = False Then
            sUserData = sUserData & (1)
        Else
            If Admin = eAdmin.NONE And bOffline = True Then
                sUserData = sUserData & (2)
            Else
                If Admin = eAdmin.FULL And bOffline = True Then
                    sUserData = sUserData & (3)
                Else
                    If Admin = eAdmin.HELPDESK And bOffline = False Then
                        sUserData = sUserData & (4)
                    Else
                        If Admin = eAdmin.HELPDESK And bOffline = True Then
                            sUserData = sUserData & (5)
                        Else
                            If Admin = eAdmin.CONFIG And bOffline = False Then
                                sUserData = sUserData & (6)
                            Else
                                If Admin = eAdmin.CONFIG And bOffline = True Then
                                    sUserData = sUserData & (7)
                                Else
                                    If Admin = eAdmin.LOG And bOffline = False Then
                                        sUserData = sUserData & (8)
                                    Else
                                        If Admin = eAdmin.LOG And bOffline = True Then
                                            sUserData = sUserData & (9)
                                        Else
                                            ' UNCHANGED copies the old digit, or shifts it when
                                            ' offline changed. Digits above 3 move by one (5 to
                                            ' 4), lower ones by two (3 to 1, 0 to 2). A user with
                                            ' no old record gets "0".
                                            If Admin = eAdmin.UNCHANGED Then
                                                If sOldUserData <> "" Then
                                                    'OK the user exists and the admin has not changed so no need to changed the admin, but if they have been updated for offline then make sure its done here
                                                    If bOfflineUpdated <> True Then
                                                        sUserData = sUserData & sOldUserData.Substring(1, 1)
                                                    Else
                                                        'offline been modified and we need to update the admin flag as well
                                                        Dim iTemp As Int32 = CInt(sOldUserData.Substring(1, 1))
                                                        If iTemp > 3 Then
                                                            If bOffline Then
                                                                iTemp = iTemp + 1
                                                            Else
                                                                iTemp = iTemp - 1
                                                            End If
                                                        Else
                                                            If bOffline Then
                                                                iTemp = iTemp + 2
                                                            Else
                                                                iTemp = iTemp - 2
                                                            End If
                                                        End If
                                                        mydebug.message("a", "edituser.Admin unchanged however offline has changed so updating admin section to " & iTemp, "")
                                                        sUserData = sUserData & CStr(iTemp)
                                                    End If
                                                Else
                                                    sUserData = sUserData & ("0")
                                                End If
                                            Else
                                                sUserData = sUserData & (0)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If


        ' The PIN field is always eight characters. "1234" is stored as "1234####", and "User
        ' Create" as eight '#'.
        If sPin = "User Create" Then
            sPin = ""
        End If

        For iChar = sPin.Length + 1 To 8
            sPin = sPin & "#"
        Next

        sUserData = sUserData & Left(sPin, 8)

        sUserData = sUserData & Left(sFailed, 1)


        ' Enrolling users get the requested send mode back and are marked as having a hidden
        ' number, which the send-mode letter below then records.
        If bMobile_Enrol = True Or bSoftToken_Enrol = True Or bVoiceCall_Enrol = True Then
            'forces hidden mobile key in mobile mode only
            SendMode = sNewSendMode
            bHiddenMobile = True
        End If

        ' Send-mode letter: T or S for a hidden mobile, N or M for a visible mobile (T and N with
        ' simple SMS), Z for email with a hidden number, and E for email.
        If bHiddenMobile = True And SendMode = eSendMode.MOBILE Then
            If bSimpleSMS Then
                sUserData = sUserData & "T"
            Else
                sUserData = sUserData & "S"
            End If
        ElseIf SendMode = eSendMode.MOBILE Then
            If bSimpleSMS Then
                sUserData = sUserData & "N"
            Else
                sUserData = sUserData & "M"
            End If
        ElseIf bHiddenMobile = True Then
            sUserData = sUserData & "Z"
        Else
            sUserData = sUserData & "E"
        End If

        mydebug.message("a", "edituser.sDate=" & sDate, "")
        ' The five-character last-auth value and the passcode data finish the record. The passcode
        ' data is cut to 24 characters unless sPasscodeUpdate supplies a replacement.
        sUserData = sUserData & Left(sDate, 5)
        'passcodes
        If sPasscodeUpdate = "" Then
            sUserData = sUserData & Left(sPasscode, 24)
        Else
            sUserData = sUserData & sPasscodeUpdate
        End If

        mydebug.message("a", "edituser.New User data=(hidden)", "")

' A successful resync jumps here with its rebuilt record, so both paths share the save below.
tmpOK:

        ' The whole record is encrypted with seldap.sKey and stored in the primary attribute. A
        ' failed write calls cleanlicense and becomes the result.
        sEncryptedUserData = _aesCipher.EncryptASCII7(sUserData, seldap.sKey)
        mydebug.message("a", "edituser.Encrypted User data=" & sEncryptedUserData, "")
        sReturn = seldap.setoneproperty(DistinguishedName, seldap.sLdapAttribute, sEncryptedUserData)
        If Left(sReturn, 4) = "ERR," Then
            mydebug.message("a", "edituser.Error returned " & sReturn, "")
            edituser = sReturn
            cleanlicense()
            Return edituser
        End If

        ' PIN sentinels are cleared so the form shows an empty PIN.
        If sPin = "User Create" Or sPin = "########" Then
            sPin = ""
        End If

        ' The directory type and the passcode-only setting are copied to the class for the caller.
        sLdapType = seldap.sLdapType
        bLdapPasscodeOnly = seldap.bLdapPasscodeOnly

        'get current last auth time

        nowDate = DateTime.Now
        baseDate = #1/1/2000#
        'get existing last auth time

        If Not sUserData.Substring(12, 5) = ("#####") Then
            lLastAuth = CLng(sUserData.Substring(12, 5))
            mydebug.message("a", "edituser.Last login from user data=" & lLastAuth, "")
            If lLastAuth < 4 Then
                sLastLogInDate = "Waiting for user to enrol"
            Else
                sLastLogInDate = "User last logged in " & baseDate.AddDays(lLastAuth).ToString("dd MMM yyyy")
            End If
        Else
            sLastLogInDate = "No authentication since last enabled"

        End If

        ' Pending enrolment markers are turned back into request values: 2 shows soft token mode,
        ' 3 shows voice call with "User Enrol" as the mobile, and 1 shows "User Enrol". These
        ' match the sentinel read at the start. lLastAuth stays 0 when the value is "#####".
        If lLastAuth = 2 Then
            Mode = eMode.SOFTTOKEN
        End If

        If lLastAuth = 3 Then
            Mode = eMode.VOICECALL
            sMobile = "User Enrol"
        End If

        If lLastAuth = 1 Then
            sMobile = "User Enrol"
        End If

        seldap.getonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 17, True)
        sYubikeySerialNumber = seldap.LDAPValue
        mydebug.message("a", "adminAPI.Existing Yubikey = " & sYubikeySerialNumber, "")

        ' The serial is the modhex decoding of the first 12 characters of sYubikeyEnrol. A
        ' different, non-empty entry must pass yubikey.auth before it is saved to slot 17, while
        ' "Nothing Saved" clears the entry and saves the decoding of the cleared value. This runs
        ' after the user record is saved, so a rejected key returns an error with the rest of the
        ' edit already stored.
        If sYubikeySerialNumber <> yubikey.modHexDecoding(Left(sYubikeyEnrol, 12)) Then

            If sYubikeyEnrol <> "" Then
                If sYubikeyEnrol <> "Nothing Saved" Then
                    Dim sReturnString As String = ""
                    sReturnString = yubikey.auth(sYubikeyEnrol)
                    If sReturnString <> "OK" Then
                        mydebug.message("a", "edituser.YubikeyAuth: " & sReturnString, "")
                        Return "ERROR, Yubikey Entered Was Invalid: " & sReturnString
                    End If
                Else
                    sYubikeyEnrol = ""
                End If
                sYubikeySerialNumber = yubikey.modHexDecoding(Left(sYubikeyEnrol, 12))
                mydebug.message("a", "admin.API.New Yubikey Saved", "")
                seldap.setonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 17, sYubikeySerialNumber, True)
            End If
        End If


        mydebug.message("a", "############## edituser Completed ####################", "")
        ' Exit Function keeps normal completion from running into the error handler.
        Exit Function
ErrorHandler:
        ' Errors are only logged. Resume Next continues after the failing statement, and the
        ' method later returns whatever edituser then holds.
        If Err.Number <> 0 Then
            mydebug.message("a", "edituser.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

End Class
