' Records audit events and sends each one to up to three outputs, each switched on in settings: a
' comma-separated text file that rolls over past about 5 MB, the Windows Application event log,
' and a syslog server. Add is the single entry point. It cleans the user ID and message, maps the
' MessageType to a label, an event log entry type and a syslog severity, and writes to each
' enabled output. It then turns fatal messages and any alert into a mail request through sendmail.
' sendmail does not send mail itself: it writes an encrypted request file into the SMSREQ data
' directory, named by the next SMS id, for a separate service to pick up. The Syslog namespace
' holds the message type and a UdpClient subclass.
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Web.HttpUtility
Imports System.Runtime.InteropServices
Imports System.Net


Imports Utimaco.SafeGuard.AdministrationConsole.Scripting

Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Diagnostics
Imports System.DirectoryServices


Public Class AuditLogger
''' <summary>
''' Shared by every instance and thread, and stamped into every file record, event source name and
''' syslog text, so it should be set before the first Add.
''' </summary>
Public Shared CallingProcess        As String

Private mydebug                     As New mydebug
Private oCrypt                      As New scrypt
Private envm                        As New EnvironmentState
''' <summary>
''' VB initialises fields in declaration order, so envm is built before secommon is constructed
''' around it.
''' </summary>
Private secommon                    As New secommon(envm)


''' <summary>
''' Replaced on each Add that writes to the event log, and disposed straight after the write.
''' </summary>
Private WithEvents EventLog1        As EventLog


''' <summary>
''' Each value fixes a label, an event log entry type and a syslog severity in Add; for example,
''' Warning gives "Warning", EventLogEntryType.Warning and severity 4.
''' </summary>
Friend Enum MessageType
    Success = 0
    PasscodeOK
    AccessDeniad
    Warning
    Fatal
    Information
End Enum

''' <summary>
''' Selects which alert recipient Add mails after logging; None, or an omitted argument (Nothing
''' converts to 0), sends nothing.
''' </summary>
Friend Enum AlertType
    None = 0
    License
    UserDisabled
    GatewayDown
    LDAPTimeout
    FatalError
    BatchMaster
    PasswordReset
    HelpDesk
End Enum


''' <summary>
''' UserID and message are ByRef, so the caller's variables come back with commas and line breaks
''' turned into spaces. Errors go to err_, are written to the debug log and resumed past, so a
''' failure in one output does not stop the later ones and Add does not raise to its caller.
''' </summary>
Friend Sub Add(ByRef MessageType As MessageType, ByRef UserID As String, ByRef message As String, Optional ByRef AlertType As AlertType = Nothing)
'This sub writes a string to a text file or event log or SynLog for reporting purposes
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"

'LOG VARIABLES
Dim sDate                   As String
Dim sLogMessage             As String
Dim sLogString              As String
Dim sHostName               As String
Dim eventtype               As EventLogEntryType
Dim iSeverity               As Integer

Dim fFilePath               As FileInfo
Dim sFilePath               As String
Dim sFileNumber             As String
Dim sFilePathNumbered       As String
Dim oWriter                 As StreamWriter
Dim logEncode               As System.Text.Encoding

