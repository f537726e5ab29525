' Processes an admin's posted settings for one configuration section of one domain, then redirects
' back to the config page or to the setup wizard. goUPDATECONF first checks the caller's admin
' rights and loads the chosen domain's settings into EnvironmentConfig. It sets the section's
' switches to a baseline, then applies the posted fields from nvQuery to the in-memory settings
' and to the ini file, all inside one batched update. Validation problems do not stop the save;
' they are reported through the shared sMessage text. Some sections do more: ICE rewrites
' encrypted data on the LDAP admin user and a control file, REST API rewrites an encrypted IP
' list, and URL writes to local.ini instead of server.ini.
Imports System.IO
Imports System.Web
Imports dratavan.ADAPI
Imports dratavan.CryptLib
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography.X509Certificates
Imports adminApi
Imports System.DirectoryServices
Imports System.Web.Script.Serialization


Partial Module Main

    Private Sub goUPDATECONF(Optional ByVal bPost As Boolean = Nothing)
        ' Runtime errors outside the process-start block further down jump to errorhandler. It
        ' logs the description and resumes at the next statement, so a failure in one step does
        ' not stop the later saves or the final redirect.
        On Error GoTo errorhandler
        ' dolicense runs once at the start. The ICE branch calls it again with the same arguments
        ' before it reads lICEDaysRemaining and sIceMaxUsers.
        dolicense("", True, "1")
        ' These locals hold posted choices that are not stored directly in a settings object. VB
        ' starts them at False. bdisableICEgroupdeploy is acted on at the leave label, after the
        ' section's updates.
        Dim bMailAllow, bICEenabled, bLicenseChanged, bRealTimeChecked, bThreeCodesChecked, bdisableICEgroupdeploy, bRecipientAdminGUI As Boolean
        Dim sIceBufferNew As String
        'make sure we have full permission to configure
        If bFullAdmin Or bConfigAdmin Or (bHelpDeskAdmin AndAlso AppEnvironment.bCSPEnabled AndAlso AppEnvironment.bSAASConFigAllow) Then
            mydebug.message("a", "goUPDATECONF.config menu is allowed", "")
        Else
            mydebug.message("a", "goUPDATECONF.config menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        ' This is the default success text. Without server.ini sync, the admin is told to copy the
        ' file to replica servers by hand. Any validation error set below replaces this text.
        If AppEnvironment.bSyncServerINI Then
            sMessage = "OK"
        Else
            sMessage = "OK, you need to copy server.ini to all replica servers"
        End If
        sMessage2 = ""
        Dim sGroupDeployCheck As String = ""
        Dim sGroupDeployAdd As String = ""
        Dim sGroupDeployRemove As String = ""
        Dim sAdminType As String
        Dim bfromwizard As Boolean = False
        ' Posts from the setup wizard start with an empty message, so sMessage ends up holding
        ' only text set by the checks below.
        If Not IsNullOrBlank(nvQuery, "fromwizard") Then
            bfromwizard = True
            sMessage = ""
        End If
        sAdminType = ""
        ' The domain defaults to the primary LDAP domain. sSubDomain is also reused for the
        ' group-search hand-off, the interval write in DEPLOY and the CONFIG redirect.
        Dim sSubDomain As String = AppEnvironment.sLdapPrimaryDomain
        If Not IsNullOrBlank(nvQuery, "section") Then
            sAdminType = nvQuery("section")
        End If
        If Not IsNullOrBlank(nvQuery, "domain") Then
            sSubDomain = nvQuery("domain")
        End If
        mydebug.message("a", "goUPDATECONF.Section=" & sAdminType, "")
        mydebug.message("a", "goUPDATECONF.Domain=" & sSubDomain, "")

        ' The domain number chooses which domain's ini section the updates below target and which
        ' domain's settings getconfig loads. Both must be set before any value is read or written.
        Dim iSubDomainNumber As Integer = domainnumber(sSubDomain)

        inifile.iDomainNumber = iSubDomainNumber
        EnvironmentConfig.getconfig(iSubDomainNumber)
        Dim bOldOneSwipeAllowOnLine As Boolean
        Dim bOldSofttokenSimPin As Boolean

        ' These values are captured before the TOKENTYPES baseline below clears them. That lets
        ' the token-type checks tell a setting the admin has just switched on from one that was
        ' already on.
        bOldOneSwipeAllowOnLine = EnvironmentConfig.bOneSwipeAllowOnLine
        bOldSofttokenSimPin = EnvironmentConfig.bSofttokenSimPin
        ' This sets baseline values for the chosen section's switches before the second Select
        ' applies the posted fields. Most are False. Private mobile in GUI starts True because its
        ' posted value is inverted further down. MIGRATE is not listed, so its flags keep their
        ' loaded values.
        Select Case sAdminType
            Case "LICENCE"
                AppEnvironment.bQuotaEnabled = False
            Case "TOKENTYPES"
                EnvironmentConfig.bOneTimePreLoadAllowed = False
                EnvironmentConfig.bOnlySendNextDayCodeIfUsed = False
                EnvironmentConfig.bRealTimeCodes = False
                EnvironmentConfig.bRealTimeDefault = False
                EnvironmentConfig.bDayCodeAllowed = False
                EnvironmentConfig.bSoftTokenAllowed = False
                EnvironmentConfig.bSoftTokenAllowLaptop = False
                EnvironmentConfig.bSofttokenIncludeDomain = False
                EnvironmentConfig.bSofttoken60Seconds = False
                EnvironmentConfig.bSofttokenSimPin = False
                EnvironmentConfig.bOneSwipeAllowOffLine = False
                EnvironmentConfig.bOneSwipeAllowOnLine = False
                EnvironmentConfig.bOneSwipeAllowNFC = False
                EnvironmentConfig.bVoiceCallAllowed = False
                EnvironmentConfig.bEnrolPreload = False
                EnvironmentConfig.bEnrolRealTime = False
                EnvironmentConfig.bEnrolDayCode = False
                EnvironmentConfig.bEnrolSoftToken = False
                EnvironmentConfig.bEnrolVoiceCall = False
                EnvironmentConfig.bEnrolSMS = False
                EnvironmentConfig.bEnrolEmail = False
                EnvironmentConfig.bEnrolThreeCodes = False
                EnvironmentConfig.bAllowPasscodeviaSMS = False
                EnvironmentConfig.bOneTimeThreeCodesAllowed = False
                EnvironmentConfig.bAllowYubikey = False
                EnvironmentConfig.bEnrolYubikey = False
                EnvironmentConfig.bAllowAutoEnrol = False
                ' bMailAllow becomes True only from a posted MailAllow field. It then overwrites
                ' bAllowPasscodeviaEmail, so leaving it unposted turns email delivery off.
                bMailAllow = False
            Case "GUI"
                EnvironmentConfig.bPrivateMobileGUI = True
                EnvironmentConfig.bOffLineAdminGUI = False
                AppEnvironment.bRadiusAttribGUI = False
                AppEnvironment.bRecipientAdminGUI = False
            Case "HELPDESK"
                EnvironmentConfig.bHelpdesk_Allow_Mobile = False
                EnvironmentConfig.bHelpdesk_Enabled = False
            Case "DEPLOY"
                EnvironmentConfig.bGroupDeployDefaultICE = False
                EnvironmentConfig.bGroupDeployEnable = False
                ' These are local copies only. In DEPLOY they steer the default-mode upgrade and
                ' the conflict check.
                bRealTimeChecked = False
                bThreeCodesChecked = False
                EnvironmentConfig.bGroupDeployDefaultIncludeWeeKEnds = False
                EnvironmentConfig.bGroupDeploySentAtEnrol = False
                EnvironmentConfig.bGroupDeployNested = False
            Case "ICE"
                bICEenabled = False
            Case "INTEGRATED"
                EnvironmentConfig.bMSPasswordUpdate = False
                AppEnvironment.bSophosSafeguardUpdate = False
            Case "LOCKOUT"
                EnvironmentConfig.bDisableEnrolAllow = False
                EnvironmentConfig.bDisableInactiveAllow = False
                AppEnvironment.bNotifyUserAdminDisabled = False
            Case "LOGGING"
                AppEnvironment.bUseEventlog = False
                AppEnvironment.bUseSyslog = False
            Case "SECURPASSWORD"
                EnvironmentConfig.bPassword_Enabled = False
                EnvironmentConfig.bPassword_Expiry_Warning = False
                EnvironmentConfig.bUse_Secret_Questions = False
                EnvironmentConfig.bPassword_Complexity_Lower = False
                EnvironmentConfig.bPassword_Complexity_Upper = False
                EnvironmentConfig.bPassword_Complexity_Number = False
                EnvironmentConfig.bPassword_Complexity_Other = False
            Case "SECURMAIL"
                EnvironmentConfig.bSecMail_OneTimeAllowed = False
                EnvironmentConfig.bSecMail_StoreAllowed = False
                EnvironmentConfig.bSecMail_RecordedAllowed = False
                EnvironmentConfig.bSecMail_RecordedAlways = False
                EnvironmentConfig.bSecMail_PromptPassword = False
                EnvironmentConfig.bSecMail_PromptMobile = False
                EnvironmentConfig.bSecMail_Complexity_Upper = False
                EnvironmentConfig.bSecMail_Complexity_Lower = False
                EnvironmentConfig.bSecMail_Complexity_Number = False
                EnvironmentConfig.bSecMail_Complexity_Other = False
                AppEnvironment.bSecMail_AuthSenderPasscode = False
            Case "TMPCODE"
                EnvironmentConfig.bTmpCodeAllowed = False
                EnvironmentConfig.bStaticCodeAllowed = False
            Case "MOBILE"
                EnvironmentConfig.bEnrolMobilePrivate = False
            Case "PIN"
                EnvironmentConfig.bPinDigitsOnly = False
            Case "RESTAPI"
                AppEnvironment.bRESTEnabled = False
            Case "URL"
            Case "EMAIL"
                AppEnvironment.bMailUseSSL = False
        End Select
        Dim sPass1 As String = ""
        Dim sPass2 As String = ""
        ' Opens a batch of ini writes, closed after the leave label. The URL branch closes and
        ' reopens it around its writes to local.ini.
        inifile.beginMultiUpdate()

        Select Case sAdminType
            Case "LICENCE"
                ' Each TryUpdateConfigVariableAndINI call pairs an in-memory setting with an ini
                ' key and a posted field name, in that order. The INTEGRATED branch shows this: it
                ' tests nvQuery("PassAutoWindows") before passing that name third.
                ' TryUpdateConfigVariable takes only the setting and the field; its ini write,
                ' where there is one, is a separate inifile.update below.
                TryUpdateConfigVariableAndINI(AppEnvironment.bQuotaEnabled, "QuotaEnabled", "QuotaEnabled", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sQuotaMax, "QuotaMax", "QuotaMax", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sQuotaICEMax, "QuotaICEMax", "QuotaICEMax", False, False)
                ' A licence is processed only when one was posted. bLicenseChanged becomes True
                ' when the stored licence still differs from the entered one after UpdateLicence
                ' has run.
                If Not IsNullOrBlank(nvQuery, "License") Then

                    sEnteredLicense = nvQuery("License")
                    UpdateLicence(sEnteredLicense)
                    If AppEnvironment.sLicense <> sEnteredLicense Then
                        bLicenseChanged = True
                    End If
                End If

            Case "TOKENTYPES"
                ' These enrolment switches are only copied into memory here. Each one reaches the
                ' ini file further down, and only while its code type is allowed. For example,
                ' EnrolEmail is written only while passcodes by email are allowed.
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolPreload, "enrolpreload", False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolRealTime, "enrolrealtime", False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolDayCode, "enroldaycode", False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolSoftToken, "enrolsofttoken", False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolVoiceCall, "enrolvoicecall", False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolEmail, "enrolemail", False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolSMS, "enrolsms", False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolThreeCodes, "enrolthreecodes", False)

                ' The allow switches for each code type are saved to the ini file at once. Their
                ' enrolment counterparts wait for the checks below.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bRealTimeCodes, "RealTimeCodes", "allowrealtime", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bRealTimeDefault, "realtimedefault", False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sRealTimeChallenge, "RealTimeChallenge", "passcodeprompt", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSoftTokenAllowed, "SoftTokenAllowed", "allowsofttoken", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bSofttokenIncludeDomain, "softtokenincludedomain", False)
                TryUpdateConfigVariable(EnvironmentConfig.bSofttoken60Seconds, "softtoken60seconds", False)
                TryUpdateConfigVariable(EnvironmentConfig.bSofttokenSimPin, "softtokensimpin", False)
                TryUpdateConfigVariable(EnvironmentConfig.bOneSwipeAllowOffLine, "oneswipeallowoffline", False)
                TryUpdateConfigVariable(EnvironmentConfig.bOneSwipeAllowOnLine, "oneswipeallowonline", False)
                TryUpdateConfigVariable(EnvironmentConfig.bOneSwipeAllowNFC, "oneswipenfc", False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iOneSwipeOnlineTimeout, "OneSwipeOnlineTimeout", "oneswipeonlinetimeout", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sSoftTokenDisplayName, "SoftTokenDisplayName", "softtokendisplayname", True, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bAllowAutoEnrol, "AllowAutoEnrol", "EnrolAutoComplete", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bOneTimePreLoadAllowed, "allowpreload", False)
                TryUpdateConfigVariable(EnvironmentConfig.bSoftTokenAllowLaptop, "allowlaptop", False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bVoiceCallAllowed, "VoiceCallAllowed", "allowvoicecall", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bAllowPasscodeviaSMS, "AllowPasscodeviaSMS", "SMSAllow", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bOneTimeThreeCodesAllowed, "OneTimeThreeCodesAllowed", "allowthreecodes", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bDayCodeAllowed, "DayCodeAllowed", "allowdaycode", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iStartTime, "DayCodeStartTime", "StartTime", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sDays, "DayCodePeriod", "DayPeriod", False, False)
                ' The day-code maximum is capped in the posted data before it is saved. A posted
                ' 150 becomes "99" and sets a message; 60 passes unchanged.
                If nvQuery("DayCodeMax") IsNot Nothing AndAlso Int(nvQuery("DayCodeMax")) > 99 Then
                    sMessage = "DayCode Maximum Days Can't be Larger Than 99"
                    nvQuery("DayCodeMax") = "99"
                End If
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sDayCodeMax, "DayCodeMax", "DayCodeMax", False, False)


                ' This is assigned straight from the posted text, so the field must hold a value
                ' VB can convert to Boolean, such as "True" or "False".
                If Not IsNullOrBlank(nvQuery, "OnlySendNextDayCodeIfUsed") Then
                    EnvironmentConfig.bOnlySendNextDayCodeIfUsed = nvQuery("OnlySendNextDayCodeIfUsed")
                End If

                If Not IsNullOrBlank(nvQuery, "MailAllow") Then
                    bMailAllow = nvQuery("MailAllow")
                End If
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bAllowYubikey, "AllowYubikey", "allowyubikey", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bEnrolYubikey, "enrolyubikey", False)
                If Not IsNullOrBlank(nvQuery, "UseRealTime") Then
                    bRealTimeChecked = nvQuery("UseRealTime")
                End If
                If Not IsNullOrBlank(nvQuery, "UseThreeCodes") Then
                    bThreeCodesChecked = nvQuery("UseThreeCodes")
                End If
                If Not EnvironmentConfig.bAllowPasscodeviaEmail And bMailAllow Then
                    sMessage2 = "Warning, Sending Passcodes via email requires you to trust the delivery and storage of these email messages"
                End If
                EnvironmentConfig.bAllowPasscodeviaEmail = bMailAllow
                inifile.update("AllowPasscodeviaEmail", EnvironmentConfig.bAllowPasscodeviaEmail, "")

                ' With neither SMS nor email allowed, each code type that depends on them gives an
                ' error. The ElseIf chain reports only the first one that is on, in this order:
                ' preload, three codes, real time, day code. That text replaces the zero footprint
                ' error. The values are already saved either way.
                If Not EnvironmentConfig.bAllowPasscodeviaSMS And Not EnvironmentConfig.bAllowPasscodeviaEmail Then
                    If Not IsNullOrBlank(nvQuery, "ZeroFootprint") AndAlso nvQuery("ZeroFootprint") Then

                        sMessage = "Error, Zero Footprint requires either ""Send via SMS"" or ""Send via Email"" to be checked"

                    End If
                    If EnvironmentConfig.bOneTimePreLoadAllowed Then
                        sMessage = "Error, PreLoad Codes requires either ""Send via SMS"" or ""Send via Email"" to be checked"

                    ElseIf EnvironmentConfig.bOneTimeThreeCodesAllowed Then
                        sMessage = "Error, Three Codes requires either ""Send via SMS"" or ""Send via Email"" to be checked"

                    ElseIf EnvironmentConfig.bRealTimeCodes Then
                        sMessage = "Error, Real Time Codes requires either ""Send via SMS"" or ""Send via Email"" to be checked"

                    ElseIf EnvironmentConfig.bDayCodeAllowed Then
                        sMessage = "Error, Day Code requires either ""Send via SMS"" or ""Send via Email"" to be checked"

                    End If
                End If

                mydebug.message("a", "goUPDATECONF.Allow Passcode via Email=" & EnvironmentConfig.bAllowPasscodeviaEmail, "")
                ' bnotokentype is True when neither SMS nor email delivery is allowed. The
                ' enrolment flags below are then not written to the ini file, so their stored
                ' values stay as they were.
                Dim bnotokentype As Boolean = Not EnvironmentConfig.bAllowPasscodeviaSMS And Not EnvironmentConfig.bAllowPasscodeviaEmail
                If EnvironmentConfig.bAllowPasscodeviaEmail And Not bnotokentype Then
                    inifile.update("EnrolEmail", EnvironmentConfig.bEnrolEmail, "")
                End If
                If EnvironmentConfig.bAllowPasscodeviaSMS And Not bnotokentype Then
                    inifile.update("EnrolSMS", EnvironmentConfig.bEnrolSMS, "")
                End If
                If EnvironmentConfig.bOneTimeThreeCodesAllowed And Not bnotokentype Then
                    inifile.update("EnrolThreeCodes", EnvironmentConfig.bEnrolThreeCodes, "")
                End If
                If EnvironmentConfig.bRealTimeCodes And Not bnotokentype Then
                    inifile.update("RealTimeDefault", EnvironmentConfig.bRealTimeDefault, "")
                    inifile.update("EnrolRealTime", EnvironmentConfig.bEnrolRealTime, "")
                End If
                ' Written unconditionally, unlike the enrolment flags around it.
                inifile.update("OneTimePreLoadAllowed", EnvironmentConfig.bOneTimePreLoadAllowed, "")

                If EnvironmentConfig.bOneTimePreLoadAllowed And Not bnotokentype Then
                    inifile.update("EnrolPreload", EnvironmentConfig.bEnrolPreload, "")

                End If
                If EnvironmentConfig.bDayCodeAllowed And Not bnotokentype Then
                    inifile.update("EnrolDayCode", EnvironmentConfig.bEnrolDayCode, "")
                    inifile.update("OnlySendNextDayCodeIfUsed", EnvironmentConfig.bOnlySendNextDayCodeIfUsed, "")
                End If
                ' Soft-token sub-settings are checked and written only while soft tokens are
                ' allowed. Otherwise their ini values stay as stored.
                If EnvironmentConfig.bSoftTokenAllowed Then
                    ' OneSwipe online is checked only when it has just been turned on. If app PIN
                    ' protection is on, it is refused and switched off. Otherwise the admin is
                    ' warned about RADIUS timeouts: a 30-second OneSwipe timeout gives "40 seconds
                    ' or longer". The compatibility check after this can still refuse it, and its
                    ' message then wins.
                    If Not bOldOneSwipeAllowOnLine AndAlso EnvironmentConfig.bOneSwipeAllowOnLine Then
                        If EnvironmentConfig.bSofttokenSimPin Then
                            sMessage = "ERROR, you can't enable OneSwipe Online when Protect App with Touch ID or Pin is selected"
                            EnvironmentConfig.bOneSwipeAllowOnLine = False
                        Else
                            sMessage = "OK, Warning OneSwipe Push requires all RADIUS client timeouts to be " & (EnvironmentConfig.iOneSwipeOnlineTimeout + 10) & " seconds or longer"
                        End If
                        If EnvironmentConfig.bSoftTokenGoogle Then
                            sMessage = "ERROR, you can't enable OneSwipe Online when Google Compatibility is set, try setting SoftTokenGoogle=False in server.ini"
                            EnvironmentConfig.bOneSwipeAllowOnLine = False
                        End If
                    End If
                    ' This is the reverse conflict: PIN protection just turned on while OneSwipe
                    ' online is on gets reverted. Together with the check above, at most one of
                    ' the two ends up on whenever either was newly enabled.
                    If Not bOldSofttokenSimPin And EnvironmentConfig.bSofttokenSimPin And EnvironmentConfig.bOneSwipeAllowOnLine Then
                        sMessage = "ERROR you can't enable Protect App with Touch ID or PIN when OneSwipe Online is selected"
                        EnvironmentConfig.bSofttokenSimPin = False
                    End If
                    inifile.update("SoftTokenAllowLaptop", EnvironmentConfig.bSoftTokenAllowLaptop, "")
                    inifile.update("SofttokenIncludeDomain", EnvironmentConfig.bSofttokenIncludeDomain, "")
                    inifile.update("Softtoken60Seconds", EnvironmentConfig.bSofttoken60Seconds, "")
                    inifile.update("SofttokenSimPin", EnvironmentConfig.bSofttokenSimPin, "")
                    inifile.update("OneSwipeAllowOnLine", EnvironmentConfig.bOneSwipeAllowOnLine, "")
                    inifile.update("OneSwipeAllowNFC", EnvironmentConfig.bOneSwipeAllowNFC, "")
                    inifile.update("OneSwipeAllowOffLine", EnvironmentConfig.bOneSwipeAllowOffLine, "")
                    inifile.update("EnrolSoftToken", EnvironmentConfig.bEnrolSoftToken, "")
                End If
                If EnvironmentConfig.bVoiceCallAllowed Then
                    inifile.update("EnrolVoiceCall", EnvironmentConfig.bEnrolVoiceCall, "")
                End If
                ' Voice-call and Yubikey enrolment flags are written only while the matching type
                ' is allowed.
                If EnvironmentConfig.bAllowYubikey Then
                    inifile.update("EnrolYubikey", EnvironmentConfig.bEnrolYubikey, "")
                End If
                ' These only adjust the in-memory default; RealTimeDefault was already written
                ' above. Preload off with real time on leaves it True. Real time off always ends
                ' False, because that check runs last.
                If EnvironmentConfig.bOneTimePreLoadAllowed = False Then
                    EnvironmentConfig.bRealTimeDefault = True
                End If
                If EnvironmentConfig.bRealTimeCodes = False Then
                    EnvironmentConfig.bRealTimeDefault = False
                End If
                ' Raised when none of the listed code types is enabled. SMS is not in this list.
                ' This text replaces any earlier message.
                If EnvironmentConfig.bOneTimePreLoadAllowed = False And EnvironmentConfig.bRealTimeCodes = False And EnvironmentConfig.bDayCodeAllowed = False And EnvironmentConfig.bSoftTokenAllowed = False And EnvironmentConfig.bVoiceCallAllowed = False And EnvironmentConfig.bAllowPasscodeviaEmail = False Then
                    sMessage = "Error, You Must Select At Least One Token Type"
                End If

            Case "INTEGRATED"
                ' When the PIN source is WINDOWS, the posted PassAutoWindows value is forced to
                ' False. The value applied by the next call is then False.
                If Not IsNullOrBlank(nvQuery, "PassAutoWindows") Then
                    If EnvironmentConfig.sPinSource = "WINDOWS" Then
                        sMessage = "Pin Managment settings must be set to LorviLin"
                        nvQuery("PassAutoWindows") = False
                    Else
                        ' The send-next-day-code-if-used option is cleared in memory only; this
                        ' branch does not write it to the ini file.
                        EnvironmentConfig.bOnlySendNextDayCodeIfUsed = False
                    End If
                End If

                TryUpdateConfigVariableAndINI(EnvironmentConfig.bMSPasswordUpdate, "Microsoft_Password_Updated", "PassAutoWindows", False, False)
                mydebug.message("a", "goUPDATECONF.Direct Password Control For Windows=" & EnvironmentConfig.bMSPasswordUpdate, "")
                ' The next sync option is accepted only after Windows password sync is on.
                ' Otherwise its posted value is forced to False before it is applied.
                If Not IsNullOrBlank(nvQuery, "PassAutoSophosEnable") Then
                    If Not EnvironmentConfig.bMSPasswordUpdate Then
                        sMessage = "Pin and Passcode Sync To User's Password MUST be enabled first"
                        nvQuery("PassAutoSophosEnable") = False
                    Else
                        EnvironmentConfig.bOnlySendNextDayCodeIfUsed = False
                    End If
                End If
                TryUpdateConfigVariableAndINI(AppEnvironment.bSophosSafeguardUpdate, "SophosSafeguardUpdate", "PassAutoSophosEnable", False, False)
                mydebug.message("a", "goUPDATECONF.Direct Password Control For Sophos Safeguard=" & AppEnvironment.bSophosSafeguardUpdate, "")
                TryUpdateConfigVariableAndINI(AppEnvironment.sSophosAdminUser, "SophosAdminUser", "PassAutoSophosUserID", False, False)

                ' The two password fields are read only when posted. An empty first field leaves
                ' the stored security officer password untouched, and a mismatch stores nothing.
                If Not IsNullOrBlank(nvQuery, "PassAutoSophosPassword1") Then
                    sPass1 = nvQuery("PassAutoSophosPassword1")
                    mydebug.message("a", "goUPDATECONF.Direct Password Control For Sophos Safeguard Password=", "")
                End If
                If Not IsNullOrBlank(nvQuery, "PassAutoSophosPassword2") Then
                    sPass2 = nvQuery("PassAutoSophosPassword2")
                    mydebug.message("a", "goUPDATECONF.Direct Password Control For Sophos Safeguard Password2=", "")
                End If

                If sPass1 <> "" Then
                    If sPass1 <> sPass2 Then
                        sMessage = "Error, Safeguard Security Officer Passwords Do Not Match"
                        mydebug.message("a", "goUPDATECONF.Error, Safeguard Security Officer Passwords do not match", "")
                    Else
                        Dim sPassSafeguardSO As String

                        ' Stored encrypted with the application key. The same ciphertext goes to
                        ' the ini file and to AppEnvironment, where the login test below decrypts
                        ' it.
                        sPassSafeguardSO = _aesCipher.EncryptStrStr(sPass1, AppEnvironment.sKey, True)

                        mydebug.message("a", "goUPDATECONF.Direct Password Control For Sophos Safeguard Admin User Password (Encypted)=", sPassSafeguardSO)
                        inifile.update("SophosAdminPassword", sPassSafeguardSO, "")
                        AppEnvironment.sSophosAdminPassword = sPassSafeguardSO

                    End If
                End If

            Case "LOCKOUT"
                ' Lockout thresholds and day counts are copied as posted, with no range checks in
                ' this method.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iMaxFailedLogin, "MaxFailedLogin", "MAXFAILEDLOGINS", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.bNotifyUserAdminDisabled, "NotifyUserAdminDisabled", "NotifyUserAdminDisabled", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bDisableInactiveAllow, "DisableInactiveAllow", "DisableInactiveAllow", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iDisableInactiveDays, "DisableInactiveDays", "DisableInactiveDays", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iDisableInactivePrewarnDays, "DisableInactivePrewarnDays", "DisableInactivePrewarnDays", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bDisableEnrolAllow, "DisableEnrolAllow", "DisableEnrolAllow", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iDisableEnrolDays, "DisableEnrolDays", "DisableEnrolDays", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iDisableEnrolPrewarnDays, "DisableEnrolPrewarnDays", "DisableEnrolPrewarnDays", False, False)

            Case "GUI"
                TryUpdateConfigVariableAndINI(AppEnvironment.bRecipientAdminGUI, "RecipientAdminGUI", "RecipientAdminGUI", False, False)
                ' The form field reads the opposite way to the stored PrivateMobileGUI setting, so
                ' a posted True is flipped to False before it is applied. The baseline above is
                ' True for the same reason.
                If Not IsNullOrBlank(nvQuery, "GUIPrivateMobile") Then
                    mydebug.message("a", "goUPDATECONF.query GUIPrivateMobile=" & nvQuery("GUIPrivateMobile"), "")
                    nvQuery("GUIPrivateMobile") = Not CBool(nvQuery("GUIPrivateMobile"))
                End If
                mydebug.message("a", "goUPDATECONF.query GUIPrivateMobile=" & nvQuery("GUIPrivateMobile"), "")

                TryUpdateConfigVariableAndINI(EnvironmentConfig.bPrivateMobileGUI, "PrivateMobileGUI", "GUIPrivateMobile", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bOffLineAdminGUI, "OffLineAdminGUI", "GUIOffLine", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.bRadiusAttribGUI, "RadiusAttribGUI", "GUIRadiusAttrib", False, False)

            Case "HELPDESK"
                ' HelpdeskMobileAllow reaches the ini file only while the help desk is enabled.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bHelpdesk_Enabled, "Helpdesk_Enabled", "HelpdeskAllow", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iHelpdesk_Tmpcode_Max, "Helpdesk_Tmpcode_Max", "maxtmpdays", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iHelpdesk_Days_Between_logon, "Helpdesk_Days_Between_logon", "daysbetweenlogon", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bHelpdesk_Allow_Mobile, "HelpdeskMobileAllow", False)

                If EnvironmentConfig.bHelpdesk_Enabled Then
                    mydebug.message("a", "goUPDATECONF.Helpdesk Allow Mobile=" & EnvironmentConfig.bHelpdesk_Allow_Mobile, "")
                    inifile.update("Helpdesk_Allow_Mobile", EnvironmentConfig.bHelpdesk_Allow_Mobile, "")
                End If

            Case "DEPLOY"
                ' The Add Group button posts btnSource. The request is handed to the group search
                ' for this domain and the method returns at once, so no setting of this section is
                ' saved and no redirect is sent from here.
                If Not IsNullOrBlank(nvQuery, "btnSource") Then
                    sMessage = ""
                    mydebug.message("a", "goUPDATECONF.Group Deploy Add Group button pressed", "")
                    goGROUPSEARCH(sSubDomain)
                    Exit Sub
                End If

                If Not IsNullOrBlank(nvQuery, "UseRealTime") Then
                    bRealTimeChecked = nvQuery("UseRealTime")
                End If
                If Not IsNullOrBlank(nvQuery, "UseThreeCodes") Then
                    bThreeCodesChecked = nvQuery("UseThreeCodes")
                End If
                ' The check interval is stored under domain "1" whatever domain is being edited.
                ' The ini target is switched for this one write and then restored. Values under 5
                ' minutes are still saved, with a warning; for example, 3 is stored and warned
                ' about.
                If Not IsNullOrBlank(nvQuery, "DeployInterval") Then
                    AppEnvironment.iGroupDeployInterval = nvQuery("DeployInterval")
                    mydebug.message("a", "goUPDATECONF.Group Deploy Interval=" & AppEnvironment.iGroupDeployInterval, "")
                    If AppEnvironment.iGroupDeployInterval < 5 Then
                        sMessage = "Warning, ""Check For Changes"" is not recommended below 5 minutes"
                    End If
                    inifile.iDomainNumber = domainnumber("1")
                    inifile.update("GroupDeployInterval", AppEnvironment.iGroupDeployInterval, "")
                    inifile.iDomainNumber = domainnumber(sSubDomain)
                End If

                ' After URL decoding, DeployCheck holds "<domain>@<group>": "2@Sales" gives group
                ' "Sales". Only the group part is saved.
                If Not IsNullOrBlank(nvQuery, "DeployCheck") Then
                    sGroupDeployCheck = nvQuery("DeployCheck")

                    sGroupDeployCheck = seURLDecode(sGroupDeployCheck)
                    Dim sDomainName As String
                    sDomainName = Left(sGroupDeployCheck, InStr(sGroupDeployCheck, "@") - 1)
                    sGroupDeployAdd = Mid(sGroupDeployCheck, InStr(sGroupDeployCheck, "@") + 1)
                    If sDomainName = "1" Then
                        sDomainName = ""
                    End If

                    mydebug.message("a", "goUPDATECONF.Adding group=" & sGroupDeployAdd, "")
                    ' The group name goes to the ini file and to memory at once, with no lookup in
                    ' the directory.
                    inifile.update("GroupDeployGroupName", sGroupDeployAdd, "")
                    EnvironmentConfig.sGroupDeployGroupName = sGroupDeployAdd
                End If

                ' Deploy switches and defaults go to memory first. Which of them reach the ini
                ' file depends on whether deploy is enabled.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iGroupDeployDefaultDays, "GroupDeployDefaultDays", "DeployDays", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bGroupDeployEnable, "DeployAllow", False)
                TryUpdateConfigVariable(EnvironmentConfig.bGroupDeployNested, "groupdeploynest", False)
                TryUpdateConfigVariable(EnvironmentConfig.bGroupDeployDefaultIncludeWeeKEnds, "IncludeWeekEnds", False)
                TryUpdateConfigVariable(EnvironmentConfig.bGroupDeploySentAtEnrol, "DeploySendAtEnrol", False)
                TryUpdateConfigVariable(EnvironmentConfig.bGroupDeployDefaultICE, "ICEAllow", False)
                TryUpdateConfigVariable(EnvironmentConfig.sGroupDeployDefaultSendTo, "GroupDeploySendTo", False)
                TryUpdateConfigVariable(EnvironmentConfig.sGroupDeployDefaultMode, "GroupDeployMode", False)
                mydebug.message("a", "goUPDATECONF.Group Deploy Enabled=" & EnvironmentConfig.bGroupDeployEnable, "")
                ' With group deploy on, a missing mail host or group name sets
                ' bdisableICEgroupdeploy. That forces GroupDeployEnable back to False after the
                ' leave label, overriding the True written here. Ticking both real time and three
                ' codes only reports an error.
                If EnvironmentConfig.bGroupDeployEnable Then
                    If AppEnvironment.sMailHost = "" Then
                        sMessage = "ERROR, eMail server host needs adding in Config"
                        bdisableICEgroupdeploy = True
                    End If
                    If EnvironmentConfig.sGroupDeployGroupName = "" Then
                        sMessage = "ERROR, you must set a group by pressing the ""Change Group"" button"
                        bdisableICEgroupdeploy = True
                    End If
                    If bRealTimeChecked And bThreeCodesChecked Then
                        sMessage = "ERROR, you can not select both Three Codes and Use Real Time"
                    End If
                    inifile.update("GroupDeployEnable", EnvironmentConfig.bGroupDeployEnable, "")
                    mydebug.message("a", "goUPDATECONF.Group Deploy ICE=" & EnvironmentConfig.bGroupDeployDefaultICE, "")
                    inifile.update("GroupDeployDefaultICE", EnvironmentConfig.bGroupDeployDefaultICE, "")
                    inifile.update("GroupDeployDefaultSendTo", EnvironmentConfig.sGroupDeployDefaultSendTo, "")
                    ' A ONETIME default mode is upgraded by the posted choice. Real time is tested
                    ' first, so with both boxes ticked, ONETIME becomes REALTIME and the
                    ' three-codes test no longer matches. Any other mode is kept.
                    If bRealTimeChecked And EnvironmentConfig.sGroupDeployDefaultMode = "ONETIME" Then
                        EnvironmentConfig.sGroupDeployDefaultMode = "REALTIME"
                    End If
                    If bThreeCodesChecked And EnvironmentConfig.sGroupDeployDefaultMode = "ONETIME" Then
                        EnvironmentConfig.sGroupDeployDefaultMode = "THREECODES"
                    End If
                    inifile.update("GroupDeployDefaultMode", EnvironmentConfig.sGroupDeployDefaultMode, "")
                    mydebug.message("a", "goUPDATECONF.GroupDeployDefaultIncludeWeeKEnds=" & EnvironmentConfig.bGroupDeployDefaultIncludeWeeKEnds, "")
                    inifile.update("GroupDeployDefaultIncludeWeeKEnds", EnvironmentConfig.bGroupDeployDefaultIncludeWeeKEnds, "")
                    inifile.update("GroupDeploySentAtEnrol", EnvironmentConfig.bGroupDeploySentAtEnrol, "")
                    inifile.update("GroupDeployNested", EnvironmentConfig.bGroupDeployNested, "")
                Else
                    inifile.update("GroupDeployEnable", EnvironmentConfig.bGroupDeployEnable, "")
                End If


            Case "SECURPASSWORD"
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iPassword_Expiry_Notice, "Password_Expiry_Notice", "SecurPasswordDays", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iPassword_MinLength, "Password_MinLength", "SecurPasswordMinLength", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iPassword_Age, "Password_Age", "SecurPasswordAge", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sPassword_Attribute_Prompt, "Password_Attribute_Prompt", "prompt1", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sPassword_Attribute2_Prompt, "Password_Attribute2_Prompt", "prompt2", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sPassword_Attribute3_Prompt, "Password_Attribute3_Prompt", "prompt3", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sPassword_Attribute, "Password_Attribute", "Attribute1", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sPassword_Attribute2, "Password_Attribute2", "Attribute2", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sPassword_Attribute3, "Password_Attribute3", "Attribute3", False, False)
                ' Password_Enabled is saved directly. The complexity, warning and secret-question
                ' switches are only copied into memory for the conditional writes below.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bPassword_Enabled, "Password_Enabled", "SecurPasswordAllow", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bPassword_Complexity_Lower, "SecurPasswordLower", False)
                TryUpdateConfigVariable(EnvironmentConfig.bPassword_Complexity_Upper, "SecurPasswordUpper", False)
                TryUpdateConfigVariable(EnvironmentConfig.bPassword_Complexity_Number, "SecurPasswordNumber", False)
                TryUpdateConfigVariable(EnvironmentConfig.bPassword_Complexity_Other, "SecurPasswordOther", False)
                TryUpdateConfigVariable(EnvironmentConfig.bPassword_Expiry_Warning, "SecurPasswordWarning", False)
                TryUpdateConfigVariable(EnvironmentConfig.bUse_Secret_Questions, "SecretQuestionAllow", False)
                If EnvironmentConfig.bPassword_Enabled Then
                    mydebug.message("a", "goUPDATECONF.SecurPassword Use Secret Questions=" & EnvironmentConfig.bUse_Secret_Questions, "")
                    inifile.update("Password_Use_Secret_Questions", EnvironmentConfig.bUse_Secret_Questions, "")
                    ' With secret questions on, the attribute and prompt keys written by the calls
                    ' above are blanked. This must come after those calls, or they would replace
                    ' the blanks.
                    If EnvironmentConfig.bUse_Secret_Questions Then
                        inifile.update("Password_Attribute", "", "")
                        inifile.update("Password_Attribute2", "", "")
                        inifile.update("Password_Attribute3", "", "")
                        inifile.update("Password_Attribute_Prompt", "", "")
                        inifile.update("Password_Attribute2_Prompt", "", "")
                        inifile.update("Password_Attribute3_Prompt", "", "")
                    End If
                    mydebug.message("a", "goUPDATECONF.SecurPassword Use Exiry Warning=" & EnvironmentConfig.bPassword_Expiry_Warning, "")
                    inifile.update("Password_Expiry_Warning", EnvironmentConfig.bPassword_Expiry_Warning, "")
                    inifile.update("Password_Complexity_Lower", EnvironmentConfig.bPassword_Complexity_Lower, "")
                    inifile.update("Password_Complexity_Upper", EnvironmentConfig.bPassword_Complexity_Upper, "")
                    inifile.update("Password_Complexity_Number", EnvironmentConfig.bPassword_Complexity_Number, "")
                    inifile.update("Password_Complexity_Other", EnvironmentConfig.bPassword_Complexity_Other, "")
                End If

                ' The password feature needs an LDAPS connection. This domain's first LDAP server
                ' string must contain ":636", or an error is shown; the settings stay saved either
                ' way.
                If EnvironmentConfig.bPassword_Enabled Then
                    seldap.remoteldap(iSubDomainNumber)
                    mydebug.message("a", "goUPDATECONF,seldap.sLdapServer1=" & seldap.sLdapServer1, "")
                    If InStr(seldap.sLdapServer1, ":636") = 0 Then
                        sMessage = "Error, LDAP connections must use SSL try running Advanced Config and selecting it in the Directory Server Details section"
                    End If
                End If

            Case "SECURMAIL"
                ' Secure mail switches and time-to-live values are copied as posted. The switches
                ' start from the False baseline set above.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_OneTimeAllowed, "SecMail_OneTimeAllowed", "SecMailOneTimeAllowed", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_StoreAllowed, "SecMail_StoreAllowed", "SecMail_StoreAllowed", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_RecordedAllowed, "SecMail_RecordedAllowed", "SecMailRecordedAllowed", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_RecordedAlways, "SecMail_RecordedAlways", "SecMailRecordedAlways", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_PromptPassword, "SecMail_PromptPassword", "SecMailPromptPassword", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iSecMail_MinLength, "SecMail_MinLength", "SecMailMinLength", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_Complexity_Upper, "SecMail_Complexity_Upper", "SecMailComplexityUpper", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_Complexity_Lower, "SecMail_Complexity_Lower", "SecMailComplexityLower", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_Complexity_Number, "SecMail_Complexity_Number", "SecMailComplexityNumber", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_Complexity_Other, "SecMail_Complexity_Other", "SecMailComplexityOther", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bSecMail_PromptMobile, "SecMail_PromptMobile", "SecMailPromptMobile", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.bSecMail_AuthSenderPasscode, "SecMail_AuthSenderPasscode", "SecMail_AuthSenderPasscode", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.iMailTimeToLive, "MailTimeToLive", "MailTimeToLive", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.iMailStoredTimeToLive, "MailStoredTimeToLive", "MailStoredTimeToLive", False, False)


            ' The posted maximum is checked before anything is saved. A value above 99, such as
            ' 120, sets an error and none of the four temp-code settings are written; 99 passes.
            ' In that case the two switches keep the False baseline in memory.
            Case "TMPCODE"
                'Validate temp code max days. Don't allow this to be higher than 99.
                If (CDbl(nvQuery("TmpCodeMaxDays")) > 99) Then
                    sMessage = "Error: Maximum amount of days for a temp code is 99"
                Else
                    TryUpdateConfigVariableAndINI(EnvironmentConfig.bTmpCodeAllowed, "TmpCodeAllowed", "TmpCodeAllow", False, False)
                    TryUpdateConfigVariableAndINI(EnvironmentConfig.bStaticCodeAllowed, "StaticCodeAllowed", "StaticCodeAllow", False, False)
                    TryUpdateConfigVariableAndINI(EnvironmentConfig.sTMPCode_Return, "TMPCode_Return", "TmpCodeReturn", False, False)
                    TryUpdateConfigVariableAndINI(EnvironmentConfig.iTmpCodeMaxDays, "TmpCodeMaxDays", "TmpCodeMaxDays", False, False)
                End If

            Case "MIGRATE"
                ' The posted choice sets exactly one of the two flags for "LDAP" or "RADIUS" and
                ' clears both for any other value. An absent field keeps the loaded flags. Both
                ' flags are written either way.
                If Not IsNullOrBlank(nvQuery, "AuthUnmanagedUsers") Then
                    sTmpPassword = nvQuery("AuthUnmanagedUsers")
                    If sTmpPassword = "LDAP" Then
                        EnvironmentConfig.bAuthUnmanagedUsersLDAP = True
                        EnvironmentConfig.bAuthUnmanagedUsersRadius = False
                    ElseIf sTmpPassword = "RADIUS" Then
                        EnvironmentConfig.bAuthUnmanagedUsersLDAP = False
                        EnvironmentConfig.bAuthUnmanagedUsersRadius = True
                    Else
                        EnvironmentConfig.bAuthUnmanagedUsersLDAP = False
                        EnvironmentConfig.bAuthUnmanagedUsersRadius = False
                    End If
                End If
                inifile.update("AuthUnmanagedUsersLDAP", EnvironmentConfig.bAuthUnmanagedUsersLDAP, "")
                inifile.update("AuthUnmanagedUsersRadius", EnvironmentConfig.bAuthUnmanagedUsersRadius, "")
                ' The third-party RADIUS servers and ports are copied as posted. This branch does
                ' no reachability or range check.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sThirdPartyRadiusServer1, "ThirdPartyRadiusServer1", "RadiusServer1", True, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sThirdPartyRadiusServer2, "ThirdPartyRadiusServer2", "RadiusServer2", True, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iThirdPartyRadiusPort1, "ThirdPartyRadiusPort1", "RadiusPort1", True, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iThirdPartyRadiusPort2, "ThirdPartyRadiusPort2", "RadiusPort2", True, False)
                ' Both RADIUS secrets are encrypted from the posted fields and written on every
                ' save of this section, whether or not they were filled in.
                EnvironmentConfig.sThirdPartyRadiusSecret1 = _aesCipher.EncryptStrStr(nvQuery("RadiusSecret1"), AppEnvironment.sKey, True)
                EnvironmentConfig.sThirdPartyRadiusSecret2 = _aesCipher.EncryptStrStr(nvQuery("RadiusSecret2"), AppEnvironment.sKey, True)
                inifile.update("ThirdPartyRadiusSecret1", EnvironmentConfig.sThirdPartyRadiusSecret1, "")
                inifile.update("ThirdPartyRadiusSecret2", EnvironmentConfig.sThirdPartyRadiusSecret2, "")
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iThirdPartyRadiusTimeout1, "ThirdPartyRadiusTimeout1", "Radiustimeout1", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iThirdPartyRadiusTimeout2, "ThirdPartyRadiusTimeout2", "Radiustimeout2", False, False)

            Case "MOBILE"
                ' Mobile number settings are copied as posted, without validation in this method.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iMobileNumberMinLength, "MobileNumberMinLength", "MOBILEMIN", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sMobileNumberDefault, "MobileNumberDefault", "MobileNumberDefault0", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sMobileNumberRemoveBetween1, "MobileNumberRemoveBetween1", "MobileNumberRemoveBetween1", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sMobileNumberRemoveBetween2, "MobileNumberRemoveBetween2", "MobileNumberRemoveBetween2", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sMobileNumberRemoveChar, "MobileNumberRemoveChar", "MobileNumberRemoveChar", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sMobileNumberRemoveLeadingNumbers, "MobileNumberRemoveLeadingNumbers", "MobileNumberRemoveLeadingNumbers", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sMobileNumberReplaceLeadingNumber, "MobileNumberReplaceLeadingNumber", "MobileNumberReplaceLeadingNumber", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sMobileNumberTooShortCountryCode1, "MobileNumberTooShortCountryCode1", "MobileNumberTooShortCountryCode1", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iMobileNumberTooShortCCLength1, "MobileNumberTooShortCCLength1", "MobileNumberTooShortCCLength1", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.bEnrolMobilePrivate, "EnrolMobilePrivate", "EnrolMobilePrivate", False, False)

            Case "PIN"
                ' PIN source, length and character minimums are saved first, because the
                ' digits-only check below reads the new minimums.
                TryUpdateConfigVariableAndINI(EnvironmentConfig.sPinSource, "PinSource", "PinSource", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iPinLength, "PinLength", "PinLength", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iPinUpper, "PinUpper", "PinUpper", False, False)
                TryUpdateConfigVariableAndINI(EnvironmentConfig.iPinLower, "PinLower", "PinLower", False, False)
                TryUpdateConfigVariable(EnvironmentConfig.bPinDigitsOnly, "PinDigitsOnly", False)
                ' Digits-only is accepted only when the minimum upper and lower counts are both 0.
                ' Otherwise False is written to the ini file, while the in-memory value stays True
                ' for this request. For example, PinUpper 1 with the box ticked stores False and
                ' reports an error.
                If EnvironmentConfig.bPinDigitsOnly Then
                    If EnvironmentConfig.iPinLower = 0 And EnvironmentConfig.iPinUpper = 0 Then
                        inifile.update("PinDigitsOnly", EnvironmentConfig.bPinDigitsOnly, "")
                    Else
                        inifile.update("PinDigitsOnly", Not EnvironmentConfig.bPinDigitsOnly, "")
                        sMessage = "Error, Min Upper & Lower Characters Must Be 0 To Select PIN Must Be Digits"
                    End If
                Else
                    inifile.update("PinDigitsOnly", EnvironmentConfig.bPinDigitsOnly, "")
                End If

            Case "LOGGING"
                ' The logging switches and syslog target are saved before they are checked.
                TryUpdateConfigVariableAndINI(AppEnvironment.bUseEventlog, "UseEventLog", "UseEventLog", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.bUseSyslog, "UseSyslog", "UseSyslog", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.sSyslogServerAddress, "SyslogServerAddress", "SyslogServerAddress", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.sSyslogServerPort, "SyslogServerPort", "SyslogServerPort", False, False)
                ' The syslog address is checked only while syslog is on, and only after it has
                ' been saved. A bad address is therefore stored but reported. An empty value, the
                ' loopback address, or anything secommon.CheckValidIPAddress rejects each gives an
                ' error.
                If AppEnvironment.bUseSyslog Then
                    If AppEnvironment.sSyslogServerAddress = "" Then
                        mydebug.message("a", "goUPDATECONF.Syslog Server IP Address required", "")
                        sMessage = "Error, Syslog Server IP Address Required"
                    ElseIf AppEnvironment.sSyslogServerAddress = "127.0.0.1" Then
                        mydebug.message("a", "goUPDATECONF.Syslog Server Must Be Set To A Real Address Not Loop Back", "")
                        sMessage = "Error, Syslog Server Must Be Set To A Real Address Not Loop Back"
                    ElseIf secommon.CheckValidIPAddress(AppEnvironment.sSyslogServerAddress) Then
                        mydebug.message("a", "goUPDATECONF.IP Address entery checked out OK", "")
                        mydebug.message("a", "goUPDATECONF.sSyslogServerAddress=" & AppEnvironment.sSyslogServerAddress, "")
                    Else
                        mydebug.message("a", "goUPDATECONF.IP Address check failed, this is not an IP Address", "")
                        sMessage = "Error, SysLog Server IP Address does not appear to be a valid IP Address"
                    End If
                End If

            Case "ICE"
                Dim bUpdateAdmin As Boolean
                ' A posted ICEenabled sets the requested state. Otherwise the False baseline means
                ' a disable request.
                If Not IsNullOrBlank(nvQuery, "ICEenabled") Then
                    bICEenabled = nvQuery("ICEenabled")

                End If

                ' After URL decoding, the enable template must contain the $PASSCODE$ placeholder
                ' and be at most 160 characters; 160 passes, 161 is refused. A valid text
                ' overwrites smsice.txt in the SMS template folder. An invalid one leaves the file
                ' as it was.
                If Not IsNullOrBlank(nvQuery, "ICEMESSAGE1") Then
                    Dim sMessageRaw As String

                    sMessageRaw = nvQuery("ICEMESSAGE1")
                    sMessageRaw = seURLDecode(sMessageRaw)
                    mydebug.message("a", "goUPDATECONF.ice enable message=" & sMessageRaw, "")
                    If Not sMessageRaw.Contains("$PASSCODE$") Then
                        sMessage = "Error, Enable message must contain $PASSCODE$"
                    ElseIf sMessageRaw.Length > 160 Then
                        sMessage = "Error, Enable message is too long, must be less than 160 not " & sMessageRaw.Length
                    Else
                        mydebug.message("a", "goUPDATECONF.updating smsice.txt with " & sMessageRaw, "")
                        Dim aFile As System.IO.StreamWriter
                        aFile = New System.IO.StreamWriter(sSMSTemplate & "smsice.txt")
                        aFile.Write(sMessageRaw)
                        aFile.Close()
                    End If

                End If
                ' The disable template has only the length limit. When it fits, it overwrites
                ' smsicedisable.txt.
                If Not IsNullOrBlank(nvQuery, "ICEMESSAGE2") Then
                    Dim sMessageRaw As String

                    sMessageRaw = nvQuery("ICEMESSAGE2")
                    sMessageRaw = seURLDecode(sMessageRaw)
                    mydebug.message("a", "goUPDATECONF.ice disable message=" & sMessageRaw, "")
                    If sMessageRaw.Length > 160 Then
                        sMessage = "Error, Disable message is too long, must be less than 160 not " & sMessageRaw.Length
                    Else
                        mydebug.message("a", "goUPDATECONF.updating smsicedisable.txt with " & sMessageRaw, "")
                        Dim aFile As System.IO.StreamWriter
                        aFile = New System.IO.StreamWriter(sSMSTemplate & "smsicedisable.txt")
                        aFile.Write(sMessageRaw)
                        aFile.Close()
                    End If

                End If
                ' Here we setup ldap object for the primary domain
                mydebug.message("a", "goUPDATECONFIG.setting up for primary domain (1)", "")
                ' The ICE data lives on the primary domain (1), so LDAP is pointed there first. If
                ' that fails, the admin gets an error page and nothing below runs, including the
                ' redirect.
                If seldap.remoteldap(1) = False Then
                    Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                    Exit Sub
                End If

                Dim sIceBuffer As String
                ' sIceBuffer is a fixed-position string read from the admin user. Counting from 0,
                ' the code below treats character 25 as the ICE flag, 26-27 as two-digit used days
                ' and 34-38 as a five-digit day number. It copies 0-24, 28-33 and 39-44 unchanged.
                sIceBuffer = seldap.GetAdminData()
                mydebug.message("a", "goUPDATECONF.Existing Admin User Data=" & sIceBuffer, "")

                Dim sIceEnable As String
                ' This one character becomes both the flag in the rebuilt buffer and the content
                ' of the per-domain ICE control file.
                If bICEenabled Then
                    sIceEnable = "1"
                Else
                    sIceEnable = "0"
                End If


                ' The section's earlier message is replaced with "OK". Only the quota errors below
                ' can override it in this branch.
                sMessage = "OK"
                ' Today is counted in days from the fixed base Date2K and kept as a five-character
                ' string to fit the day field. For example, 9000 days gives "09000" and 10500
                ' gives "10500".
                Dim CurrentDateTime As DateTime = DateTime.Now
                Dim Date2K As New DateTime(630822816000000000)
                Dim tdate As DateTime = Now
                Dim bIceDays As Int64 = Microsoft.VisualBasic.DateDiff(Microsoft.VisualBasic.DateInterval.Day, Date2K, CurrentDateTime, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
                mydebug.message("a", "goUPDATECONF.Number Of Days After 1/1/2000= " & bIceDays, "")

                If bIceDays < 10000 Then
                    sDate = "0" & bIceDays
                Else
                    sDate = CStr(bIceDays)
                End If

                ' The admin user is rewritten only when the licence changed or ICE is being
                ' enabled with an accepted flag.
                bUpdateAdmin = False
                ' A changed licence zeroes the used-days and day fields while keeping the rest of
                ' the buffer, including the flag.
                If bLicenseChanged Then
                    log.Add(AuditLog.MessageType.Information, "System", "New License Detected Resetting ICE Used Days To 0", AuditLog.AlertType.None)
                    Dim sICEYear As String = "00"
                    Dim sICEMonth As String = "00000"
                    sIceBufferNew = sIceBuffer.Substring(0, 26) & sICEYear & sIceBuffer.Substring(28, 6) & sICEMonth & sIceBuffer.Substring(39, 6)
                    bUpdateAdmin = True
                End If
                ' This block runs only when ICE is being enabled and the stored flag is "0" or
                ' "#". Any other flag character, or a disable request, leaves the buffer unchanged
                ' unless the licence changed.
                If ((sIceBuffer.Substring(25, 1) = "0" And bICEenabled) Or (sIceBuffer.Substring(25, 1) = "#" And bICEenabled)) Then
                    'ICE currently enabled
                    Dim sUsedDays As String
                    Dim iUsedDays As Integer
                    bUpdateAdmin = True

                    Dim sICEMonth As String = sIceBuffer.Substring(34, 5)
                    mydebug.message("a", "goUPDATECONF.Existing Date=" & sICEMonth, "")
                    ' Used days are parsed from the two-digit field, so "07" gives 7.
                    iUsedDays = sIceBuffer.Substring(26, 2)
                    mydebug.message("a", "goUPDATECONF.Existing Used Days=" & iUsedDays, "")
                    dolicense("", True, "1")
                    Dim daysBetween As Long
                    ' The stored day field is an offset in days from ResetDeadLine. The date it
                    ' yields is used only in the quota error text.
                    Dim datedays As String = sIceBuffer.Substring(34, 5)
                    daysBetween = CLng(datedays)
                    Dim ICEresetdate As New DateTime
                    Dim ResetDeadLine As New DateTime(631139040000000000)
                    ICEresetdate = ResetDeadLine.AddDays(daysBetween)
                    mydebug.message("a", "goUPDATECONF.Reset Date=" & ICEresetdate.ToLongDateString(), "")

                    ' Enabling uses up one ICE day. With no days left, or a licence with no ICE
                    ' users, an error is set and the method jumps to leave. Neither LDAP nor the
                    ' ICE control file is changed, and the UPDATE_CONFIG file is not created.
                    If bICEenabled Then
                        ' we are enabling ICE for a used DAY CODE so check quota first
                        If lICEDaysRemaining < 1 Then
                            sMessage = "Error, You have used up all available ICE days until " & ICEresetdate.ToLongDateString
                            GoTo leave
                        End If

                        If sIceMaxUsers = "0" Then
                            sMessage = "Error, License Does Not Include Any ICE Users "
                            GoTo leave
                        End If
                        mydebug.message("a", "goUPDATECONF.Added one to used days", "")
                        iUsedDays = iUsedDays + 1

                        ' A day field of "00000" means no start day is stored yet, so today's day
                        ' number goes in. For example, "00000" becomes "09000" on day 9000. A
                        ' stored day is kept.
                        If sICEMonth = "00000" Then
                            sICEMonth = sDate
                        End If
                    End If


                    ' Used days are padded back to two characters for their field: 8 becomes "08",
                    ' and 12 stays "12".
                    If iUsedDays < 10 Then
                        sUsedDays = "0" & iUsedDays
                    Else
                        sUsedDays = iUsedDays
                    End If

                    mydebug.message("a", "goUPDATECONF.Used Days=" & sUsedDays, "")
                    ' The new buffer puts the requested flag at 25 and the updated days and day
                    ' fields after it. All other positions are copied from the buffer read above.
                    sIceBufferNew = sIceBuffer.Substring(0, 25) & sIceEnable & sUsedDays & sIceBuffer.Substring(28, 6) & sICEMonth & sIceBuffer.Substring(39, 6)


                    Dim sICEStatus As String = ""
                    If bICEenabled Then
                        sICEStatus = "Enabled"
                    Else
                        sICEStatus = "Disabled"
                    End If

                    ' Characters 31-36 of the old buffer go into the low-days notice. It is sent
                    ' when enabling with fewer than 8 days remaining.
                    If bICEenabled And lICEDaysRemaining < 8 Then
                        warnlorvilin("ICE " & sICEStatus & " For " & sIceBuffer.Substring(31, 6) & " Users Days Remaining=" & lICEDaysRemaining & " CustomerID=" & sCustomerID & " Customer=" & AppEnvironment.sCustomerName, False)
                    End If


                    log.Add(AuditLog.MessageType.Information, sAdministrator, "ICE " & sICEStatus, AuditLog.AlertType.None)
                End If

                If bUpdateAdmin Then
                    mydebug.message("a", "goUPDATECONF.Updated Admin User Data=" & sIceBufferNew, "")
                    ' The buffer is encrypted with the application key and cut to 64 characters
                    ' before it is written to the LDAP admin user. setldap signals failure with a
                    ' result starting "ERR". That failure is logged as a warning and does not stop
                    ' the rest.
                    sIceBufferNew = _aesCipher.EncryptASCII7(sIceBufferNew, AppEnvironment.sKey)
                    sIceBufferNew = Left(sIceBufferNew, 64)
                    mydebug.message("a", "goUPDATECONF.Encryped LDAP data=" & sIceBufferNew, "")

                    seldap.sDN = seldap.sLdapAdminUser
                    Dim writeError As String
                    writeError = seldap.setldap(sIceBufferNew)
                    If Left(writeError, 3) = "ERR" Then
                        log.Add(AuditLog.MessageType.Warning, "System", "Failed to write to Admin LDAP User " & writeError, AuditLog.AlertType.None)
                        mydebug.message("a", "goUPDATECONF.Failed to write to Admin LDAP User", "")
                    End If
                End If
                ' LDAP is switched back to the edited domain, and its local admin record gets the
                ' new ICE flag. The control file ICE\<domain number> is then overwritten with "1"
                ' or "0".
                seldap.remoteldap(iSubDomainNumber)
                Dim LA As seldap.LocalAdmin0
                LA = seldap.GetLocalAdmin0()
                LA.bIceEnabled = bICEenabled
                seldap.SetLocalAdmin0(LA)
                Dim nhandle As Integer = FreeFile()
                FileOpen(nhandle, sDirControl & "ICE\" & iSubDomainNumber, OpenMode.Output)
                PrintLine(nhandle, sIceEnable)
                FileClose(nhandle)


            Case "RESTAPI"
                ' The REST switch is saved first. The IP list below changes only when IPAddress is
                ' posted.
                TryUpdateConfigVariableAndINI(AppEnvironment.bRESTEnabled, "RESTEnabled", "restapiAllow", False, False)
                Dim sOldListOfIPs As String = ""
                Dim sEnteredIPs As String = ""
                Dim sListOfIPs As List(Of String)
                Dim sEnteredIPsList As List(Of String)
                Dim sAuthKey As String = ""
                Dim bFound As Boolean = False

                If Not IsNullOrBlank(nvQuery, "IPAddress") Then
                    sEnteredIPs = seURLDecode(nvQuery("IPAddress"))
                    mydebug.message("a", "goUPDATECONF: IP entered by user: " & sEnteredIPs, "")

                    ' The stored list is read from CONTROL\REST_LIST and decrypted with the
                    ' application key. It holds one "<ip>=<key>" entry per line.
                    sOldListOfIPs = getfile(AppEnvironment.sDirData & "\CONTROL\REST_LIST")

                    mydebug.message("a", "goUPDATECONF: Opening file buffer to: " & AppEnvironment.sDirData & "\CONTROL\REST_LIST", "")

                    'Decrypt the contents of the file so we know what we have so far.
                    sOldListOfIPs = _aesCipher.DecryptStrStr(sOldListOfIPs, AppEnvironment.sKey, True)

                    'Store contents into two Lists of strings. sListOfIPs will contain every line of the stream (decrypted). sEnteredIPsList will contain the IPs the user is inputting into the Textbox (comma separated) 
                    sListOfIPs = sOldListOfIPs.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries).ToList()
                    ' Entered IPs are split on commas only, so "a, b" yields " b" with its leading
                    ' space.
                    sEnteredIPsList = sEnteredIPs.Split(","c).ToList()

                    mydebug.message("a", "goUPDATECONF: sListOfIPs Count: " & sListOfIPs.Count, "")
                    mydebug.message("a", "goUPDATECONF: EnteredIPs Count: " & sEnteredIPsList.Count, "")

                    'Search for existing IP. If found, get its auth key
                    For Each line As String In sListOfIPs
                        Dim currentIP As String
                        currentIP = line.Split("="c).First()
                        If (sEnteredIPsList.Contains(currentIP)) Then
                            sEnteredIPsList.Remove(currentIP)
                            If Not bFound Then sAuthKey = line.Split("="c).Last()
                            bFound = True
                        End If
                    Next


                    'Prepare the strings for adding.  
                    Dim strToAdd As String = ""

                    'If IP was not found, create new API auth key, otherwise, use the existing for the IP found in file.
                    If String.IsNullOrWhiteSpace(sAuthKey) Then
                        ' A new key is generated only when none of the entered IPs were already
                        ' listed. All IPs added in this request then share it.
                        sAuthKey = oCrypt.RandomPin(20, 5, 5)
                    End If

                    Dim bBail As Boolean = False

                    'Add any new IPs to the list of IPs
                    For Each str As String In sEnteredIPsList
                        ' Each remaining entered IP must pass the IP check. The first invalid one
                        ' ends the loop with an error, and the file is not rewritten, so none of
                        ' the entered IPs are added.
                        If (Not secommon.CheckValidIPAddress(str)) Then
                            bBail = True
                            sMessage = "Error: " & str & " appears to be an invalid IP Address"
                            Exit For
                        End If

                        Dim newStr As String = String.Format("{0}={1}", str, sAuthKey)
                        mydebug.message("a", "goUPDATECONF: IP to add to file: " & str, "")

                        sListOfIPs.Add(newStr) 'Add to list this string: <IP Address>=<Auth Key>
                    Next

                    mydebug.message("a", "goUPDATECONF: List of IPs Count: " & sListOfIPs.Count, "")
                    mydebug.message("a", "goUPDATECONF: List of IPs: " & sListOfIPs.ToString(), "")

                    If (Not bBail) Then

                        'Write to string buffer, each line on separate line on list
                        For Each line As String In sListOfIPs
                            ' Whitespace-only entries are skipped and each kept entry ends in
                            ' CRLF. The whole list is then encrypted again and replaces the file.
                            If Not String.IsNullOrWhiteSpace(line) Then
                                mydebug.message("a", "goUPDATECONF: Adding string to strToAdd: " & line.Split("="c).First(), "")
                                strToAdd += line & vbCrLf 'Each entry goes on its own line.
                            End If
                        Next
                        mydebug.message("a", "goUPDATECONF: strToAdd length: " & strToAdd.Length, "")

                        'Encrypt the string with existing entries and the new entry.
                        sOldListOfIPs = _aesCipher.EncryptStrStr(strToAdd, AppEnvironment.sKey, True)

                        'Write to file.
                        WriteOver(AppEnvironment.sDirData & "\CONTROL\REST_LIST", sOldListOfIPs)
                    End If
                End If

            Case "URL"
                ' URL settings live in local.ini. The open batch on server.ini is closed first and
                ' the target file switched. Afterwards server.ini is restored and a new batch
                ' opened, so these writes run outside any batch.
                inifile.endMultiUpdate()
                inifile.sInifile = sInstallDir & "local.ini"


                ' http stays allowed unless supportshttps is posted with a true value; an absent
                ' field also means allowed.
                AppEnvironment.bAllowhttp = True

                If nvQuery("supportshttps") IsNot Nothing Then
                    If nvQuery("supportshttps") Then
                        AppEnvironment.bAllowhttp = False
                    Else
                        AppEnvironment.bAllowhttp = True
                    End If
                End If

                mydebug.message("a", "goUPDATECONF.Allow_http=" & AppEnvironment.bAllowhttp, "")
                inifile.update("Allow_http", AppEnvironment.bAllowhttp, "")

                ' These URLs go to local.ini, because inifile.sInifile points there until it is
                ' restored below.
                TryUpdateConfigVariableAndINI(AppEnvironment.sURLSetpin, "URL_Pin", "enrolurl", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.sURLSecCtrl, "URL_SecCtrl", "agenturl", False, False)
                TryUpdateConfigVariableAndINI(AppEnvironment.sURL, "URL_Getmessage", "securmailurl", False, False)
                inifile.sInifile = sInstallDir & "server.ini"

                inifile.beginMultiUpdate()

            Case "EMAIL"
                ' Mail host, admin address and user ID are copied as posted.
                TryUpdateConfigVariableAndINI(AppEnvironment.sMailHost, "MailHost", "emailserver", False, True)
                TryUpdateConfigVariableAndINI(AppEnvironment.sMailAdmin, "MailAdmin", "adminemail", False, True)
                TryUpdateConfigVariableAndINI(AppEnvironment.sMailUserID, "MailUserID", "userid", False, True)
                ' A new mail password is encrypted only when one is posted. MailPassword is
                ' rewritten either way, with the current encrypted value.
                If nvQuery("password") IsNot Nothing Then
                    AppEnvironment.sMailPasswordEnc = _aesCipher.EncryptStrStr(nvQuery("password"), AppEnvironment.sKey, True)
                End If
                inifile.update("MailPassword", AppEnvironment.sMailPasswordEnc, "")
                TryUpdateConfigVariableAndINI(AppEnvironment.bMailUseSSL, "MailUseSSL", "emailtls", False, False)

        End Select

        ' Once the section's updates are done, an empty UPDATE_CONFIG file is created in the
        ' control folder, replacing any existing one. Paths that jump to leave skip it.
        File.Create(sDirControl & "UPDATE_CONFIG").Dispose()

        ' The security officer login test can run with any section whenever the raw query string
        ' contains the flag checked here. It uses the stored encrypted password, so a password
        ' posted in the same request takes part only if the INTEGRATED branch saved it.
        If InStr(sQueryString, "&passautosophostest") > 0 Then
            mydebug.message("a", "goUPDATECONF.Testing Sophos login on safeguard server", "")
            Dim sPasswordSophosSO As String
            Dim sExePath = "..\sophos\testlogin.exe"

            sPasswordSophosSO = _aesCipher.DecryptStrStr(AppEnvironment.sSophosAdminPassword, AppEnvironment.sKey, True)
            ' quoteArg wraps each argument in double quotes using Windows command-line escaping.
            ' Backslashes before a quote are doubled and the quote is escaped, and trailing
            ' backslashes are doubled. For example, a"b becomes "a\"b" and c:\d\ becomes "c:\d\\".
            Dim quoteArg As Func(Of String, String) = Function(sArg) """" & Regex.Replace(Regex.Replace(If(sArg, ""), "(\\*)""", "$1$1\"""), "(\\+)$", "$1$1") & """"
            Dim args = quoteArg(AppEnvironment.sSophosAdminUser) & " " & quoteArg(sPasswordSophosSO)

            Dim oProcess As Process = New Process()

            ' Stop the process from opening a new window
            oProcess.StartInfo.UseShellExecute = False
            ' The tool runs without a window and with its standard output redirected, so its reply
            ' can become the admin message.
            oProcess.StartInfo.WorkingDirectory = "..\sophos"
            oProcess.StartInfo.CreateNoWindow = True
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.FileName = sExePath
            oProcess.StartInfo.Arguments = args
            mydebug.message("a", "goUPDATECONF.Starting process " & sExePath & " " & AppEnvironment.sSophosAdminUser, "")
            ' Start errors are caught inline so the admin sees the reason in the message. The
            ' method then jumps to leave, so the batch end and the redirect still run.
            On Error Resume Next
            oProcess.Start()

            ' Err.Description is copied before the handler is reset, because an On Error statement
            ' clears the Err object.
            If Err.Number <> 0 Then
                Dim sError As String = Err.Description
                On Error GoTo errorhandler
                mydebug.message("a", "goUPDATECONF.Error starting testlogin.exe error message=" & sError, "")
                sMessage = "Error, starting testlogin.exe error message=" & sError
                GoTo leave
            End If
            On Error GoTo errorhandler
            ' The wait is capped at 10 seconds; a process still running then is stopped. Any
            ' output other than "OK" is shown to the admin word for word.
            If Not oProcess.WaitForExit(10000) Then
                oProcess.Kill()
                oProcess.Close()
                sMessage = "Error, testlogin.exe did not finish within 10 seconds"
                GoTo leave
            End If

            ' Use a StreamReader to extract infor from StandardOutput'
            Dim outputReader As StreamReader = oProcess.StandardOutput
            ' Retrieve the results from the application'
            sMessage = outputReader.ReadToEnd()
            ' The process is released before its reply is compared. The confirmation text appears
            ' only when the output is exactly "OK", with no trailing line break.
            oProcess.Close()
            If sMessage = "OK" Then
                sMessage = "Sophos Security Office Authenticated OK"
            End If
        End If
leave:
        ' This runs on every path that reaches leave, including the quota and test-login jumps. A
        ' group-deploy error therefore still switches GroupDeployEnable off before the batch is
        ' closed.
        If bdisableICEgroupdeploy Then
            inifile.update("GroupDeployEnable", False, "")

        End If

        ' Closes the batch opened at the start, or the one reopened by the URL branch.
        inifile.endMultiUpdate()
        ' The wizard runs email, then url, then gateways. Saving email returns to the url step and
        ' saving url returns to the gateways step; any other section returns to its own step.
        ' Outside the wizard, the admin returns to the same section and domain. Both redirects
        ' carry the cookie nonce.
        If bfromwizard Then
            If sAdminType.ToLower = "email" Then
                sAdminType = "url"
            ElseIf sAdminType.ToLower = "url" Then
                sAdminType = "gateways"
            End If
            Dim returnUrl As String = sAdminURL & "?action=wizard&section=" & sAdminType & "&senonce=" & sCookieNonce
            mydebug.message("a", "goUPDATECONF.sending " & returnUrl & " as redirect location", "")
            send_data("", returnUrl)
        Else
            Dim returnUrl = sAdminURL & "?action=CONFIG&section=" & sAdminType & "&DomainName=" & sSubDomain & "&senonce=" & sCookieNonce
            mydebug.message("a", "goUPDATECONF.sending " & returnUrl & " as redirect location", "")
            send_data("", returnUrl)
        End If
        Exit Sub
' Logs the error text and resumes at the statement after the one that failed, so the method goes
' on to its next step.
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "goUPDATECONF.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

End Module
