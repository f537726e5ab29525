' Holds the state shared by every part of this partial module: request input, mailbox and message
' identifiers and folders, template and body text, attachment buffers, flags and counters. All of
' these fields are module-level, so any routine can read or write them, and a value one routine
' sets stays visible to later routines. The module also imports the Win32 RevertToSelf function
' and creates one instance of each helper object. The helpers are built in the order they are
' declared.
Option Explicit

Imports System.Web
Imports System.Collections.Generic
Imports System.Security.Principal

Partial Module getmessage
    Private sHtmlDir As String
    Private sQueryString As String
    Private sPostData As String
    Private sMailBoxID As String
    Private sMessageID As String
    Private sMessageDir As String
    Private sControlDir As String
    Private sMailBoxDir As String
    Private sLorviLin As String
    Private sLorviLin3 As String
    Private sTemplateMail As String
    Private sTemplateMail2 As String
    Private sSecure As String
    Private lContent_Length As Integer
    Private sCookies As String
    Private sCookie As String
    Private sNonce As String
    Private sCookieNonce As String
    Private sHTML As String
    Private sPasscode As String
    Private bLoginOK As Boolean
    Private sFlag As String
    Private sFileBuffer As String
    Private FileLine() As String
    Private bGotPhone As Boolean
    Private sSubject As String
    Private sBody As String
    Private bFirst As Boolean
    Private bAuth As Boolean
    Private lReturn As Integer
    Private sSubjectB64 As String
    Private bytData() As Byte
    Private sAction As String
    Private z() As String
    Private sTemplate As String
    Private sSender As String
    Private sAttachNameList As String
    Private sTempName As String
    Private AttachName() As String
    Private sAttachmentReplace As String
    Private sJscript As String
    Private sEncode As String
    Private sFileSize As String
    Private TmpBody() As String
    Private sAttachment As String
    Private sDecode As String
    Private bytOut() As Byte
    Private lFilePos As Integer
    Private lblocksize As Integer
    Private lSendBlock As Integer
    Private bLoop As Boolean
    Private sBody2 As String
    Private sFileName As String
    Private sAttachList2 As String
    Private sTempName2 As String
    Private sMessageIDReply As String
    Private sTemp As String
    Private sRecipient As String
    Private sData As String
    Private sWebStatusText As String
    Private iWebStatus As Short
    Private sHeader As String
    Private bResponce As Boolean
    Private sGetinfo As String
    Private sMessageID2 As String
    Private sCurrentMessageID As String
    Private sRecipients As String
    Private Recipient() As String
    Private Repcontrol() As String
    Private bFound As Boolean
    Private sSenderMobile As String
    Private sFileBuffer2 As String
    Private FileLine2() As String
    Private sError As String
    Private sHTMLMessage As String
    Private sURL As String
    Private sURLAdd As String
    Private Lists() As String
    Private sLists As String
    Private sControl As String
    Private Control() As String
    Private iList As Short
    Private bOdd As Boolean
    Private dellist() As String
    Private sDellist As String
    ''' <summary>
    ''' Because i is a Short, any index or count kept in it must stay between -32,768 and 32,767.
    ''' </summary>
    Private i As Short
    Private sThisRecipient As String
    Private sTmp As String
    Private x As Integer

    ''' <summary>
    ''' RevertToSelf takes no arguments and ends any impersonation on the calling thread. It returns
    ''' nonzero on success and zero on failure.
    ''' </summary>
    Public Declare Auto Function RevertToSelf Lib "advapi32.dll" () As Integer

    Private mydebug As New mydebug()
    Private oCrypt As New scrypt()
    Private log As New log()
    Private env As New env()
    Private envm As New envm()
    Private aes As New aes()
    ''' <summary>
    ''' Field initializers run in declaration order, so envm already exists when secommon and
    ''' oMessage are built. Moving envm below them would pass Nothing to both constructors.
    ''' </summary>
    Private secommon As New secommon(envm)
    Private oMessage As New Message(envm)
    ''' <summary>
    ''' The upper bound is 6, so the array has seven slots, indexed 0 through 6.
    ''' </summary>
    Private sOption(6) As String
    Private bIsPost As Boolean = False

End Module
