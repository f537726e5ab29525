''' <summary>
''' Loads the program's configuration into shared fields by reading two key=value text files:
''' local.ini first, then server.ini. Both come from the install directory the caller passes, or
''' from the parent of the current directory when it passes an empty string. getconfig first sets
''' defaults, then applies the local.ini keys and turns debug on or off from the key named after the
''' caller's DebugType. It then applies the server.ini keys, logs most values through the instance's
''' mydebug object, and last obtains a master key from config.db through a secure object; getfile
''' reads both ini files. The settings are Shared, so any instance's call refills them for the whole
''' process, while bBlankDebug and mydebug belong to each instance. Callers run getconfig before
''' reading any setting and check its Boolean result.
''' </summary>
Friend Class AppSettings
    ''' <summary>
    ''' getconfig turns the passed value into its name with ToString and looks in local.ini for a
    ''' line with exactly that key, such as "Debug_admin=True", to decide whether debug logging is
    ''' on. Debug_none skips that search entirely.
    ''' </summary>
    Enum DebugType
        Debug_dratavan
        Debug_webreceive
        Debug_getmessage
        Debug_admin
        Debug_setpin
        Debug_resetpassword
        Debug_localadmin
        Debug_senders
        Debug_enrol
        Debug_helpdesk
        Debug_deploy
        Debug_report
        Debug_none
        Debug_radius_server
    End Enum
    Friend Shared sConfigs As String 'text of the main config file
    Friend Shared sVersion As String
    Friend Shared sCustomerName As String
    Friend Shared sLicense As String
    Friend Shared bQuotaEnabled As Boolean
    Friend Shared sCountryCode As String
    ''' <summary>
    ''' Filled from the local.ini key DataDirectory; the text after the first "=" is kept exactly,
    ''' including any spaces.
    ''' </summary>
    Friend Shared sDirData As String
    Friend Shared sURL As String
    Friend Shared sURLAdmin As String
    Friend Shared bLocalAdminAllowHTTPS As Boolean
    Friend Shared sURLSetpin As String
    Friend Shared sURLSecCtrl As String
    ''' <summary>
    ''' Comes from the server.ini key Admin_inactive_timeout through CInt. Non-numeric text raises
    ''' an error that getconfig's handler logs, and reading resumes with this field unchanged.
    ''' </summary>
    Friend Shared iInactive As Int32
    Friend Shared bSophosSafeguardUpdate As Boolean 'Are we updating sophos safeguard mobile device objects in purge? or was this called manually?

    Friend Shared bAllowhttp As Boolean
    Friend Shared sMailHost As String
    Friend Shared sMailTimeout As String
    Friend Shared sMailAdmin As String
    Friend Shared sMailHelo As String
    Friend Shared sMailUserID As String
    ''' <summary>
    ''' Holds the server.ini MailPassword text exactly as stored; getconfig does not transform it
    ''' and leaves it out of the debug log.
    ''' </summary>
    Friend Shared sMailPasswordEnc As String
    ''' <summary>
    ''' Declared as a String, so the MailUseSSL value is assigned without CBool and keeps its text,
    ''' for example "True" or "1", as written in server.ini.
    ''' </summary>
    Friend Shared bMailUseSSL As String
    'Phone SMS
    Friend Shared sSMSGatewayPriority As String
    Friend Shared bSkipGatewayCheck As Boolean
    ''' <summary>
    ''' getconfig's default assigns the number 0, which is stored as the text "0" when local.ini has
    ''' no PhoneGateway1OnlySendIfCountry line.
    ''' </summary>
    Friend Shared sPhoneGateway1OnlySendIfCountry As String


    Friend Shared bAllow_Helpdesk_MultiDomain As Boolean ' if true then Administrators in helpdesk can administrate any domain (default is they can only do specific domains in group)
    Friend Shared sStringEncoding As String 'String Processing - Encoding, by default the system will be UTF-8 formatted data, but this can be changed through changing the stringencoding value in the local.ini file
    Friend Shared sRadiusStringEncoding As String 'typically ISO-8859-1, but allows radius strings for usernames etc to be defined. users not able to change this.
    Friend Shared bEnableLdapSort As Boolean
    ''' <summary>
    ''' Reset to 5000 on every getconfig call before the files are read; server.ini LdapPageSize
    ''' replaces it through CLng.
    ''' </summary>
    Friend Shared lLdapPageSize As Int64
    Friend Shared bBlockPoweredBy As Boolean 'remove the powered by sophos text from login prompt
    'bypasses a check of sessionid's sent between the htmlprotocol login and the user logged into the server's membrane session
    'This should only be exposed when using VB enrolment engine and not using Password flow from Customer Portal. Allowed password part we turn on session key checking. Only when not using the VB Enrolment engine's password flow.
    Friend Shared bDisableSessionKeyChecking As Boolean
    Friend Shared sTrimUserIDLeft As String 'used for user import
    ''' <summary>
    ''' Only local.ini or server.ini supply this. A local.ini value always wins, and server.ini is
    ''' used only when local.ini left it empty.
    ''' </summary>
    Friend Shared sRadiusBindIPAddress As String
    Friend Shared bDCis2003SP2orHigher As Boolean
    Friend Shared bUse256BitCrypto As Boolean
    ' Passcode spacing
    Friend Shared iPasscodeSpacing As Int32
    Friend Shared sPasscodeSpacingChar As String
    Friend Shared bUseNestedGroup As Boolean
    Friend Shared bLdapReferralChasing As Boolean
    Friend Shared bSkipHostCheck As Boolean
    Friend Shared bUserIDMustHaveDomain As Boolean
    Friend Shared sUserIDMustNotInclude As String
    Friend Shared bLocalAdminMustBeAdministrator As Boolean
    ''' <summary>
    ''' Read from local.ini, not server.ini, and written to the debug log like the other local
    ''' settings.
    ''' </summary>
    Friend Shared bDebugShowPasswords As Boolean ' do not add these settings to the list of settings displayed on the supporttool as defaults.ini holds these values.
    Friend Shared sSophosAdminUser As String 'The Full Sophos Admin User A+
    ''' <summary>
    ''' The debug log shows a run of asterisks in place of this value whatever it holds.
    ''' </summary>
    Friend Shared sSophosAdminPassword As String 'The Full Sophos Admin User A+
    Friend Shared b3OneTimeCodes As Boolean 'If true will create the Three Device objects for existing users when creating new user V6 COMPATABILITY
    Friend Shared bRunOnStart As Boolean
    Friend Shared sDayCodeDomainsToProcess As String
    Friend Shared bUseAlphanumericPasscodes As Boolean
    Friend Shared bComPortDisconnect As Boolean
    ''' <summary>
    ''' Reset to 5 on every getconfig call; server.ini BatchFailureWaitTime replaces it through
    ''' CLng.
    ''' </summary>
    Friend Shared lBatchFailureWaitTime As Int64

    Friend Shared bOpenLdapUserEdit As Boolean 'If which we will use on SOAP calls true use OpenLDAP Extended password Modify, if False perform New User, delete user and Change UserID extended modify
    Friend Shared bDisableMultiDomain As Boolean 'allow us to disable multi-domain checking when only 1 checked. probably should be on by default, then turned off as required.


    'SecureMail config
    Friend Shared iMailInactive As Int32
    Friend Shared bHostedService As Boolean
    ''' <summary>
    ''' Converted with CShort, so values outside -32768 to 32767, for example "40000", raise an
    ''' overflow that the handler logs, leaving the field unchanged; the same holds for the two
    ''' time-to-live fields below.
    ''' </summary>
    Friend Shared iMailTrialCount As Int16
    Friend Shared sMailReply As String

    Friend Shared iMailTimeToLive As Int16
    Friend Shared iMailStoredTimeToLive As Int16
    'SecureMail Optional settings for virus checking
    Friend Shared bVirusChecking As Boolean
    Friend Shared sVirusCommand As String
    Friend Shared sVirusCommandArgs As String
    Friend Shared sVirusReturn As String
    ' sophos central archiving
    Friend Shared sMailArchive As String 'sophos central Archive account

    'ldap
    Friend Shared sLdapMultiDomain As String
    Friend Shared sLdapHiddenMBAttribute As String
    Friend Shared sLdapPrimaryDomain As String
    Friend Shared sLdapPrimaryNetBios As String

    'admin gui settings (in defaults.ini)
    Friend Shared bEnrolRequirePassword As Boolean
    Friend Shared bRecipientAdminGUI As Boolean
    Friend Shared bRadiusAttribGUI As Boolean
    Friend Shared bRadiusDomainsCheckedGUI As Boolean
    Friend Shared bAdminReportingAjax As Boolean 'Is Administrator Reporting Working under AJAX Front end in this instance?

    'group deploy settings
    Friend Shared iGroupDeployInterval As Int32

    'alerting settings
    Friend Shared sAlertLicense As String
    Friend Shared sAlertUserDisabled As String
    Friend Shared sAlertGatewayDown As String
    Friend Shared sAlertLDAPTimeout As String
    Friend Shared sAlertFatalError As String
    Friend Shared sAlertBatchMaster As String
    Friend Shared sAlertPasswordReset As String
    Friend Shared sAlertHelpDesk As String

    'debug dependent
    Friend Shared bDebug As Boolean
    'security
    Friend Shared sKey As String
    ''' <summary>
    ''' Assigned only when the master key is too short; a later successful call does not clear it.
    ''' </summary>
    Friend Shared sErrorMessage As String
    'administrator caching
    Friend Shared bAdminDataCache As Boolean
    Friend Shared sAdminDataEnc As String 'The whois for that admin
    'install folder ending in "\" (the folder getconfig read, else the parent of the current one)
    Friend Shared sInstallDirFromEnv As String
    Friend Shared bSAASEnabled As Boolean
    Friend Shared bSAASConFigAllow As Boolean
    Friend Shared bCSPEnabled As Boolean
    Friend Shared bRESTEnabled As Boolean
    Friend Shared bSyncServerINI As Boolean
    Friend Shared bNotifyUserAdminDisabled As Boolean
    Friend Shared bSecMail_AuthSenderPasscode As Boolean
    Friend Shared bUnknownDomainSetToDefaultDomain As Boolean
    Friend Shared bRadiusPasswordNotRequired As Boolean
    Friend Shared bWebAppsUseDomainSearch As Boolean
    Friend Shared sSimpleSMSForCountries As String

    ''' <summary>
    ''' Per instance, not Shared. When True it silences every log line in getconfig, and it also
    ''' changes how the error handler there behaves.
    ''' </summary>
    Friend bBlankDebug As Boolean

    'newlogging
    Friend Shared bUseLogFile As Boolean
    Friend Shared bUseEventlog As Boolean
    Friend Shared bUseSyslog As Boolean
    Friend Shared sSyslogServerAddress As String
    Friend Shared sSyslogServerPort As String
    ' helpdesk and admin
    Friend Shared bFilterHelpdeskAdminByDomain As Boolean

    ''' <summary>
    ''' Per-instance logger: getconfig sets its bDebug flag, getfile logs through it, and a
    ''' successful getconfig calls its get_password_list.
    ''' </summary>
    Dim mydebug As New mydebug
    '==============================================================
    ' Name: getconfig
    '
    ' Abstract: get config info form the local machines .ini file
    '==============================================================
    ''' <summary>
    ''' The form with a third argument, as the programs call it; every caller passes False.
    ''' </summary>
    Friend Function getconfig(ByVal MyDebugType As DebugType, ByVal sInstallDir As String, ByVal bReserved As Boolean) As Boolean
        ' bReserved plays no part; the other two arguments are forwarded unchanged, so both forms
        ' give the same result.
        Return getconfig(MyDebugType, sInstallDir)
    End Function
    ''' <summary>
    ''' Runs in a fixed order: defaults, local.ini, debug decision, server.ini, logging, then the
    ''' master key. Returns True when the key is 32 characters or longer. It returns False when the
    ''' key is shorter or when the error path ends the call early.
    ''' </summary>
    Friend Function getconfig(ByVal MyDebugType As DebugType, ByVal sInstallDir As String) As Boolean
        'merges the local and server .ini together to get the current configuration of the script. Important we run this first
        On Error GoTo errorhandler
        Dim sPrefix As String, sTextPrefix As String
        Dim sLocalText As String, sServerText As String
        Dim arrConfigs() As String, arrConfigs2() As String, sConfig As String
        Dim bFound As Boolean
        Dim sTmpKey As String
        Dim MyKey As secure
        Dim sDebugtype As String, sThreadID As String
        Dim ThreadID As Integer

        ' The thread id becomes a prefix such as "[7]" on each log line, so lines from calls on
        ' different threads can be told apart.
        ThreadID = Threading.Thread.CurrentThread.ManagedThreadId
        ' The enum name, for example "Debug_report", is the exact local.ini key searched for
        ' below.
        sDebugtype = MyDebugType.ToString
        sThreadID = "[" & ThreadID.ToString & "]"

        'set variables that do not exist in the config file, but we need any way
        sStringEncoding = "UTF-8" 'use a default of UTF-8
        ' These defaults run on every call before either file is read, so a key missing from the
        ' files puts the field back to this value. Fields not given a default here keep whatever
        ' an earlier call or the type default left.
        sRadiusStringEncoding = "ISO-8859-1" 'use a default of ISO-8859-1

        lLdapPageSize = 5000 ' set to default of 5000 for testing

        'MSI local.ini GUI defaults
        bEnableLdapSort = True
        ' Assigning the number 0 to this String field stores the text "0".
        sPhoneGateway1OnlySendIfCountry = 0

        'If config value missing in local.ini, use default
        bUseLogFile = True
        ' These start as True and are turned off only by a server.ini line with the same key set
        ' to a false value.
        bFilterHelpdeskAdminByDomain = True
        bDCis2003SP2orHigher = True
        bComPortDisconnect = True

        'If there is no value in the config file, it will be set false thanks to BSS-13826
        sRadiusBindIPAddress = ""
        ' sRadiusBindIPAddress is emptied just above so that the server.ini fallback further down
        ' can tell whether local.ini supplied an address.
        lBatchFailureWaitTime = 5

        ' Keeps the resolved install folder with exactly one trailing backslash for other code,
        ' while the file reads below build their paths from sInstallDir directly.
        sInstallDirFromEnv = If(sInstallDir = "", "..", sInstallDir.TrimEnd("\"c)) & "\"
        If sInstallDir = "" Then
            ' The relative ".." resolves against the process's current directory, not the
            ' executable's folder; server.ini and config.db use the same rule.
            sLocalText = getfile("..\local.ini")
        Else
            sLocalText = getfile(sInstallDir & "\local.ini")
        End If
        ' Lines are split only on CR LF pairs, so a file with bare LF endings arrives as a single
        ' entry. If local.ini failed to open, the text is empty and the loop finds nothing to
        ' apply.
        arrConfigs = Split(sLocalText, vbCrLf)

        ' The flag goes on here and the search below either confirms it with the key's value or
        ' clears it when no key matches.
        If MyDebugType <> DebugType.Debug_none Then
            'set global debug value
            mydebug.bDebug = True
        End If

        'override shared variables if specified in the config file.
        bFound = False
        For Each sConfig In arrConfigs
            If Left(sConfig, 1) <> "#" And Left(sConfig, 1) <> "[" And sConfig <> "" And InStr(sConfig, "=") Then
                'only bother to process lines which have a = sign and are not commented or the first line
                If MyDebugType <> DebugType.Debug_none Then
                    ' Only the key equal to this call's DebugType name counts; keys for other
                    ' program types in the same file are ignored.
                    If Left(sConfig, InStr(sConfig, "=") - 1) = sDebugtype Then
                        ' CBool accepts "True", "False" or a number, where 0 is False; text such
                        ' as "yes" raises an error, the handler logs it, and bFound stays as it
                        ' was.
                        bDebug = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                        mydebug.bDebug = bDebug
                        bFound = True
                    End If
                End If
                ' Each test below runs on every line on its own, so when a key appears twice the
                ' later line wins.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "DataDirectory" Then sDirData = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "URL_Getmessage" Then sURL = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "URL_Pin" Then sURLSetpin = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "URL_ADMIN" Then sURLAdmin = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "URL_SecCtrl" Then sURLSecCtrl = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LocalAdminAllowHTTPS" Then bLocalAdminAllowHTTPS = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Allow_http" Then bAllowhttp = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "CountryCode" Then sCountryCode = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SMSGatewayPriority" Then sSMSGatewayPriority = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Skip_Gateway_Check" Then bSkipGatewayCheck = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "PhoneGateway1OnlySendIfCountry" Then sPhoneGateway1OnlySendIfCountry = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "DebugShowPasswords" Then bDebugShowPasswords = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                ' Setting it here blocks any server.ini value for the same key.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "RadiusBindIPAddress" Then sRadiusBindIPAddress = Mid(sConfig, InStr(sConfig, "=") + 1)

            End If
        Next sConfig

        ' Without a matching key, logging stays off while server.ini is read, including getfile's
        ' message; the flag is set again from bDebug after that loop.
        If Not bFound Then mydebug.bDebug = False
        'Get Server configs
        sConfigs = ""
        sConfig = ""
        If sInstallDir = "" Then
            sServerText = getfile("..\server.ini")
        Else
            sServerText = getfile(sInstallDir & "\server.ini")
        End If
        ' The raw server.ini text is kept whole in sConfigs, separate from the parsed fields.
        sConfigs = sServerText
        arrConfigs2 = Split(sServerText, vbCrLf)
        For Each sConfig In arrConfigs2
            If Left(sConfig, 1) <> "#" And Left(sConfig, 1) <> "[" And sConfig <> "" And InStr(sConfig, "=") Then
                'only bother to process lines which have a = sign and are not commented or the first line
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Version" Then sVersion = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailHost" Then sMailHost = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailTimeout" Then sMailTimeout = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LdapHiddenMobile" Then sLdapHiddenMBAttribute = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LdapMultiDomain" Then sLdapMultiDomain = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Customer" Then sCustomerName = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "HostedService" Then bHostedService = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                ' CShort conversion: a non-numeric or out-of-range value is logged as an error and
                ' leaves iMailTrialCount unchanged.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailTrialCount" Then iMailTrialCount = CShort(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "License" Then sLicense = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SAASEnabled" Then bSAASEnabled = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SAASConFigAllow" Then bSAASConFigAllow = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "CSPEnabled" Then bCSPEnabled = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "RESTEnabled" Then bRESTEnabled = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SyncServerINI" Then bSyncServerINI = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "NotifyUserAdminDisabled" Then bNotifyUserAdminDisabled = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SecMail_AuthSenderPasscode" Then bSecMail_AuthSenderPasscode = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UnknownDomainSetToDefaultDomain" Then bUnknownDomainSetToDefaultDomain = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "RadiusPasswordNotRequired" Then bRadiusPasswordNotRequired = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "WebAppsUseDomainSearch" Then bWebAppsUseDomainSearch = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SimpleSMSForCountries" Then sSimpleSMSForCountries = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "QuotaEnabled" Then bQuotaEnabled = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Virus_Checking" Then bVirusChecking = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Virus_Command" Then sVirusCommand = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Virus_Command_Args" Then sVirusCommandArgs = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Virus_Return" Then sVirusReturn = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SophosSafeguardUpdate" Then bSophosSafeguardUpdate = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailAdmin" Then sMailAdmin = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailTimeToLive" Then iMailTimeToLive = CShort(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailStoredTimeToLive" Then iMailStoredTimeToLive = CShort(Mid(sConfig, InStr(sConfig, "=") + 1))
                ' Two differently named keys feed these: Admin_inactive_timeout fills iInactive
                ' and Session_inactive_timeout fills iMailInactive.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Admin_inactive_timeout" Then iInactive = CInt(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Session_inactive_timeout" Then iMailInactive = CInt(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailReply" Then sMailReply = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LdapDomain" Then sLdapPrimaryDomain = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LdapNetBios" Then sLdapPrimaryNetBios = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "RadiusAttribGUI" Then bRadiusAttribGUI = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))

                If Left(sConfig, InStr(sConfig, "=") - 1) = "RecipientAdminGUI" Then bRecipientAdminGUI = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Allow_Helpdesk_MultiDomain" Then bAllow_Helpdesk_MultiDomain = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "BlockPoweredBy" Then bBlockPoweredBy = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "DisableSessionKeyChecking" Then bDisableSessionKeyChecking = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Enrol_Require_Password" Then bEnrolRequirePassword = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                ' StringEncoding from server.ini replaces the UTF-8 default set at the top of this
                ' function.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "StringEncoding" Then sStringEncoding = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "RadiusStringEncoding" Then sRadiusStringEncoding = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "EnableLdapSort" Then bEnableLdapSort = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                ' CLng accepts only numeric text; "abc" raises an error and the 5000 default
                ' stays.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LdapPageSize" Then lLdapPageSize = CLng(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailArchive" Then sMailArchive = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "TrimUserIDLeft" Then sTrimUserIDLeft = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailHelo" Then sMailHelo = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailUserID" Then sMailUserID = Mid(sConfig, InStr(sConfig, "=") + 1)
                ' The MailPassword key fills sMailPasswordEnc, which is never written to the log
                ' below.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailPassword" Then sMailPasswordEnc = Mid(sConfig, InStr(sConfig, "=") + 1)

                ' Worked case: local.ini "A" and server.ini "B" give "A"; no local.ini line and
                ' server.ini "B" gives "B". Within server.ini the first non-empty occurrence wins
                ' because later ones find the field already set.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "RadiusBindIPAddress" Then
                    If sRadiusBindIPAddress = "" Then
                        sRadiusBindIPAddress = Mid(sConfig, InStr(sConfig, "=") + 1)
                    End If
                End If

                If Left(sConfig, InStr(sConfig, "=") - 1) = "DCis2003SP2orHigher" Then bDCis2003SP2orHigher = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "Use256BitCrypto" Then bUse256BitCrypto = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "PasscodeSpacing" Then iPasscodeSpacing = CInt(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "PasscodeSpacingChar" Then sPasscodeSpacingChar = Mid(sConfig, InStr(sConfig, "=") + 1)

                If Left(sConfig, InStr(sConfig, "=") - 1) = "RadiusDomainsCheckedGUI" Then bRadiusDomainsCheckedGUI = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AdminReportingAjax" Then bAdminReportingAjax = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UseNestedGroup" Then bUseNestedGroup = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LdapReferralChasing" Then bLdapReferralChasing = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SkipHostCheck" Then bSkipHostCheck = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UserIDMustHaveDomain" Then bUserIDMustHaveDomain = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UserIDMustNotInclude" Then sUserIDMustNotInclude = Mid(sConfig, InStr(sConfig, "=") + 1)
                ' Assigned as text with no CBool, unlike the other flags, so any value is
                ' accepted.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "MailUseSSL" Then bMailUseSSL = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "LocalAdminMustBeAdministrator" Then bLocalAdminMustBeAdministrator = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SophosAdminUser" Then sSophosAdminUser = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SophosAdminPassword" Then sSophosAdminPassword = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "ThreeOneTimeCodes" Then b3OneTimeCodes = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                ' The key DayCodeRunOnStartup fills bRunOnStart; the key and field names differ.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "DayCodeRunOnStartup" Then bRunOnStart = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "DayCodeDomainsToProcess" Then sDayCodeDomainsToProcess = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UseAlphanumericPasscodes" Then bUseAlphanumericPasscodes = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))

                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertLicense" Then sAlertLicense = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertUserDisabled" Then sAlertUserDisabled = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertGatewayDown" Then sAlertGatewayDown = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertLDAPTimeout" Then sAlertLDAPTimeout = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertFatalError" Then sAlertFatalError = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertBatchMaster" Then sAlertBatchMaster = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertPasswordReset" Then sAlertPasswordReset = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "AlertHelpDesk" Then sAlertHelpDesk = Mid(sConfig, InStr(sConfig, "=") + 1)

                ' These server.ini keys can turn off the UseLogFile default of True or switch on
                ' the event log and syslog.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UseEventLog" Then bUseEventlog = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UseLogFile" Then bUseLogFile = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "UseSyslog" Then bUseSyslog = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SyslogServerAddress" Then sSyslogServerAddress = Mid(sConfig, InStr(sConfig, "=") + 1)
                If Left(sConfig, InStr(sConfig, "=") - 1) = "SyslogServerPort" Then sSyslogServerPort = Mid(sConfig, InStr(sConfig, "=") + 1)

                If Left(sConfig, InStr(sConfig, "=") - 1) = "FilterHelpdeskAdminByDomain" Then bFilterHelpdeskAdminByDomain = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                ' CInt conversion; an error from non-numeric text leaves the previous value.
                If Left(sConfig, InStr(sConfig, "=") - 1) = "GroupDeployInterval" Then iGroupDeployInterval = CInt(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "ComPortDisconnect" Then bComPortDisconnect = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "BatchFailureWaitTime" Then lBatchFailureWaitTime = CLng(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "OpenLdapUserEdit" Then bOpenLdapUserEdit = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))
                If Left(sConfig, InStr(sConfig, "=") - 1) = "DisableMultiDomain" Then bDisableMultiDomain = CBool(Mid(sConfig, InStr(sConfig, "=") + 1))

            End If
        Next sConfig
        ' The final debug state is the shared bDebug. This is the value found in local.ini on this
        ' call, or one left over from an earlier call.
        mydebug.bDebug = bDebug
        ' Every log line in getconfig is gated by bBlankDebug. The first line has kind "o" and
        ' empty text; the rest use "a" with the thread prefix.
        If Not bBlankDebug Then mydebug.message("o", "")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bDebug=" & bDebug)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sDebugType=" & sDebugtype)

        ' The log is grouped in labelled sections matching the two files, so values can be checked
        ' against the file they came from.
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.######## Start of local.ini Settings #########")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sDirData=" & sDirData)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sURL=" & sURL)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sURLAdmin=" & sURLAdmin)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sURLSetpin=" & sURLSetpin)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sURLSecCtrl=" & sURLSecCtrl)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bLocalAdminAllowHTTPS=" & bLocalAdminAllowHTTPS)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bAllowhttp=" & bAllowhttp)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sCountryCode=" & sCountryCode)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sSMSGatewayPriority=" & sSMSGatewayPriority)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bSkipGatewayCheck=" & bSkipGatewayCheck)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sPhoneGateway1OnlySendIfCountry=" & sPhoneGateway1OnlySendIfCountry)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bDebugShowPasswords=" & bDebugShowPasswords)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sRadiusBindIPAddress=" & sRadiusBindIPAddress)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.######## Start of server.ini Settings #########")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.#### Main Settings ####")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sVersion=" & sVersion)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sCustomerName=" & sCustomerName)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sLicense=" & sLicense)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bQuotaEnabled=" & bQuotaEnabled)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iInactive=" & iInactive)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bSophosSafeguardUpdate=" & bSophosSafeguardUpdate)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sMailHost=" & sMailHost)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sMailTimeout=" & sMailTimeout)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sMailAdmin=" & sMailAdmin)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.ssMailHelo=" & sMailHelo)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bMailUseSSL=" & bMailUseSSL)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bAllow_Helpdesk_MultiDomain=" & bAllow_Helpdesk_MultiDomain)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bDisableSessionKeyChecking=" & bDisableSessionKeyChecking)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bEnrolRequirePassword=" & bEnrolRequirePassword)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sStringEncoding=" & sStringEncoding)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sRadiusStringEncoding=" & sRadiusStringEncoding)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bEnableLdapSort=" & bEnableLdapSort)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.lLdapPageSize=" & lLdapPageSize)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bLdapReferralChasing=" & bLdapReferralChasing)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sTrimUserIDLeft=" & sTrimUserIDLeft)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bDCis2003SP2orHigher=" & bDCis2003SP2orHigher)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bUse256BitCrypto=" & bUse256BitCrypto)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iPasscodeSpacing=" & iPasscodeSpacing)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iPasscodeSpacingChar=" & sPasscodeSpacingChar)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bUseNestedGroup=" & bUseNestedGroup)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bSkipHostCheck=" & bSkipHostCheck)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bUserIDMustHaveDomain=" & bUserIDMustHaveDomain)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sUserIDMustNotInclude=" & sUserIDMustNotInclude)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bLocalAdminMustBeAdministrator=" & bLocalAdminMustBeAdministrator)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sSophosAdminUser=" & sSophosAdminUser)
        ' Asterisks are written here instead of the password value.
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sSophosAdminPassword=" & "********")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.b3OneTimeCodes(V6 Compatability)=" & b3OneTimeCodes)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bRunOnStart=" & bRunOnStart)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sDayCodeDomainsToProcess=" & sDayCodeDomainsToProcess)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bUseAlphanumericPasscodes=" & bUseAlphanumericPasscodes)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bComPortDisconnect=" & bComPortDisconnect)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.lBatchFailureWaitTime=" & lBatchFailureWaitTime)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bOpenLdapUserEdit=" & bOpenLdapUserEdit)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bDisableMultiDomain=" & bDisableMultiDomain)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.#### SecurMail Settings ####")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iMailInactive=" & iMailInactive)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bHostedService=" & bHostedService)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iMailTrialCount=" & iMailTrialCount)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sMailReply=" & sMailReply)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iMailTimeToLive=" & iMailTimeToLive)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iMailStoredTimeToLive=" & iMailStoredTimeToLive)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bVirusChecking=" & bVirusChecking)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sVirusCommand=" & sVirusCommand)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sVirusCommandArgs=" & sVirusCommandArgs)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sVirusReturn=" & sVirusReturn)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sMailArchive=" & sMailArchive)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.#### Group Deploy Settings ####")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.iGroupDeployInterval=" & iGroupDeployInterval)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.#### LDAP Settings ####")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sLdapMultiDomain=" & sLdapMultiDomain)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sLdapHiddenMBAttribute=" & sLdapHiddenMBAttribute)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sLdapPrimaryDomain=" & sLdapPrimaryDomain)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sLdapPrimaryNetBios=" & sLdapPrimaryNetBios)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.#### Admin GUI Settings #####")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bRecipientAdminGUI=" & bRecipientAdminGUI)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bRadiusAttribGUI=" & bRadiusAttribGUI)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bRadiusDomainsCheckedGUI=" & bRadiusDomainsCheckedGUI)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.#### Alerting Settings #####")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertLicense=" & sAlertLicense)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertUserDisabled=" & sAlertUserDisabled)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertGatewayDown=" & sAlertGatewayDown)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertLDAPTimeout=" & sAlertLDAPTimeout)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertFatalError=" & sAlertFatalError)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertBatchMaster=" & sAlertBatchMaster)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertPasswordReset=" & sAlertPasswordReset)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sAlertHelpDesk=" & sAlertHelpDesk)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.#### Logging Settings #####")
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bUseEventlog=" & bUseEventlog)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bUseLogFile=" & bUseLogFile)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bUseSyslog=" & bUseSyslog)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sSyslogServerAddress=" & sSyslogServerAddress)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.sSyslogServerPort=" & sSyslogServerPort)
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.bFilterHelpdeskAdminByDomain=" & bFilterHelpdeskAdminByDomain)

        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.######## End of server.ini Settings #########")

        '*** Setup Cyphers.
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.setting up master key")
        ' The secure object is pointed at config.db in the same folder the ini files were read
        ' from.
        MyKey = New secure
        If sInstallDir = "" Then
            MyKey.sconfig = "..\config.db"
        Else
            MyKey.sconfig = sInstallDir & "\config.db"
        End If
        If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.opening " & MyKey.sconfig)
        ' The key returned is kept in the shared sKey for the rest of the process.
        sKey = MyKey.getkey("YOUR_MASTER_KEY_PASSPHRASE")
        ' Len of an empty or unset key is 0, so a failed read also takes this branch. A
        ' 31-character key fails, and one of 32 or more passes.
        If Len(sKey) < 32 Then
            If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.Failed to get a masterkey of lenght 32 or higher, Sending ERR")
            ' Callers can show this text after a False result; it is the only failure reason
            ' getconfig records.
            sErrorMessage = "Error, Failed To Decrypt Customer Key"
            getconfig = False
            Exit Function
        Else

            ' get_password_list runs only on this success path, after the settings and key are in
            ' place.
            mydebug.get_password_list()
            getconfig = True
            Exit Function
        End If
' Reached only through an error, since both branches above exit the function.
errorhandler:

        ' On this single-line If, ": Resume Next" belongs to the inner If. With bBlankDebug False
        ' the error is logged and execution continues. With it True the function ends here and
        ' returns False.
        If Err.Number Then If Not bBlankDebug Then mydebug.message("a", sThreadID & "env.getconfig.---------- WARNING ERROR " & Err.Description) : Resume Next

    End Function

    ''' <summary>
    ''' Reads a whole text file in one go. It has no handler of its own, so a missing file or read
    ''' error passes to getconfig's handler. sFile is ByRef but not modified.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        Dim f As System.IO.StreamReader
        Dim Text As String
        Dim sThreadID As String
        Dim ThreadID As Integer
        Dim retval As String
        ThreadID = Threading.Thread.CurrentThread.ManagedThreadId
        sThreadID = "[" & ThreadID.ToString & "]"
        ' StreamReader opens here, before the log line, so a missing file raises its exception
        ' without the path being logged. It reads as UTF-8 unless a byte-order mark names another
        ' encoding.
        f = New System.IO.StreamReader(sFile)
        ' This logs through mydebug regardless of bBlankDebug, so it follows whatever debug state
        ' getconfig has set at the time.
        mydebug.message("a", sThreadID & "getfile.opening file " & sFile)

        Text = f.ReadToEnd()

        ' The reader is closed after the full text has been read, releasing the file before the
        ' text is returned.
        f.Close()

        retval = Text
        getfile = retval
    End Function

End Class