Dim oLog                    As Syslog.Client
Dim SyslogFacility          As Integer
Dim SyslogMessageText       As String

    sLogMessage = ""
    ' This default stays only if MessageType matches none of the cases below.
    iSeverity = 4

    sHostName = Environment.MachineName

    ' Commas become spaces so the user ID and message cannot add fields to the comma-separated
    ' file record.
    UserID  = Replace(UserID, ",", " ")
    message = Replace(message, ",", " ")
    ' vbCrLf is replaced before vbCr and vbLf, so a CR/LF pair yields one space rather than two.
    UserID  = Replace(Replace(Replace(UserID, vbCrLf, " "), vbCr, " "), vbLf, " ")
    message = Replace(Replace(Replace(message, vbCrLf, " "), vbCr, " "), vbLf, " ")
    
    Select Case MessageType
        Case MessageType.Success
            sLogMessage = "Success"
            eventtype = EventLogEntryType.SuccessAudit
            iSeverity = 5

        Case MessageType.PasscodeOK
            sLogMessage = "Passcode OK"
            eventtype = EventLogEntryType.SuccessAudit
            iSeverity = 5
            
        Case MessageType.AccessDeniad
            sLogMessage = "Access Denied"
            eventtype = EventLogEntryType.FailureAudit
            iSeverity = 5

        Case MessageType.Warning
            sLogMessage = "Warning"
            eventtype = EventLogEntryType.Warning
            iSeverity = 4

        Case MessageType.Fatal
            sLogMessage = "Fatal Error"
            eventtype = EventLogEntryType.Error
            iSeverity = 2
            ' Fatal messages mail the fatal-error recipient here, whatever the AlertType argument
            ' is. This subject uses Environment.MachineName because sHostName is reassigned from
            ' DNS only later.
            If AppSettings.sAlertFatalError <> "" Then
                sendmail("LorviLin Alert From " & sHostName & " Fatal Error " & message, AppSettings.sAlertFatalError)
            End If

        Case MessageType.Information
            sLogMessage = "Information"
            eventtype = EventLogEntryType.Information
            iSeverity = 6

    End Select
 
    'LOG DATE
    sDate = CStr(DateAndTime.Now.Day) & " " & DateAndTime.Now.ToString("MMM") & " " & CStr(DateAndTime.Now.Year) & " " & DateAndTime.TimeOfDay.ToString("HH:mm:ss")
    
    'LOG STRING
    sLogString = sDate & "," & CallingProcess & "," & sLogMessage & "," & UserID & "," & message
    
    mydebug.message("a", sCurrent_User & "log.Add Logging " & sLogString)
    
    '**************** LOG FILE Code Start ********************
    If AppSettings.bUseLogFile = True Then
        sFilePath = AppSettings.sDirData & "\LOG\LOG"
        fFilePath = New FileInfo(sFilePath)

        ' Past 5,000,000 bytes the current file is renamed with a day_Mon_year_hour_minute suffix.
        ' Hour and minute are not zero-padded, so 14:05 gives "_14_5". The StreamWriter below then
        ' creates a fresh LOG file.
        If fFilePath.Length > 5000000 Then
            sFileNumber = CStr(DateAndTime.Now.Day) & "_" & DateAndTime.Now.ToString("MMM") & "_" & CStr(DateAndTime.Now.Year) & "_" & CStr(DateAndTime.Now.Hour) & "_" & CStr(DateAndTime.Now.Minute)
            sFilePathNumbered = sFilePath & "_" & sFileNumber
            mydebug.message("a", sCurrent_User & "log.Rolling over log file to " & sFilePathNumbered)
            fFilePath.MoveTo(sFilePathNumbered)
        End If

        ' The encoding name comes from settings, the same one the hash functions in scrypt use; an
        ' unknown name raises and lands in err_.
        logEncode = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
        ' True opens the file in append mode and creates it when absent. The writer is closed
        ' after the single write, so the file is not held open between calls.
        oWriter = New StreamWriter(sFilePath, True, logEncode)

        oWriter.Write(sLogString & vbCrLf)
        oWriter.Close()
    End If 'USE LOG FILE
        '**************** LOG FILE Code End ********************


        '**************** EVENT LOG Code Start ********************
        If AppSettings.bUseEventlog = True Then
            ' WriteEntry registers a source name it has not seen before, which needs rights to
            ' do so.
            EventLog1 = New EventLog()
            EventLog1.Log = "Application"
            'Event.Source in event log
            EventLog1.Source = "LorviLin " + CallingProcess
            ' The entry carries only the user ID and message; the time and kind come from the
            ' event log's own timestamp and the entry type.
            EventLog1.WriteEntry("UserID=" + UserID + " " + message, eventtype)
            EventLog1.Dispose()
        End If

            
    'Log RSA host entry is the Host
    sHostName = System.Net.Dns.GetHostName
       
    '**************** SYSLOG Code Start ********************
    If AppSettings.bUseSyslog = True Then
        oLog = New Syslog.Client()
        oLog.HostIp = AppSettings.sSyslogServerAddress

        ' Facility 4 is combined with the severity chosen above; for example, AccessDeniad sends
        ' facility 4, level 5.
        SyslogFacility = 4  ' Security
        SyslogMessageText = ""
        
        '5 (notice) Normal but significant conditions
        If iSeverity = 5 Then
            ' Only severity 5 (Success, PasscodeOK, AccessDeniad) adds the label text. Other
            ' severities send just the message, with the kind shown by the level.
            SyslogMessageText = sDate & " " & sHostName & " " & CallingProcess & " UserID=" & UserID & " " & sLogMessage & " " & message
        Else
            SyslogMessageText = sDate & " " & sHostName & " " & CallingProcess & " UserID=" & UserID & " " & message
        End If
       
        oLog.Send(New Syslog.Message(SyslogFacility, iSeverity, SyslogMessageText))
        ' A client is created, used for one send and closed within each Add.
        oLog.Close()
    End If 'USE SYSLOG

   
    'Alerts
    Select Case (AlertType)
        ' Each case mails only when its recipient setting is non-empty, then exits. A value with
        ' no case, such as FatalError, reaches the Exit Sub below without mailing.
        Case AlertType.None
            Exit Sub
        Case AlertType.BatchMaster
            If AppSettings.sAlertBatchMaster <> "" Then
                sendmail("LorviLin Alert From " & sHostName & " Batch Master " & message, AppSettings.sAlertBatchMaster)
            End If
            Exit Sub
    
        Case AlertType.GatewayDown
            If AppSettings.sAlertGatewayDown <> "" Then
                sendmail("LorviLin Alert From " & sHostName & " Gateway " & message, AppSettings.sAlertGatewayDown)
            End If
            Exit Sub
            
        Case AlertType.LDAPTimeout
            If AppSettings.sAlertLDAPTimeout <> "" Then
                sendmail("LorviLin Alert From " & sHostName & " LDAP Timeout " & message, AppSettings.sAlertLDAPTimeout)
            End If
            Exit Sub
    
        Case AlertType.License
            If AppSettings.sAlertLicense <> "" Then
                sendmail("LorviLin Alert From " & sHostName & " License " & message, AppSettings.sAlertLicense)
            End If
            Exit Sub
    
        Case AlertType.PasswordReset
            If AppSettings.sAlertPasswordReset <> "" Then
                ' Password reset, help desk and user-disabled alerts add the user ID to the
                ' subject; the other alerts carry only the message.
                sendmail("LorviLin Alert From " & sHostName & " Password Reset " & "UserID=" & UserID & " " & message, AppSettings.sAlertPasswordReset)
            End If
            Exit Sub
            
        Case AlertType.HelpDesk
            If AppSettings.sAlertHelpDesk <> "" Then
                sendmail("LorviLin Alert From " & sHostName & " Emergency HelpDesk Access " & "UserID=" & UserID & " " & message, AppSettings.sAlertHelpDesk)
            End If
            Exit Sub
            
        Case AlertType.UserDisabled
            If AppSettings.sAlertUserDisabled <> "" Then
                sendmail("LorviLin Alert From " & sHostName & " User Disabled " & "UserID=" & UserID & " " & message, AppSettings.sAlertUserDisabled)
            End If
            Exit Sub
    
    End Select
    
    Exit Sub
    
