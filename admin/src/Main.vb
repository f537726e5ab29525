' Holds the module-wide state for the admin program: helper objects created once, request and
' query fields, user and mailbox values, admin-role and license flags, and Win32 declarations for
' logging a user on. Fields with initializers are set up in declaration order the first time the
' module is touched, so each helper held in these fields is a single instance for the process.
' Fields without initializers start as Nothing, zero or False.
Imports System.Security.Principal

Imports lorvilin

Partial Module Main

    Private mydebug As mydebug = New mydebug()
    Private admin As lorvilin.admin = New lorvilin.admin()
    ''' <summary>
    ''' adminlog here and log further down are two separate AuditLog instances, not one shared log.
    ''' </summary>
    Private adminlog As AuditLog = New AuditLog()
    Private bActionOnly As Boolean = False
    Private oCrypt As scrypt = New scrypt()
    Private _aesCipher As AesCipher = New AesCipher()
    Private seldap As seldap = New seldap()
    Private inifile As inifile = New inifile()
    Private log As AuditLog = New AuditLog()
    Private env As AppEnvironment = New AppEnvironment()
    ''' <summary>
    ''' envm must stay declared above license and secommon, because their initializers pass it to
    ''' their constructors; if it were moved below them, they would receive Nothing.
    ''' </summary>
    Private envm As EnvironmentConfig = New EnvironmentConfig()
    Private license As license = New license(envm)
    Private secommon As secommon = New secommon(envm)
    Private nfctemplatedir As datadir

    Private sMobile As String = ""
    Private sFailed As String = ""
    Private bEnabled As Boolean = False
    Private bAdmin As Boolean = False
    Private bOffline As Boolean = False
    Private bResend As Boolean = False
    Private bFailedReset As Boolean = False
    Private bEnablePasswd As Boolean = False
    Private sPassword As String = ""
    Private sPin As String = ""
    Private sDate As String = ""
    Private sResendMessage As String = ""
    Private sPinMessage As String = ""
    Private sMobileMessage As String = ""
    ''' <summary>
    ''' Starts as "ERROR" rather than empty, so a status read before any assignment reports failure.
    ''' </summary>
    Private sOK As String = "ERROR"
    Private sSecure As String
    Private bLdapReplication As Boolean
    Private PageHtml As String
    Private Query() As String
    Private sQueryString As String
    Private sMode As String
    Private sMailboxID As String
    Private MailID() As String
    Private sRandomPin As String
    Private sMessage2 As String = ""
    Private bRadUpdateCopy As Boolean = False
    Private bRadNew As Boolean = False
    Private sCookieNonce As String = ""
    ''' <summary>
    ''' Created as an empty collection, so reading it before a query is parsed gives no entries
    ''' instead of a null reference.
    ''' </summary>
    Private nvQuery As Specialized.NameValueCollection = New Specialized.NameValueCollection()
    Private bPost As Boolean = False
    Private sHelpURL As String = ""
    Private sRequestURL As String = ""
    Private sAdminURL As String = ""
    Private sServerName As String = ""
    Private sCurrentConfig As String = ""
    Private bRunWizard As Boolean = False
    Private sSelectedDomain As String = ""
    Private sSelectedDomainNumber As String = ""
    Private sHelpdeskAdmin_DomainNumber As String
    Private Users As System.DirectoryServices.SearchResultCollection
    Private sDirControl As String
    Private sTemplate As String
    Private sSMSTemplate As String
    Private lICEDaysRemaining As Long
    Private sCustomerID As String
    Private bDelCookie As Boolean
    Private sCookie As String
    Private sCookieGroup As String
    Private sRemote_IP As String
    Private Dn As String
    Private sAdminStatus As String
    Private sPINStars As String
    Private sPWStars As String
    Private sTmpPassword As String
    Private iTmpDays As Integer
    Private sAdministrator As String
    Private sEnteredLicense As String
    Private sAction As String
    Private sIceMaxUsers As String
    Private bEnterpriseLicense As Boolean
    Private sUserID As String
    Private iIceMaxDays As Integer
    Private lIceUsers As Long
    Private lUserCount As Long
    Private lIceDaysUsed As Long
    Private bSelectAllDomains As Boolean
    Private bUnSelectAllDomains As Boolean
    Private sRemoteIPAddress As String
    Private sMessage As String
    Private multipartform As HttpMultipartParser

    ''' <summary>
    ''' Friend makes these two paths visible across the whole assembly; both start empty.
    ''' </summary>
    Friend sDataDir As String = ""
    Friend sInstallDir As String = ""
    Private bSecurMailAllowed As Boolean = False
    Private bSecurPasswordAllowed As Boolean = False
    Private bSecurICEAllowed As Boolean = False
    Private bFullAdmin As Boolean
    Private bHelpDeskAdmin As Boolean
    Private bConfigAdmin As Boolean
    Private bLogAdmin As Boolean
    Private bTrial As Boolean = False
    Private bCheckNonce As Boolean = False
    ''' <summary>
    ''' Dim at module level is Private, the same as its neighbours.
    ''' </summary>
    Dim bErrorSent As Boolean = False

    ''' <summary>
    ''' Auto lets the runtime bind the Unicode or ANSI entry point of LogonUser; on success it
    ''' returns True and writes a token handle into phToken, which the caller owns and must release
    ''' with CloseHandle.
    ''' </summary>
    Private Declare Auto Function LogonUser Lib "advapi32.dll" Alias "LogonUser" (ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Boolean
    Public Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean

End Module
