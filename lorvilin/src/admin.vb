' Holds the input fields for one user administration request and, through Init, readies the helper
' objects that work on it. Init reads the debug settings, sInstallDir, sDomainNumber and
' bCalledByAdminGUI, so callers must set those first. Init finds the install directory in the
' registry when none is given, then loads configuration and builds the data directory paths. It
' then sets up the LDAP and ini helpers. bInitOK records whether Init reached its end.
Imports System.Security.Cryptography
Imports Microsoft.Win32

Partial  Public Class admin

    Private mydebug As New lorvilin.mydebug()
    Private oCrypt As New lorvilin.scrypt
    Private _aesCipher As New lorvilin.AesCrypto
    Private seldap As New lorvilin.seldap
    Private log As New lorvilin.AuditLog
    Private inifile As New lorvilin.inifile
    Private mobilenumber As New lorvilin.mobilenumber
    Private env As New lorvilin.AppSettings
    Private envm As New lorvilin.EnvironmentConfig
    ''' <summary>
    ''' softtoken and secommon are handed the same envm instance at construction, so both see the
    ''' configuration Init later loads into it with envm.getconfig.
    ''' </summary>
    Private softtoken As New lorvilin.softtoken(envm)
    Private secommon As New lorvilin.secommon(envm)
    Private yubikey As New lorvilin.yubikey


    Public bDebug As Boolean
    Public sDebugFile As String

    Public sInstallDir As String
    Private sDirControl As String
    Private sTemplate As String
    Private sMailTemplate As String

    ' Input Values
    Public sUserID As String
    Public sFirstName As String     'Firstname
    Public sLastName As String      'Lastname
    Public bUnManage As Boolean = False
    Public bOffline As Boolean = False
    Public bResend As Boolean = False
    Public bFailedReset As Boolean = False
    Public sFailed As String

    Friend bEnablePasswd As Boolean = False
    Public sPassword As String = ""
    Public sPin As String = ""
    Public DistinguishedName As String

    Friend sDays As String
    Public sTmpPassword As String = ""
    Public iTmpDays As Integer          'number of days
    Public bTmpNotLost As Boolean = False
    Public iNumDays As Integer
    Public bWeekend As Boolean
    Public sMobile As String
    Public bHiddenMobile As Boolean = True

    Friend iStartTime As Integer
    Friend iStartDay As Integer

    Public sPINStars As String
    Public sPWStars As String
    Public sEmail As String
    Public bHelpdesk_Enrol As Boolean
    Public sDomainNumber As String
    Public bMobile_Enrol As Boolean = False
    Public sHelpDeskGroup As String
    Public sLdapType As String
    Public bLdapPasscodeOnly As Boolean
    Public bSimpleSMS As Boolean
    Public sLastLogInDate As String

    Public sSoftTokenEnrolURL As String
    Public bCreateSeed As Boolean
    Public bSoftToken_Enrol As Boolean
    Friend sPasscode As String = ""
    Public bResyncToken As Boolean
    Public sResyncCode1 As String
    Public sResyncCode2 As String

    Public bVoiceCall_Enrol As Boolean
    Public bVoiceCall_HashOnly As Boolean

    Public iTempUserDays As Integer
    Public bTempUser As Boolean = False
    Public dTempUserStartDate As Date

    Public dTempUserEndDate As Date

    Public bCalledByGroupDeploy As Boolean
    Public bHelpDeskAdmin As Boolean

    Public sPasscodeUpdate As String = ""
    Public bAdminDataUpdate As Boolean
    Public bCalledByAdminGUI As Boolean
    Public sOneSwipePushType As String = "None"
    Public bCalledByEnrol As Boolean
    Public sYubikeySerialNumber As String
    Public sYubikeyEnrol As String

    Private sWarning As String = ""
    Private bUpgrade As String
    Private bEnterpriseLicense As Boolean
    Private bLicAdded As Boolean
    Private bLicAddedice As Boolean

    Private sSetUserPassword As String = ""
    Private sStoredPin As String

    Private bRealTimeSMSEnrol As Boolean
    Private bOfflineUpdated As Boolean
    Private sMailboxID As String

    Public Mode As eMode
    Public SendMode As eSendMode
    Public Enabled As eEnabled
    Public Admin As eAdmin = eAdmin.UNCHANGED
    Public sAdministrator As String

    Private sDate As String = ""
    ''' <summary>
    ''' Becomes True only at the last step of Init and is set back to False by its error handler.
    ''' </summary>
    Private bInitOK As Boolean = False
    Private sMessage As String 'generic used by functions

    ''' <summary>
    ''' Returns "OK" on success; every failure path returns a string starting with "ERR, " and
    ''' leaves bInitOK unset.
    ''' </summary>
    Public Function Init() As String
        ' Any runtime error below is logged at L0 and Init returns an error without setting
        ' bInitOK.
        On Error GoTo L0

        ' Stays the result when the registry key cannot be opened.
        Dim sReturn As String = "ERR, Unknown` Error"
        mydebug.bDebug = bDebug
        mydebug.sDebugPrefix = "AdminAPI:"
        ' A Nothing value also compares equal to "" in Visual Basic, so an unset sDebugFile falls
        ' back to admin.txt too.
        If sDebugFile = "" Then
            mydebug.sDebugFile = "admin.txt"
        Else
            mydebug.sDebugFile = sDebugFile
        End If

        mydebug.message("a", "############# Init Called ####################")

        If bCalledByAdminGUI = True Then

            ' Set through the type name, so the flag is shared rather than tied to env, and
            ' nothing here sets it back to False.
            AppSettings.bAdminDataCache = True
        End If

        If sDomainNumber = "" Then
            sDomainNumber = "1"
        End If

        ' Only consulted when the caller gave no directory; the key is opened read-only.
        If sInstallDir = "" Then
            Dim key As RegistryKey
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Security Server", False)
            If Not key Is Nothing Then
                sInstallDir = key.GetValue("InstallDir")
                key.Close()
            Else
                ' Forces debug output on so the failure is written even when the caller turned
                ' debugging off.
                mydebug.bDebug = True
                mydebug.message("a", "init.Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server")
                Return sReturn
            End If
        End If

        env.bBlankDebug = True
        ' Must succeed before the paths below are built, since they all come from env.sDirData.
        If env.getconfig(AppSettings.DebugType.Debug_none, sInstallDir) = False Then
            sReturn = "ERR, Failed to get masterkey"
            Return sReturn
        End If

        envm.getconfig("1")

        ' Reapplies the caller's debug flag before the password list is loaded.
        mydebug.bDebug = bDebug
        mydebug.get_password_list()

        bEnterpriseLicense = True

        ' Each path ends with a backslash so a file name can be appended directly, e.g. sDirData
        ' "D:\data" gives "D:\data\SMSTEMPLATE\".
        sTemplate = env.sDirData & "\" & "SMSTEMPLATE" & "\"
        sMailTemplate = env.sDirData & "\" & "MAILTEMPLATE" & "\"

        sDirControl = env.sDirData & "\" & "CONTROL" & "\"

        log.CallingProcess = "adminAPI"

        seldap.bEnterpriseLicense = True
        seldap.remoteldap("1")

        inifile.sInifile = sInstallDir & "\server.ini"
        ' Reached only after every earlier step has run without returning.
        bInitOK = True
        sReturn = "OK"
        mydebug.message("a", "############## Init Completed ####################")
        Return sReturn

' Reached only through On Error; the normal path has already returned before this label.
L0:
        ' The error is logged and returned to the caller.
        If Err.Number <> 0 Then
            mydebug.message("a", "init.---------- WARNING ERROR " + Err.Description + "Error Number " + CStr(Err.Number))
            bInitOK = False
            sReturn = "ERR, " + Err.Description
            Return sReturn
        End If
        ' Reached if the handler is entered with no error number, returning the unchanged default.
        Return sReturn
    End Function

End Class