' Shared handler for every step of Add: it logs the error description with the thread id and
' resumes at the statement after the failure.
err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "log.add.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    
End Sub


''' <summary>
''' Returns "OK" after writing the request, or an error string when no SMS id is available; Add
''' ignores the returned value.
''' </summary>
Private Function sendmail(ByRef sMessage As String, sRecipient As String) As String
'This Function creates a request file for the SMS service to send the email
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"

'variables used by the function
Dim iFilenumber             As Integer
Dim sPath                   As String 
Dim sSMSID                  As String
Dim sText                   As String
Dim sMailText               As String
    
    sMailText = ""

    '*******************************************************
    '********* FILE PATH Set The DIR *************
    '*******************************************************
    sPath = CStr(AppSettings.sDirData + "\SMSREQ\")
    ' getnextsmsid names the request file; the literal "ERROR" means no id could be had, and then
    ' no file is written.
    sSMSID = secommon.getnextsmsid()
    If sSMSID = "ERROR" Then
        sendmail = "ERROR, failed to get the existing smsid message number"
        Exit Function
    End If
    
    ' Only the message is URL-encoded before it goes on its MESSAGE line; the recipient and sender
    ' are written as given.
    sText = secommon.seURLEncode(sMessage)
    
    mydebug.message("a", sCurrent_User & "sendauthcode3.Creating SMSID Request File " & sPath & sSMSID)
    
    '*******************************************************
    '********* WRITE TO THE FILE *************
    '*******************************************************
    'PART 1: OPEN THE FILE FOR WRITING
    'OPEN A SMS REQUEST FILE, THE SMS SERVICE WILL PICK THIS FILE UP AND SEND CODE
    sMailText = "FLAG AUTH" & vbCrLf
    ' The recipient is appended directly after the EMAIL marker, with no space between them.
    sMailText = sMailText & "MOBILE_NUMBER EMAIL" & sRecipient  & vbCrLf
    sMailText = sMailText & "MESSAGE " & sText & vbCrLf
    sMailText = sMailText & "SENDER " & AppSettings.sMailAdmin & vbCrLf
    sMailText = sMailText & "REALTIME " & "False" & vbCrLf
    sMailText = sMailText & "ALERT " & "True" & vbCrLf

    mydebug.message("a", sCurrent_User & "sendmail.writing the following:" & vbCrLf & sMailText)
    
    ' All six lines are encrypted as one string. scrypt.Encrypt prefixes SECRYPTV1 to the AES
    ' output, so a reader needs the same AppSettings.sKey to recover the lines.
    sMailText = oCrypt.Encrypt(sMailText, AppSettings.sKey)
    
    iFilenumber = FreeFile
    ' FreeFile supplies an unused file number. OpenMode.Output creates the file, or overwrites one
    ' already named with this id.
    FileOpen(iFilenumber, sPath & sSMSID, OpenMode.Output)

    'PART 2: WRITE TO THE FILE
    PrintLine(iFilenumber, sMailText)
    
    'PART 3: CLOSE THE FILE
    FileClose(iFilenumber)
    
    
    mydebug.message("a", sCurrent_User & "sendmail.returning OK")
    sendmail = "OK"
    Exit Function

err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "sendmail.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    
End Function


End Class


Namespace Syslog
''' <summary>
''' Holds one syslog message: facility, severity level and text, set together by the three-argument
''' constructor.
''' </summary>
Public Class Message
    Public Property Facility() As Integer
    Public Property Level() As Integer
    Public Property Text() As String
    
    Public Sub New()
    End Sub
    
    Public Sub New(ByVal facility As Integer,ByVal level As Integer,ByVal text As String)
        Me.Facility = facility
        Me.Level = level
        Me.Text = text
    End Sub
End Class


''' <summary>
''' UdpClient subclass that exposes the protected Active flag through IsActive and closes a
''' still-active client when it is finalised.
''' </summary>
Public Class Helper
    Inherits UdpClient

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal ipe As System.Net.IPEndPoint)
        MyBase.New(ipe)
    End Sub


    ''' <summary>
    ''' Closing before base finalisation releases a socket its owner never closed, once the object
    ''' is collected.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If (Me.Active = true) Then
            Me.Close
        End If
        
        MyBase.Finalize
    End Sub

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return Me.Active
        End Get
    End Property
End Class
End Namespace
