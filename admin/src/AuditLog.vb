' Records audit events and sends each one to up to three sinks chosen by configuration: a shared
' comma-separated log file, the Windows Application event log and a syslog server. Add cleans the
' user ID and message, and maps the message type to a label, an event log entry type and a syslog
' severity. It then writes to each enabled sink and finally hands an alert to sendmail when the
' alert type has a configured recipient. WriteLogFile serialises file writes across processes with
' a named mutex and rolls the file over by size, while ReadAllLog returns the file's contents.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Web
Imports System.Web.Compilation
Imports System.Xml.Serialization


Public Class AuditLog

    ''' <summary>
    ''' Bundles the arguments of one Add call so a caller can build an entry and pass it to the
    ''' Add(LogEntry) overload; AlertType defaults to None, which sends no alert.
    ''' </summary>
    Friend Class LogEntry
        Friend _MessageType As AuditLog.MessageType
        Friend _UserID As String
        Friend _message As String
        Friend _AlertType As AuditLog.AlertType = AuditLog.AlertType.None
        Public Sub New(ByRef MessageType As AuditLog.MessageType, ByRef UserID As String, ByRef message As String, Optional ByRef AlertType As AuditLog.AlertType = AuditLog.AlertType.None)
            _MessageType = MessageType
            _UserID = UserID
            _message = message
            _AlertType = AlertType
        End Sub
    End Class

    ''' <summary>
    ''' Chooses the label, event log entry type and syslog severity that Add gives an entry; PLAIN
    ''' gets no label, so its log-file line carries an empty type field.
    ''' </summary>
    Friend Enum MessageType
        Success = 0
        PasscodeOK = 1
        AccessDeniad = 2
        Warning = 3
        Fatal = 4
        Information = 5
        PLAIN = 6 'the message alone, as the gateway writes its own lines
    End Enum

    ''' <summary>
    ''' Chooses which configured recipient, if any, Add notifies after logging; FatalError has no
    ''' case in Add's alert switch, so it sends nothing there, while a Fatal message type mails the
    ''' fatal-error recipient by itself.
    ''' </summary>
    Friend Enum AlertType
        None = 0
        License = 1
        UserDisabled = 2
        GatewayDown = 3
        LDAPTimeout = 4
        FatalError = 5
        BatchMaster = 6
        PasswordReset = 7
        HelpDesk = 8
    End Enum

    ''' <summary>
    ''' Shared by every instance and read on each Add, so whatever value it holds at that moment
    ''' becomes the process field of the file line, part of the event log source name and part of
    ''' the syslog text.
    ''' </summary>
    Public Shared CallingProcess As String

    Private mydebug As New mydebug
    Private oCrypt As New scrypt
    Private envm As New EnvironmentConfig
    ''' <summary>
    ''' Field initializers run in declaration order, so envm is already built when it is passed to
    ''' secommon here.
    ''' </summary>
    Private secommon As New secommon(envm)

    Private WithEvents EventLog1 As EventLog

    ''' <summary>
    ''' Blocks until this thread owns the named log mutex, which is shared by every thread or
    ''' process in the same session that opens the same name. An AbandonedMutexException means a
    ''' previous owner ended without releasing it, but ownership still passes to this thread, so the
    ''' catch leaves logmutex set and it is returned. Any other failure clears it, and the loop
    ''' retries every 500 ms with no limit.
    ''' </summary>
    Private Function GetLogMutex() As Threading.Mutex
        Do
            Dim logmutex As Mutex = Nothing
            Try
                logmutex = New Mutex(False, "LorviLinLog")
                logmutex.WaitOne()
            Catch abandonedException As AbandonedMutexException
            Catch ex As Exception
                logmutex = Nothing
            End Try
            If logmutex IsNot Nothing Then
                Return logmutex
            End If
            System.Threading.Thread.Sleep(500)
        Loop
    End Function

    ''' <summary>
    ''' Appends one line while holding the mutex, so rollover and append from different processes
    ''' cannot interleave. Once the file exceeds 5,000,000 bytes it is renamed with a suffix of day,
    ''' abbreviated month, year, hour and minute joined by underscores, with hour and minute
    ''' unpadded. The append then creates a fresh file. Errors reach the debug output only, and the
    ''' Finally releases and disposes the mutex whether or not the write succeeded.
    ''' </summary>
    Private Sub WriteLogFile(ByVal sLog As String)
        Dim logmutex As Threading.Mutex = Nothing
        Try
            logmutex = GetLogMutex()
            Dim logfile As String = AppEnvironment.sDirData & "\LOG\LOG"
            If System.IO.File.Exists(logfile) Then
                Dim oFileInfo As New FileInfo(logfile)
                If (oFileInfo.Length > 5000000) Then
                    Dim sDateTime = Now.Day & "_" & Now.ToString("MMM") & "_" & Now.Year & "_" & Now.Hour & "_" & Now.Minute
                    Dim sNewName = logfile & "_" & sDateTime
                    mydebug.message("a", "log.Rolling over log file to " & sNewName)
                    oFileInfo.MoveTo(sNewName)
                End If
            End If
            ' ReadAllLog decodes with the same configured encoding, so it reads back what is
            ' written here.
            Dim fileEncoding As Encoding = Encoding.GetEncoding(AppEnvironment.sStringEncoding)
            Using writer As StreamWriter = New StreamWriter(logfile, True, fileEncoding)
                writer.Write(sLog & vbCrLf)
            End Using
        Catch ex As Exception
            mydebug.message_ex("a", "log.WriteLogFile: ex: ", ex)
        Finally
            If logmutex IsNot Nothing Then
                logmutex.ReleaseMutex()
                logmutex.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the whole text of the given file, or of the live log file when no path is passed. It
    ''' takes no mutex and has no error handling, so a missing file raises an exception to the
    ''' caller.
    ''' </summary>
    Friend Function ReadAllLog(Optional logfile As String = Nothing) As String
        mydebug.message("a", "log.ReadAllLog: begin")
        If logfile Is Nothing Then
            logfile = AppEnvironment.sDirData & "\LOG\LOG"
        End If
        mydebug.message("a", "log.ReadAllLog: opening " & logfile & " ...")
        Dim fileEncoding As Encoding = Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        Dim log As String = ""
        Using reader As StreamReader = New StreamReader(logfile, fileEncoding)
            log = reader.ReadToEnd()
        End Using
        mydebug.message("a", "log.ReadAllLog: end")
        Return log
    End Function

    ''' <summary>
    ''' Because the main Add takes its arguments ByRef, the comma and line-break replacements it
    ''' makes are written back into this entry's _UserID and _message fields.
    ''' </summary>
    Friend Sub Add(ByRef logentry As LogEntry)
        Add(logentry._MessageType, logentry._UserID, logentry._message, logentry._AlertType)
    End Sub

    ''' <summary>
    ''' Logs one event to every enabled sink and then raises its alert. On Error sends any failing
    ''' statement to L0, which writes the error to the debug output and resumes at the next
    ''' statement, so a failure in one sink still lets the later sinks and the alert run.
    ''' </summary>
    Friend Sub Add(ByRef MessageType As AuditLog.MessageType, ByRef UserID As String, ByRef message As String, Optional ByRef AlertType As AuditLog.AlertType = AuditLog.AlertType.None)
        On Error GoTo L0
        Dim sMT As String = ""
        Dim eMT As EventLogEntryType
        ' Stays 4 only if MessageType matches no case below.
        Dim syslogpri = 4 ' default to warning
        Dim sMachineName = System.Environment.MachineName

        'Remove any commas from UserID and Message
        UserID = Replace(UserID, ",", " ")
        ' Commas would split fields in the comma-separated log line. Because UserID and message
        ' are ByRef, the caller's variables receive these cleaned values too.
        message = Replace(message, ",", " ")

        'Remove any CRLF's from UserID and Message
        UserID = Replace(Replace(Replace(UserID, Chr(13) & Chr(10), " "), Chr(13), " "), Chr(10), " ")
        ' CRLF pairs are replaced before lone CR and LF, so a CRLF becomes one space rather than
        ' two, and each entry stays on a single line of the file.
        message = Replace(Replace(Replace(message, Chr(13) & Chr(10), " "), Chr(13), " "), Chr(10), " ")

        ' Syslog severities run lower for more severe, so Fatal's 2 outranks Warning's 4.
        Select Case MessageType
            Case AuditLog.MessageType.Success
                sMT = "Success"
                eMT = EventLogEntryType.SuccessAudit
                syslogpri = 5 'notice
            Case AuditLog.MessageType.PasscodeOK
                sMT = "Passcode OK"
                eMT = EventLogEntryType.SuccessAudit
                syslogpri = 5 'notice
            Case AuditLog.MessageType.AccessDeniad
                sMT = "Access Denied"
                eMT = EventLogEntryType.FailureAudit
                syslogpri = 5 'notice
            Case AuditLog.MessageType.Warning
                sMT = "Warning"
                eMT = EventLogEntryType.Warning
                syslogpri = 4 'warning
            Case AuditLog.MessageType.Fatal
                sMT = "Fatal Error"
                eMT = EventLogEntryType.Error
                syslogpri = 2 'critical
                ' Fatal messages mail the fatal-error recipient here, whatever AlertType was
                ' passed, and before any sink has written the entry.
                If AppEnvironment.sAlertFatalError <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " Fatal Error " & message, AppEnvironment.sAlertFatalError)
                End If
            Case AuditLog.MessageType.Information
                sMT = "Information"
                eMT = EventLogEntryType.Information
                syslogpri = 6 'informational
            Case AuditLog.MessageType.PLAIN
                eMT = EventLogEntryType.Information
                syslogpri = 6 'informational
        End Select

        ' Combines Now for the date with TimeOfDay for a zero-padded 24-hour time, so 9:05:03 in
        ' the morning renders as 09:05:03; the same string heads both the file line and the syslog
        ' text.
        Dim sDateTime = Now.Day & " " & Now.ToString("MMM") & " " & Now.Year & " " & TimeOfDay.ToString("HH:mm:ss")

        ' Gives five comma-separated fields: time, calling process, type label, user ID and
        ' message, e.g. "<time>,<process>,Warning,user1,disk low".
        Dim Logging = sDateTime & "," & CallingProcess & "," & sMT & "," & UserID & "," & message

        mydebug.message("a", "log.Add Logging " & Logging)

        If AppEnvironment.bUseLogFile Then
            WriteLogFile(Logging)
        End If

        ' A new EventLog is created and disposed on each call. Its Source names the calling
        ' process, and the entry text carries the user ID and message but not the type label,
        ' which eMT conveys instead.
        If AppEnvironment.bUseEventlog Then
            EventLog1 = New EventLog
            EventLog1.Log = "Application"
            EventLog1.Source = "LorviLin " & CallingProcess
            EventLog1.WriteEntry("UserID=" & UserID & " " & message, eMT)
            EventLog1.Dispose()
        End If

        Dim hostname As String = Dns.GetHostName
        If AppEnvironment.bUseSyslog Then
            mydebug.message("a", "log.syslog enabled server=" & AppEnvironment.sSyslogServerAddress)
            Dim syslog As New lorvilin.Syslog.Client
            syslog.HostIp = AppEnvironment.sSyslogServerAddress
            Dim facility = 4 'security messages
            Dim slogmessage As String = ""
            ' Only notice-level entries (success, passcode OK and access denied) carry the type
            ' label in the syslog text; for the others the severity alone tells them apart.
            If syslogpri = 5 Then 'Notice
                slogmessage = sDateTime & " " & hostname & " " & CallingProcess & " " & "UserID=" & UserID & " " & sMT & " " & message
            Else
                slogmessage = sDateTime & " " & hostname & " " & CallingProcess & " " & "UserID=" & UserID & " " & message
            End If
            mydebug.message("a", "log.syslog sending message " & slogmessage)
            syslog.Send(New lorvilin.Syslog.Message(facility, syslogpri, slogmessage))
            syslog.Close()
        Else
            mydebug.message("a", "log.syslog disabled")
        End If

        ' Alert routing runs after all sinks. Each case mails only when its recipient setting is
        ' non-empty, and the password reset, help desk and user disabled alerts add the user ID to
        ' the text.
        Select Case AlertType
            Case AuditLog.AlertType.None
                Exit Sub
            Case AuditLog.AlertType.BatchMaster
                If AppEnvironment.sAlertBatchMaster <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " Batch Master " & message, AppEnvironment.sAlertBatchMaster)
                End If
            Case AuditLog.AlertType.GatewayDown
                If AppEnvironment.sAlertGatewayDown <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " Gateway " & message, AppEnvironment.sAlertGatewayDown)
                End If
            Case AuditLog.AlertType.LDAPTimeout
                If AppEnvironment.sAlertLDAPTimeout <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " LDAP Timeout " & message, AppEnvironment.sAlertLDAPTimeout)
                End If
            Case AuditLog.AlertType.License
                If AppEnvironment.sAlertLicense <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " License " & message, AppEnvironment.sAlertLicense)
                End If
            Case AuditLog.AlertType.PasswordReset
                If AppEnvironment.sAlertPasswordReset <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " Password Reset UserID=" & UserID & " " & message, AppEnvironment.sAlertPasswordReset)
                End If
            Case AuditLog.AlertType.HelpDesk
                If AppEnvironment.sAlertHelpDesk <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " Emergency HelpDesk Access UserID=" & UserID & " " & message, AppEnvironment.sAlertHelpDesk)
                End If
            Case AuditLog.AlertType.UserDisabled
                If AppEnvironment.sAlertUserDisabled <> vbNullString Then
                    sendmail("LorviLin Alert From " & sMachineName & " User Disabled UserID=" & UserID & " " & message, AppEnvironment.sAlertUserDisabled)
                End If
            Case Else
                Exit Sub
        End Select

        ' Keeps a normal run from falling into the error handler below.
        Exit Sub
