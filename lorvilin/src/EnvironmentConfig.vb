''' <summary>
''' Per-domain settings from server.ini (known to callers also as envm, EnvironmentSettings,
''' DomainConfig, EnvironmentState and ModeSettings). Domain 1 reads the plain
''' keys, domain n above 1 reads the keys prefixed with n ("2PinLength="), as the admin portal's
''' configuration pages write them. Like AppSettings every value is Shared: the last getconfig or
''' SwitchDomain call decides what all instances read. AppSettings.getconfig must run first; its
''' sConfigs holds the server.ini text.
''' </summary>
Public Class EnvironmentConfig
    Public Shared sDomainNumber As String = ""
    Public Shared bAllowAutoEnrol As Boolean
    Public Shared bAllowPasscodeviaEmail As Boolean
    Public Shared bAllowPasscodeviaSMS As Boolean
    Public Shared bAllowYubikey As Boolean
    Public Shared bAuthUnmanagedStripDomain As Boolean
    Public Shared bAuthUnmanagedUsersLDAP As Boolean
    Public Shared bAuthUnmanagedUsersRadius As Boolean
    Public Shared bDayCodeAllowed As Boolean
    Public Shared bDisableEnrolAllow As Boolean
    Public Shared bDisableInactiveAllow As Boolean
    Public Shared bDoNotAutoEnableADAccounts As Boolean
    Public Shared bEnrolDayCode As Boolean
    Public Shared bEnrolEmail As Boolean
    Public Shared bEnrolMobilePrivate As Boolean
    Public Shared bEnrolPreload As Boolean
    Public Shared bEnrolRealTime As Boolean
    Public Shared bEnrolResendPasscodeAfterAuth As Boolean
    Public Shared bEnrolSMS As Boolean
    Public Shared bEnrolSoftToken As Boolean
    Public Shared bEnrolThreeCodes As Boolean
    Public Shared bEnrolThreeSecretQuestions As Boolean
    Public Shared bEnrolVoiceCall As Boolean
    Public Shared bEnrolYubikey As Boolean
    Public Shared bGroupDeployDefaultICE As Boolean
    Public Shared bGroupDeployDefaultIncludeWeeKEnds As Boolean
    Public Shared bGroupDeployEnable As Boolean
    Public Shared bGroupDeployNested As Boolean
    Public Shared bGroupDeployOnlyViaEmail As Boolean
    Public Shared bGroupDeploySentAtEnrol As Boolean
    Public Shared bGroupDeployUnmanage As Boolean
    Public Shared bHelpDesk_AllowAdminOfAdmins As Boolean
    Public Shared bHelpdesk_Allow_Email As Boolean
    Public Shared bHelpdesk_Allow_Mobile As Boolean
    Public Shared bHelpdesk_Allow_Pin As Boolean
    Public Shared bHelpdesk_Enabled As Boolean
    Public Shared bHelpdesk_Require_Passcode As Boolean
    Public Shared bHelpdesk_Require_Password As Boolean
    Public Shared bHelpdesk_Require_SecretQuestion As Boolean
    Public Shared bMSPasswordUpdate As Boolean
    Public Shared bOffLineAdminGUI As Boolean
    Public Shared bOneSwipeAllowNFC As Boolean
    Public Shared bOneSwipeAllowOffLine As Boolean
    Public Shared bOneSwipeAllowOnLine As Boolean
    Public Shared bOneTimePreLoadAllowed As Boolean
    Public Shared bOneTimeThreeCodesAllowed As Boolean
    Public Shared bOnlySendNextDayCodeIfUsed As Boolean
    Public Shared bPassword_Complexity_Lower As Boolean
    Public Shared bPassword_Complexity_Number As Boolean
    Public Shared bPassword_Complexity_Other As Boolean
    Public Shared bPassword_Complexity_Upper As Boolean
    Public Shared bPassword_Enabled As Boolean
    Public Shared bPassword_Expiry_Notice_Force_Email As Boolean
    Public Shared bPassword_Expiry_Warning As Boolean
    Public Shared bPassword_Require_Passcode As Boolean
    Public Shared bPinDigitsOnly As Boolean
    Public Shared bPrivateMobileGUI As Boolean
    Public Shared bRadiusUseNASIPAddessAttribute As Boolean
    Public Shared bRealTimeCodes As Boolean
    Public Shared bRealTimeDefault As Boolean
    Public Shared bRealTimePINFirst As Boolean
    Public Shared bSecMail_Complexity_Lower As Boolean
    Public Shared bSecMail_Complexity_Number As Boolean
    Public Shared bSecMail_Complexity_Other As Boolean
    Public Shared bSecMail_Complexity_Upper As Boolean
    Public Shared bSecMail_OneTimeAllowed As Boolean
    Public Shared bSecMail_PromptMobile As Boolean
    Public Shared bSecMail_PromptPassword As Boolean
    Public Shared bSecMail_RecordedAllowed As Boolean
    Public Shared bSecMail_RecordedAlways As Boolean
    Public Shared bSecMail_StoreAllowed As Boolean
    Public Shared bSkipsepasswordonlyGroupCheck As Boolean
    Public Shared bSoftTokenAllowLaptop As Boolean
    Public Shared bSoftTokenAllowed As Boolean
    Public Shared bSoftTokenGoogle As Boolean
    Public Shared bSofttoken60Seconds As Boolean
    Public Shared bSofttokenIncludeDomain As Boolean
    Public Shared bSofttokenOneSwipe As Boolean
    Public Shared bSofttokenSimPin As Boolean
    Public Shared bStaticCodeAllowed As Boolean
    Public Shared bTmpCodeAllowed As Boolean
    Public Shared bUse_Secret_Questions As Boolean
    Public Shared bVoiceCallAllowed As Boolean
    Public Shared iDisableEnrolDays As Integer
    Public Shared iDisableEnrolPrewarnDays As Integer
    Public Shared iDisableInactiveDays As Integer
    Public Shared iDisableInactivePrewarnDays As Integer
    Public Shared iGroupDeployDefaultDays As Integer
    Public Shared iHelpdesk_Days_Between_logon As Integer
    Public Shared iHelpdesk_Tmpcode_Max As Integer
    Public Shared iMaxFailedLogin As Integer
    Public Shared iMobileNumberMinLength As Integer
    Public Shared iMobileNumberTooShortCCLength1 As Integer
    Public Shared iOneSwipeOnlineExpire As Integer
    Public Shared iOneSwipeOnlineTimeout As Integer
    Public Shared iPassword_Age As Integer
    Public Shared iPassword_Expiry_Notice As Integer
    Public Shared iPassword_MinLength As Integer
    Public Shared iPinLength As Integer
    Public Shared iPinLower As Integer
    Public Shared iPinUpper As Integer
    Public Shared iRealTimeExpire As Integer
    Public Shared iSecMail_MinLength As Integer
    Public Shared iStartTime As Integer
    Public Shared iThirdPartyRadiusPort1 As Integer
    Public Shared iThirdPartyRadiusPort2 As Integer
    Public Shared iThirdPartyRadiusTimeout1 As Integer
    Public Shared iThirdPartyRadiusTimeout2 As Integer
    Public Shared iTmpCodeMaxDays As Integer
    Public Shared iVoiceCallExpire As Integer
    Public Shared sDayCodeMax As String
    Public Shared sDays As String
    Public Shared sGroupDeployDefaultMode As String
    Public Shared sGroupDeployDefaultSendTo As String
    Public Shared sGroupDeployGroupName As String
    Public Shared sMobileNumberDefault As String
    Public Shared sMobileNumberRemoveBetween1 As String
    Public Shared sMobileNumberRemoveBetween2 As String
    Public Shared sMobileNumberRemoveChar As String
    Public Shared sMobileNumberRemoveLeadingNumbers As String
    Public Shared sMobileNumberReplaceLeadingNumber As String
    Public Shared sMobileNumberTooShortCountryCode1 As String
    Public Shared sPassword_Attribute As String
    Public Shared sPassword_Attribute2 As String
    Public Shared sPassword_Attribute2_Prompt As String
    Public Shared sPassword_Attribute3 As String
    Public Shared sPassword_Attribute3_Prompt As String
    Public Shared sPassword_Attribute_Prompt As String
    Public Shared sPinSource As String
    Public Shared sQuotaICEMax As String
    Public Shared sQuotaMax As String
    Public Shared sRealTimeChallenge As String
    Public Shared sSoftTokenDisplayName As String
    Public Shared sTMPCode_Return As String
    Public Shared sThirdPartyRadiusSecret1 As String
    Public Shared sThirdPartyRadiusSecret2 As String
    Public Shared sThirdPartyRadiusServer1 As String
    Public Shared sThirdPartyRadiusServer2 As String

    ''' <summary>
    ''' Members whose server.ini key is not the member name without its type letter.
    ''' </summary>
    Private Shared ReadOnly KeyNames As New Dictionary(Of String, String) From {
        {"bMSPasswordUpdate", "Microsoft_Password_Updated"}, {"iStartTime", "DayCodeStartTime"},
        {"sDays", "DayCodePeriod"}, {"bUse_Secret_Questions", "Password_Use_Secret_Questions"}}

    ''' <summary>
    ''' Resets every setting, applies the built-in defaults and then overlays each matching
    ''' server.ini line, so a key missing for this domain keeps its default and is never inherited
    ''' from domain 1 or from the domain loaded before. Keys are compared by exact string equality,
    ''' and when a key appears twice the later line wins because each match overwrites the field
    ''' again.
    ''' </summary>
    Public Shared Sub getconfig(ByVal sDomain As String)
        Dim mydebug As New mydebug
        Dim sPrefix As String = ""
        ' Reflection picks up every Public Shared field, so a new public field is reset and read
        ' from server.ini automatically. KeyNames is Private and so is left out, but sDomainNumber
        ' is included, which is why the two loops below skip it by name.
        Dim fields = GetType(EnvironmentConfig).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
        ' An empty domain is treated as domain 1. For example, "" or "1" gives prefix "", so
        ' iPinLength reads "PinLength=", while "3" gives prefix "3" and reads "3PinLength=".
        ' Because matching is exact, domain 3 ignores a plain "PinLength=" line.
        If sDomain = "" Then sDomain = "1"
        If sDomain <> "1" Then sPrefix = sDomain
        ' Set before any parsing so that SwitchDomain sees the normalised number, "1" rather than
        ' "", once this call has run.
        sDomainNumber = sDomain

        'defaults for a domain with no settings of its own
        For Each f In fields
            ' Activator.CreateInstance on a value type yields its default, False for Booleans and
            ' 0 for Integers. Strings get "" rather than Nothing, so callers can compare them
            ' without a null check.
            If f.Name <> "sDomainNumber" Then f.SetValue(Nothing, If(f.FieldType Is GetType(String), "", Activator.CreateInstance(f.FieldType)))
        Next
        ' These defaults are applied after the reset and before the file is read, so any
        ' server.ini key for the domain still overrides them.
        sPinSource = "LORVILIN"
        iPinLength = 4
        iMaxFailedLogin = 3
        iTmpCodeMaxDays = 7
        sDays = "1"
        sDayCodeMax = "1"
        sQuotaMax = "0"
        sQuotaICEMax = "0"
        bAllowPasscodeviaSMS = True
        bAllowPasscodeviaEmail = True
        iThirdPartyRadiusPort1 = 1812
        iThirdPartyRadiusPort2 = 1812
        iThirdPartyRadiusTimeout1 = 5
        iThirdPartyRadiusTimeout2 = 5
        iRealTimeExpire = 5
        iVoiceCallExpire = 5
        iOneSwipeOnlineExpire = 5
        iOneSwipeOnlineTimeout = 60

        ' Lines are split on CR LF only, so each entry must end with CR LF to be read as a line of
        ' its own.
        For Each sConfig As String In Split(AppSettings.sConfigs, vbCrLf)
            ' Comment lines, section headers and lines without "=" are skipped. Section headers
            ' are not tracked, so a key counts wherever it appears in the file. Nothing is
            ' trimmed, so "PinLength = 5" yields the key "PinLength " and matches no field.
            If Left(sConfig, 1) <> "#" And Left(sConfig, 1) <> "[" And InStr(sConfig, "=") > 0 Then
                ' The line is split at its first "=", so a value may itself contain "=". For
                ' example, "2ThirdPartyRadiusSecret1=a=b" gives the key "2ThirdPartyRadiusSecret1"
                ' and the value "a=b".
                Dim sKeyName As String = Left(sConfig, InStr(sConfig, "=") - 1)
                Dim sValue As String = Mid(sConfig, InStr(sConfig, "=") + 1)
                For Each f In fields
                    ' The key is the field name minus its first letter, so "iPinLength" becomes
                    ' "PinLength", unless KeyNames maps it. For example, iStartTime for domain 2
                    ' reads "2DayCodeStartTime=".
                    Dim sName As String = If(KeyNames.ContainsKey(f.Name), KeyNames(f.Name), Mid(f.Name, 2))
                    If f.Name <> "sDomainNumber" AndAlso sKeyName = sPrefix & sName Then
                        Try
                            If f.FieldType Is GetType(Boolean) Then
                                ' CBool accepts "True" and "False" as well as numeric text, where
                                ' "0" gives False and any other number gives True. Any other text
                                ' throws, leaving the earlier value in place.
                                f.SetValue(Nothing, CBool(sValue))
                            ElseIf f.FieldType Is GetType(Integer) Then
                                ' CInt rounds numeric text, so "4.6" gives 5. Text that is not a
                                ' number, or a number outside the Integer range, throws and leaves
                                ' the default.
                                f.SetValue(Nothing, CInt(sValue))
                            Else
                                ' Every non-Boolean, non-Integer field is a String and takes the
                                ' value exactly as written, including any surrounding spaces.
                                f.SetValue(Nothing, sValue)
                            End If
                        Catch ex As Exception
                            ' A value that fails to convert is only logged. Parsing continues with
                            ' the remaining fields and lines, so one bad entry never stops the
                            ' load.
                            mydebug.message("a", "EnvironmentConfig.getconfig." & sKeyName & " ignored: " & ex.Message, "")
                        End Try
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads a domain's settings unless they are the ones loaded already.
    ''' </summary>
    Public Shared Sub SwitchDomain(ByVal sDomain As String)
        ' The raw argument is compared with the normalised sDomainNumber. For example, "2" after
        ' loading domain 2 does nothing, but "" after loading domain 1 reloads it, since ""
        ' differs from "1".
        If sDomain <> sDomainNumber Then getconfig(sDomain)
    End Sub
End Class
