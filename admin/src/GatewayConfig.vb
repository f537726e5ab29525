''' <summary>
''' Loads the gateway configuration from gateway.ini and turns it into the running list of message
''' handlers. A getconfig call with an empty handler number fills the global fields: the gateway
''' list, the reinit flag and the proxy and HTTP options. A call with a handler number fills that
''' handler's descriptive fields and keeps any other setting lines for getextraconfig.
''' createhandlerlist relies on the global state of the same instance, so getconfig must run first.
''' It then adds, enables or disables push handlers to match server.ini and copies the global proxy
''' into each handler that asks for it.
''' </summary>
Class GatewayConfig
    Friend Shared env As AppEnvironment
    Friend Shared mylog As AuditLog
    Friend Shared EnvironmentManager As EnvironmentConfig
    Friend Shared mysecommon As secommon
    Friend Shared sInstallDir As String = ""
    Friend Shared mydebug As mydebug = Nothing
    Friend Shared myeventlog As EventLog = Nothing
    ''' <summary>
    ''' Lock object that serializes writes through mydebug, so lines from concurrent handler threads
    ''' do not interleave.
    ''' </summary>
    Private Shared debuglock As New Object
    Friend Shared sDirtmp As String
    ''' <summary>
    ''' When logtest is True, writelog captures messages into logtest_result and logtest_body
    ''' instead of writing them to the audit log.
    ''' </summary>
    Friend Shared logtest As Boolean = False
    Friend Shared logtest_result As String = ""
    Friend Shared logtest_body As String = ""

    Friend Shared Sub shared_debug(ByRef s As String, Optional ByRef smodule As String = "Main")
        ' Output is produced only when a debug object exists and has debugging switched on, so
        ' callers can call this freely. The module label is padded to 12 characters so that the
        ' messages line up in columns.
        If (Not mydebug Is Nothing AndAlso mydebug.bDebug = True) Then
            SyncLock debuglock
                mydebug.message("a", " [" & smodule.PadRight(12) & "] " & s, "")
            End SyncLock
        End If
    End Sub
    Friend Shared Sub writelog(ByVal mt As AuditLog.MessageType, ByRef userid As String, ByRef message As String, Optional ByVal bEventlog As Boolean = True)
        ' In test mode the message prefix chooses where the text goes. For example,
        ' "UPDATERESULT:OK" sets logtest_result to "OK", and a later "APPENDRESULT:!" makes it
        ' "OK!". Substring(13) removes the 13-character prefix. Any other message is appended to
        ' logtest_body as one line, with carriage returns shown as " / ".
        If (logtest = True) Then
            If (message.StartsWith("UPDATERESULT:")) Then
                logtest_result = message.Substring(13)
            ElseIf (message.StartsWith("APPENDRESULT:")) Then
                logtest_result = logtest_result & message.Substring(13)
            Else
                logtest_body = logtest_body & message.Replace(vbCr, " / ") & vbCrLf
            End If
        Else
            ' Outside test mode every message goes to the shared audit log with no alert level.
            ' The shared mylog must therefore be set before writelog is called.
            mylog.Add(mt, userid, message, AuditLog.AlertType.None)
        End If
    End Sub
    Private Sub debug(ByRef s As String)
        ' Tags each line with the handler number this instance was configured for. The global
        ' configuration has an empty number, so its lines are tagged just "Envgw:".
        shared_debug("  " & s, "Envgw:" & sHandlerNumber)
    End Sub
    Friend Shared Function getfile(ByRef sFile As String) As String
        ' StreamReader throws when the file cannot be opened, so a missing file reaches the caller
        ' as an exception rather than as a Nothing result.
        Dim sr As New System.IO.StreamReader(sFile)
        shared_debug("getfile.opening file " & sFile)
        getfile = sr.ReadToEnd
        sr.Close()
    End Function

    Friend Function getconfig(ByVal sHandlerNumber As String, ByVal sInstallDir As String) As Boolean
        ' Any runtime error is logged below and execution resumes at the statement after the one
        ' that failed. A bad value for one setting, such as a non-Boolean GatewayEnabled,
        ' therefore leaves that field at its previous value while parsing carries on.
        On Error GoTo ex
        Dim es As New AesCipher
        Dim sIniPath As String
        Dim bGlobal As Boolean
        Dim buff As String
        Dim t() As String
        Dim sLine As String

        debug("        getconfig:begin: index:" & sHandlerNumber)

        Me.sHandlerNumber = sHandlerNumber
        bGlobal = (sHandlerNumber.Length = 0)
        ' Passing Nothing reuses the shared install directory, and passing a value makes that
        ' value the new shared one. Later calls, including the per-handler ones, can therefore
        ' pass Nothing and read the same file.
        If (sInstallDir Is Nothing) Then
            sInstallDir = GatewayConfig.sInstallDir
        Else
            GatewayConfig.sInstallDir = sInstallDir
        End If

        If sInstallDir = "" Then
            ' An empty install directory falls back to gateway.ini in the parent of the current
            ' working directory.
            sIniPath = "..\gateway.ini"
            buff = getfile(sIniPath)
        Else
            sIniPath = sInstallDir & "\gateway.ini"
            buff = getfile(sIniPath)
        End If
        ' If getfile throws, the error handler resumes on the line after the assignment with buff
        ' still Nothing. This check is what turns an unreadable ini into a False result, and in
        ' that case bGatewayIniFound stays False.
        If buff Is Nothing Then
            debug("        getconfig.#### ERROR: Failed to open gateway.ini")
            getconfig = False
            Exit Function
        End If
        ' This flag decides later whether createhandlerlist builds its handlers from the ini or
        ' falls back to trial or email handlers.
        bGatewayIniFound = True
        t = Split(buff, vbCrLf)
        If sHandlerNumber.Length > 0 Then
            debug("        getconfig.Getting Settings For handler " & sHandlerNumber & "...")
        Else
            debug("        getconfig.Getting global settings...")
        End If
        ' The list is rebuilt on every call, so it holds only the unrecognized settings from the
        ' most recent handler read.
        lines = New ArrayList

        For Each sLine In t
            ' Comment lines starting with "#", section headers starting with "[", blank lines and
            ' lines without "=" are skipped. Each remaining line is split at its first "=", so
            ' "Proxy=a=b" gives param "Proxy" and value "a=b".
            If Left(sLine, 1) <> "#" And Left(sLine, 1) <> "[" And sLine <> "" And InStr(sLine, "=") Then
                Dim param As String = Left(sLine, InStr(sLine, "=") - 1)
                Dim value As String = Mid(sLine, InStr(sLine, "=") + 1)
                ' Global keys are matched only when no handler number was given. Per-handler calls
                ' ignore them, and global calls ignore every other key.
                If sHandlerNumber = "" Then
                    'global settings
                    Select Case param
                        Case "GatewayList"
                            sGatewayList = value
                            debug("        getconfig:Global setting: GatewayList: " & sGatewayList)
                        Case "GatewayReinit"
                            bGatewayReinit = Boolean.Parse(value)
                            debug("        getconfig:Global setting: GatewayReinit: " & bGatewayReinit.ToString)
                        Case "Proxy"
                            httpsettings.sProxy = value
                            debug("        getconfig:Global setting: Proxy: " & httpsettings.sProxy)
                        Case "Proxy2"
                            httpsettings.sProxy2 = value
                            debug("        getconfig:Global setting: Proxy2: " & httpsettings.sProxy2)
                        Case "ProxyUserID"
                            httpsettings.sProxyUserID = value
                            debug("        getconfig:Global setting: ProxyUserID: " & httpsettings.sProxyUserID)
                        Case "ProxyPassword"
                            httpsettings.sProxyPassword = value
                            ' The proxy password is never written to the debug log. Only eight
                            ' asterisks appear, and only when a value is set.
                            debug("        getconfig:Global setting: ProxyPassword: " & If(String.IsNullOrEmpty(httpsettings.sProxyPassword), "", "********"))
                        Case "KeepAlive"
                            httpsettings.bHttpWebRequest_bKeepAlive = Boolean.Parse(value)
                            debug("        getconfig:Global setting: KeepAlive: " & httpsettings.bHttpWebRequest_bKeepAlive.ToString)
                        Case "Expect100Continue"
                            httpsettings.bHttpWebRequest_bExpect100Continue = Boolean.Parse(value)
                            debug("        getconfig:Global setting: Expect100Continue: " & httpsettings.bHttpWebRequest_bExpect100Continue.ToString)
                        Case "UnsafeHeaderParsing"
                            httpsettings.bHttpWebRequest_bUnsafeHeaderParsing = Boolean.Parse(value)
                            debug("        getconfig:Global setting: UnsafeHeaderParsing: " & httpsettings.bHttpWebRequest_bUnsafeHeaderParsing.ToString)
                        Case Else
                            'ignore the rest
                    End Select
                Else
                    Dim found As Boolean = False
                    ' For handler "1", every line that does not begin with a digit matches, so
                    ' un-prefixed keys belong to handler 1. For other numbers the line must begin
                    ' with that number, and the next character must not be a digit. With handler
                    ' "2", "2GatewayName=x" matches, while "21GatewayName=x" does not, because '1'
                    ' follows the "2".
                    If sHandlerNumber = "1" AndAlso Char.IsDigit(sLine(0)) = False Then
                        'don't know why but this is exactly as it was before 
                        'we used to match on the first digit of the handler number
                        found = True
                    ElseIf sLine.StartsWith(sHandlerNumber) AndAlso Char.IsDigit(sLine(sHandlerNumber.Length)) = False Then
                        found = True
                    End If
                    If found Then
                        ' The numeric prefix is cut off for every handler except "1", whose keys
                        ' carry no prefix. "2GatewayName" thus becomes "GatewayName" before it is
                        ' compared below.
                        If sHandlerNumber <> "1" Then
                            '2020-03-31 - old behavour was that we did not strip the handler number
                            param = param.Substring(sHandlerNumber.Length)
                        End If
                        'single handler
                        Select Case param
                            Case "GatewayName"
                                sGatewayDesc = value
                            Case "GatewayGUID"
                                sGatewayGUID = value
                            Case "GatewayType"
                                ' The value is upper-cased before parsing, so "web" in the ini
                                ' maps to HandlerType.WEB. An unknown name raises an error, which
                                ' the handler at the end of this function logs before moving on.
                                eGatewayType = [Enum].Parse(GetType(Handler.HandlerType), value.ToUpper)
                            Case "GatewayDomain"
                                sGatewayDomain = value
                            Case "GatewayCountryCode"
                                sGatewayCountryCode = value
                            Case "GatewayEnabled"
                                bGatewayEnabled = Boolean.Parse(value)
                            Case "GatewayInit"
                                iGatewayInit = Integer.Parse(value)
                            Case "UseProxy"
                                useproxy = Boolean.Parse(value)
                            Case Else
                                ' Settings this function does not recognize are kept as
                                ' "param=value" with the prefix already removed. getextraconfig
                                ' later offers them to the handler itself.
                                lines.Add(param & "=" & value)

                        End Select
                    Else
                        'no match.
                    End If
                End If
            End If
        Next
        If sHandlerNumber.Length > 0 Then
            debug("        getconfig:GatewayDesc = " & sGatewayDesc)
            debug("        getconfig:GatewayGUID = " & sGatewayGUID)
            debug("        getconfig:GatewayType = " & eGatewayType.ToString)
            debug("        getconfig:GatewayDomain = " & sGatewayDomain)
            debug("        getconfig:GatewayCountryCode = " & sGatewayCountryCode)
            debug("        getconfig:GatewayEnabled = " & bGatewayEnabled.ToString)
            debug("        getconfig:UseProxy = " & useproxy.ToString)
        End If
        debug("        getconfig:end")
        Return True
' This label is reached only through On Error, because the normal path returns True above it.
' Resume Next sends control back into the loop after the statement that failed.
ex:
        If Err.Number Then
            debug("        getconfig.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    Friend Sub getextraconfig(ByRef hnd As Handler)
        ' If getconfig has not been called yet, or has only run for global settings before any
        ' handler read, there is nothing to apply.
        If (Me.lines Is Nothing = False) Then
            For Each sLine As String In lines
                Dim param As String = Left(sLine, InStr(sLine, "=") - 1)
                Dim val As String = Mid(sLine, InStr(sLine, "=") + 1)
                ' The handler's readsetting decides whether it understands each key. Its Boolean
                ' result only chooses which debug message is written, and ignored keys are dropped
                ' without any error.
                If hnd.readsetting(param, val) Then debug("getextraconfig." & param & " = " & val) Else debug("getextraconfig.ignored:" & param & " = " & val)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Requires getconfig to have run on this instance with an empty handler number, because the
    ''' choice of branch, the gateway list and the proxy values all come from that call.
    ''' </summary>
    Friend Function createhandlerlist(ByVal bCreateTrialIfGatewayIniNotFound As Boolean, ByVal bIgnoreDisabled As Boolean, ByVal bLogPushHandlers As Boolean) As List(Of Handler)
        Dim handlerlist As New List(Of Handler)
        debug("createhandlerlist: begin")
        If bGatewayIniFound Then
            'read Handlers from ini file.
            If sGatewayList.Length = 0 Then
                debug("createhandlerlist: GatewayList setting empty")
            Else
                ' GatewayList is a comma-separated list of handler numbers. For "2,3,x", handlers
                ' 2 and 3 are created, and "x" is only logged as malformed and skipped.
                Dim t() = sGatewayList.Split(",")
                For Each s In t
                    debug("createhandlerlist: GatewayList item:" & s)
                    Dim i As Integer = 0
                    If Integer.TryParse(s, i) Then
                        Dim hand As Handler = Handler.Create(i, softtoken.PhoneType.None)
                        If hand Is Nothing Then
                            debug("createhandlerlist. [" & i.ToString & "] Failed to create handler")
                        Else
                            debug("createhandlerlist. [" & i.ToString & "] Handler created successfully:" & hand.desc)
                            debug("createhandlerlist. [" & i.ToString & "] useproxy:" & hand.useproxy.ToString)
                            debug("createhandlerlist. [" & i.ToString & "] httpsettings object ok " & (httpsettings IsNot Nothing).ToString)
                        End If
                        ' A handler that failed to create is left out. Disabled handlers are
                        ' included only when bIgnoreDisabled is False, so a caller can still list
                        ' or show them.
                        If hand IsNot Nothing Then
                            If hand.enabled Then
                                debug("createhandlerlist. [" & i.ToString & "] Handler enabled, adding to list")
                                handlerlist.Add(hand)
                            Else
                                If bIgnoreDisabled Then
                                    debug("createhandlerlist. [" & i.ToString & "] Handler is disabled:" & hand.desc)
                                Else
                                    debug("createhandlerlist. [" & i.ToString & "] Handler is disabled, but bIgnoreDisabled false: " & hand.desc)
                                    handlerlist.Add(hand)
                                End If
                            End If
                        End If
                    Else
                        debug("createhandlerlist: malformed GatewayList index")
                    End If
                Next
            End If
            bCreateTrialIfGatewayIniNotFound = False
        ElseIf bCreateTrialIfGatewayIniNotFound Then
            debug("createhandlerlist: gateway ini was not found: creating trial handlers...")
            Dim web1 As New Handler_Web
            With (web1)
                .type = Handler.HandlerType.WEB
                .index = 2
                .desc = "AQL_Trial"
                .domain = ""
                .countrycode = "1,44,971"
                .trial_licence = True
                .sTemplateFile = "aql_control.txt"
                .enabled = True
                .useproxy = True
            End With
            handlerlist.Add(web1)

            Dim web2 As New Handler_Web
            With (web2)
                .index = 3
                .type = Handler.HandlerType.WEB
                .desc = "CM_Trial"
                .domain = ""
                .countrycode = ""
                .trial_licence = True
                .sTemplateFile = "cm_control.txt"
                .enabled = True
                .useproxy = True
            End With
            handlerlist.Add(web2)

            Dim voipaql As New Handler_Web
            With (voipaql)
                .index = 4
                .type = Handler.HandlerType.VOICE
                .desc = "AQL_Voip_Trial"
                .domain = ""
                .countrycode = ""
                .trial_licence = True
                .sTemplateFile = "aqlvoip_control.txt"
                .enabled = True
                .useproxy = True
            End With
            handlerlist.Add(voipaql)

            bCreateTrialIfGatewayIniNotFound = True
        Else
            ' Last fallback when there is no ini and no trial: a single concurrent email handler
            ' with index 1 and guid "1", starting in the INIT state.
            debug("createhandlerlist: gateway ini was not found")
            Dim email As New Handler_Email
            With (email)
                .index = 1
                .type = Handler.HandlerType.EMAIL
                .desc = "Email"
                .domain = ""
                .countrycode = ""
                .trial_licence = False
                .guid = "1"
                .init_attempts = 0
                .state = Handler.HandlerState.INIT
                .ThreadingModel = Handler.HandlerThreadingModel.CONCURRENT
            End With
            handlerlist.Add(email)
        End If

        ' Push handlers are reconciled before proxies are applied, so newly created push handlers
        ' that have useproxy set also receive the proxy settings.
        setpushhandlers(handlerlist, bLogPushHandlers)

        'add proxy settings
        For Each h As Handler In handlerlist
            AddProxySettings(h)
        Next
        debug("createhandlerlist: returning handler list of size " & handlerlist.Count.ToString)
        ' Every handler is logged with its description padded to 32 characters and its guid, so a
        ' handler with a Nothing desc would throw here.
        For Each h As Handler In handlerlist
            debug("createhandlerlist:   " & h.desc.PadRight(32) & ":" & h.guid)
        Next
        debug("createhandlerlist: end")
        Return handlerlist
    End Function


    Friend Function PushRequired() As Boolean
        debug("PushRequired: begin")
        ' Starts as False, so when server.ini cannot be read, the exception is caught and push is
        ' reported as not required.
        PushRequired = False
        Try
            Dim svini As New inifile
            svini.sInifile = AppEnvironment.sInstallDirFromEnv & "server.ini"
            Dim st As Hashtable = svini.GetValuesForAllDomains("SoftTokenAllowed")
            Dim osaol As Hashtable = svini.GetValuesForAllDomains("OneSwipeAllowOnLine")
            ' Push is required if any domain has SoftTokenAllowed set to "True" and also has
            ' OneSwipeAllowOnLine set to "True". Both comparisons are exact and case-sensitive
            ' strings.
            For Each k As String In st.Keys
                Dim v As String = st(k)
                debug("PushRequired: key:" & k & " value:" & v)
                If v = "True" Then
                    ' The domain prefix is the text before the first capital "S" in the key. For
                    ' example, a key "7SoftTokenAllowed" gives domain "7" and the lookup key
                    ' "7OneSwipeAllowOnLine".
                    Dim domain As String = k.Substring(0, k.IndexOf("S"))
                    debug("PushRequired:   extracted domain:'" & domain & "'")
                    Dim key2 As String = domain & "OneSwipeAllowOnLine"
                    debug("PushRequired:   key2:" & key2)
                    If osaol.ContainsKey(key2) Then
                        Dim value2 As String = osaol(key2)
                        debug("PushRequired:   value2:" & value2)
                        If value2 = "True" Then
                            PushRequired = True
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            debug("PushRequired: ex:" & ex.Message)
        End Try
        debug("PushRequired: end")
    End Function

    ''' <summary>
    ''' Has three outcomes. When push is required and push handlers exist, any that are disabled are
    ''' enabled again and reset to INIT. When push is required and none exist, new ones are created.
    ''' When push is not required, every push handler is disabled.
    ''' </summary>
    Friend Sub setpushhandlers(ByRef handlerlist As List(Of Handler), ByVal bLog As Boolean)
        debug("setpushhandlers: begin")
        Dim bPushRequired As Boolean = PushRequired()
        debug("setpushhandlers: push required: " & bPushRequired.ToString)
        Dim bPushHandlerExists As Boolean = False
        debug("setpushhandlers: checking existing handlers...")
        ' Push handlers are recognized by type through TryCast, not by index or description.
        For Each h In handlerlist
            debug("setpushhandlers: - " & h.desc)
            Dim phone_handler As Handler_Push = TryCast(h, Handler_Push)
            If phone_handler Is Nothing = False Then
                bPushHandlerExists = True
                Exit For
            End If
        Next
        debug("setpushhandlers: push handlers already created: " & bPushHandlerExists.ToString)
        If bPushRequired Then
            If bPushHandlerExists Then
                debug("setpushhandlers: push required: enabling push handlers...")
                For Each h In handlerlist
                    Dim phone_handler As Handler_Push = TryCast(h, Handler_Push)
                    If phone_handler Is Nothing = False Then
                        If phone_handler.enabled Then
                            debug("setpushhandlers: push required: already enabled: " & phone_handler.desc)
                        Else
                            debug("setpushhandlers: push required: enabling: " & phone_handler.desc)
                            phone_handler.enabled = True
                            phone_handler.state = Handler.HandlerState.INIT
                            If bLog Then writelog(AuditLog.MessageType.PLAIN, "System", phone_handler.logdesc & " added")
                        End If
                    End If
                Next
            Else
                debug("setpushhandlers: push required: creating push handlers...")
                Dim push_handlers As New List(Of Handler_Push)
                ' Creates one handler per phone type other than None. Each handler's index is 1000
                ' plus the enum value of its type, so push indexes stay apart from the small
                ' numbers used in GatewayList.
                For Each phone_type As softtoken.PhoneType In [Enum].GetValues(GetType(softtoken.PhoneType))
                    If phone_type <> softtoken.PhoneType.None Then
                        debug("setpushhandlers: push required:   creating push handler:" & phone_type.ToString)
                        Dim phone_handler As Handler_Push = Handler.Create(1000 + phone_type, phone_type)
                        If phone_handler Is Nothing = False Then
                            push_handlers.Add(phone_handler)
                        Else
                            debug("setpushhandlers: push required:   error creating handler for " & phone_type.ToString)
                        End If
                    End If
                Next
                For Each push_handler As Handler_Push In push_handlers
                    push_handler.countrycode = ""
                    push_handler.domain = ""
                    ' Only iOS handlers have bHTTP set to False, and every other phone type uses
                    ' HTTP.
                    push_handler.bHTTP = (push_handler.phone_type <> softtoken.PhoneType.iOS)
                    handlerlist.Add(push_handler)
                    ' Audit entries are written only when the caller asked for them through bLog,
                    ' and only for handlers that are actually added, enabled or disabled.
                    If bLog Then writelog(AuditLog.MessageType.PLAIN, "System", push_handler.logdesc & " added")
                Next
            End If
        Else
            debug("setpushhandlers: push required: disabling push handlers...")
            For Each h In handlerlist
                Dim phone_handler As Handler_Push = TryCast(h, Handler_Push)
                If phone_handler Is Nothing = False Then
                    If phone_handler.enabled Then
                        debug("setpushhandlers: push not required: disabling " & phone_handler.desc)
                        phone_handler.enabled = False
                        If bLog Then writelog(AuditLog.MessageType.PLAIN, "System", phone_handler.logdesc & " removed")
                    Else
                        debug("setpushhandlers: push not required: already disabled: " & phone_handler.desc)
                    End If
                    ' The DISABLED state is set on every push handler, even one that was already
                    ' disabled.
                    phone_handler.state = Handler.HandlerState.DISABLED
                End If
            Next
        End If
        debug("setpushhandlers: end")

    End Sub

    ''' <summary>
    ''' Copies the global proxy address, backup proxy and user id into a handler that has useproxy
    ''' set. The stored password is decrypted first, and only when it is non-empty. Any exception is
    ''' logged and swallowed, so a handler can end up with only some of the values copied.
    ''' </summary>
    Friend Sub AddProxySettings(ByVal h As Handler)
        Try
            If (h.useproxy) Then
                debug("AddProxySettings: [" & h.desc & "] adding...")
                h.httpsettings.sProxy = httpsettings.sProxy
                h.httpsettings.sProxy2 = httpsettings.sProxy2
                h.httpsettings.sProxyUserID = httpsettings.sProxyUserID
                If (String.IsNullOrEmpty(httpsettings.sProxyPassword) = False) Then
                    h.httpsettings.sProxyPassword = Handler.decrypt(httpsettings.sProxyPassword, Nothing)
                End If
            Else
                debug("AddProxySettings: [" & h.desc & "] not required")
            End If
        Catch ex As System.Exception
            debug("AddProxySettings: [" & h.desc & "] ex:" & ex.Message)
        End Try
    End Sub

    Friend Shared Sub DeleteHandlerStatusFiles(Optional ByRef preserve As ArrayList = Nothing)
        ' Handler status files live in the SMSGATEWAY_TMP data directory and are named "handler_"
        ' followed by the handler guid.
        Dim fp As datadir = datadir.GetDataDir("SMSGATEWAY_TMP")
        Dim fs As String() = fp.getfiles
        For Each sFile As String In fs
            ' The prefix check is case-insensitive, but the guid taken from the rest of the file
            ' name is compared to h.guid with exact case.
            If sFile.ToLower.StartsWith("handler_") Then
                Dim sGUID As String = sFile.Substring(8) 'remove "handler_"
                Dim bDelete As Boolean = True
                ' With no preserve list, every handler status file is deleted. Otherwise, files
                ' whose guid matches any handler in the list are kept. Every item in the list must
                ' be a Handler, or the loop's cast fails.
                If (preserve Is Nothing = False) Then
                    'preserve particular handler
                    For Each h As Handler In preserve
                        If sGUID = h.guid Then
                            bDelete = False
                            Exit For
                        End If
                    Next
                End If
                If bDelete Then
                    fp.delete(sFile)
                Else

                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Lazily built table keyed by template file name. The bare key holds the user value, the key
    ''' plus "_secret" holds the password value, and the key plus "_additional" holds an optional
    ''' extra value.
    ''' </summary>
    Private Shared trial As Dictionary(Of String, String) = Nothing
    Private Shared Sub trial_init()
        If (trial Is Nothing) Then
            trial = New Dictionary(Of String, String)
            trial.Item("aql_control.txt") = "AQL_TRIAL_USERNAME"
            trial.Item("aql_control.txt_secret") = "AQL_TRIAL_PASSWORD"
            trial.Item("aqlvoip_control.txt") = "AQL_TRIAL_USERNAME"
            trial.Item("aqlvoip_control.txt_secret") = "AQL_TRIAL_PASSWORD"
            trial.Item("cm_control.txt") = "CM_TRIAL_ACCOUNT"
            trial.Item("cm_control.txt_secret") = "CM_TRIAL_PASSWORD"
            trial.Item("cmvoip_control.txt") = "CM_VOIP_TRIAL_ACCOUNT"
            trial.Item("cmvoip_control.txt_secret") = "CM_VOIP_TRIAL_TOKEN"
            trial.Item("cmvoip_control.txt_additional") = "2"
        End If
    End Sub
    ''' <summary>
    ''' Call this before trial_username or trial_password. Those two use the dictionary indexer,
    ''' which throws KeyNotFoundException for a template that is not in the table.
    ''' </summary>
    Friend Shared Function trial_available(ByVal sTemplateFile As String) As Boolean
        trial_init()
        Dim b As Boolean = trial.ContainsKey(sTemplateFile)
        Return b
    End Function
    Friend Shared Function trial_username(ByVal sTemplateFile As String) As String
        trial_init()
        Dim s As String = trial(sTemplateFile)
        Return s
    End Function
    Friend Shared Function trial_password(ByVal sTemplateFile As String) As String
        trial_init()
        ' The password is stored under the template name plus "_secret". For example,
        ' "cm_control.txt" uses the key "cm_control.txt_secret".
        Dim s As String = trial(sTemplateFile & "_secret")
        Return s
    End Function
    Friend Shared Function trial_additional(ByVal sTemplateFile As String) As String
        trial_init()
        ' Only some templates have an additional value, and a missing one gives an empty string
        ' instead of an exception.
        If (trial.ContainsKey(sTemplateFile & "_additional")) Then
            Return trial(sTemplateFile & "_additional")
        Else
            Return ""
        End If
    End Function
    Friend Shared Function trial_getpasswords() As Collection
        trial_init()
        Dim c As New Collection
        ' Gathers the value of every "_secret" entry, which is four values in this table.
        ' Collection keeps duplicates, and the two aql entries hold the same value.
        For Each L As String In trial.Keys
            If L.EndsWith("_secret") Then
                c.Add(trial(L))
            End If
        Next
        Return c
    End Function


    Private sHandlerNumber As String = ""
    ''' <summary>
    ''' Set only when getconfig has read gateway.ini successfully. It chooses the branch in
    ''' createhandlerlist.
    ''' </summary>
    Private bGatewayIniFound As Boolean = False
    Friend sGatewayList As String = ""
    Friend bGatewayReinit As Boolean = False
    ''' <summary>
    ''' Holds the global proxy and HTTP options read by the global getconfig call. AddProxySettings
    ''' copies these values into each handler's own settings.
    ''' </summary>
    Friend httpsettings As New web.httpsettings
    Friend sGatewayDesc As String = ""
    Friend sGatewayGUID As String = ""
    Friend eGatewayType As Handler.HandlerType = Handler.HandlerType.UNKNOWN
    Friend sGatewayDomain As String = ""
    Friend sGatewayCountryCode As String = ""
    Friend iGatewayInit As Integer = 0
    ''' <summary>
    ''' Defaults to True, so a handler whose ini section has no GatewayEnabled line counts as
    ''' enabled.
    ''' </summary>
    Friend bGatewayEnabled As Boolean = True
    Friend useproxy As Boolean = False
    ''' <summary>
    ''' "param=value" strings for handler settings that getconfig did not recognize. The value is
    ''' Nothing until getconfig reaches the parsing loop.
    ''' </summary>
    Friend lines As ArrayList = Nothing

    ''' <summary>
    ''' Plain data carrier for a single outgoing message or push request. It has no behavior, and
    ''' attempts defaults to 5.
    ''' </summary>
    Friend Class Request
        Friend sFlag As String
        Friend bRealTimeCodes As Boolean
        Friend bVoiceCall As Boolean = False
        Friend sSessionID As String
        Friend sMessage As String
        Friend sDestination As String
        Friend sMessageID As String
        Friend sSender As String
        Friend bReplaceExistingSMS As Boolean
        Friend bEmail As Boolean = False
        Friend sUserID As String
        Friend sRecipient As String
        Friend bSimple As Boolean = False
        Friend sMailBoxID As String
        Friend sMailSubject As String
        Friend bAlert As Boolean = False
        Friend sNTPassword As String = ""
        Friend sDN As String = ""
        Friend sDomainNumber As String = ""
        Friend bPush As Boolean = False
        Friend sPushMessage As String = ""
        Friend push_phone_type As softtoken.PhoneType
        Friend sProcess As String = ""
        Friend attempts As Integer = 5
        Friend queue_id As Integer = 0
        Friend queue_result As String
    End Class
End Class