L0:
        If (Err.Number) Then
            mydebug.message("a", "log.add.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a line-oriented request of keyword-value pairs and hands it to secommon.writesmsid
    ''' rather than sending mail itself. The recipient is appended directly after EMAIL, the message
    ''' is URL-encoded, the configured admin is the sender, and ALERT True is added only when bAlert
    ''' is set. Returns "OK", or a string starting "ERROR, " when writesmsid reports ERROR or any
    ''' statement fails.
    ''' </summary>
    Friend Function sendmail(ByRef sMessage As String, ByVal sRecipient As String, Optional bAlert As Boolean = True) As String
        On Error GoTo L0
        Dim message As String = ""
        Dim smsdir As String = AppEnvironment.sDirData & "\SMSREQ\"
        Dim sEncMessage As String
        sEncMessage = secommon.seURLEncode(sMessage)
        message = "FLAG AUTH" & vbCrLf
        message = message & "MOBILE_NUMBER EMAIL" & sRecipient & vbCrLf
        message = message & "MESSAGE " & sEncMessage & vbCrLf
        message = message & "SENDER " & AppEnvironment.sMailAdmin & vbCrLf
        message = message & "REALTIME False" & vbCrLf
        If bAlert Then
            message = message & "ALERT True" & vbCrLf
        End If

        Dim iSMSid = secommon.writesmsid(message)
        If iSMSid = "ERROR" Then
            Return "ERROR, failed to get the existing smsid message number"
        End If

        mydebug.message("a", "sendmail.returning OK")
        Return "OK"

L0:
        ' Unlike in Add, errors here end the call, and the error description is returned after the
        ' ERROR prefix.
        If (Err.Number) Then
            mydebug.message("a", "sendmail.---------- WARNING ERROR " & Err.Description)
            Return "ERROR, " & Err.Description
        End If
    End Function

End Class
