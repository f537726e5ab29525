' Defines the abstract gateway handler that every concrete handler builds on. Create reads a
' gateway's configuration, picks a concrete subclass and a threading model, and sets the starting
' state. Public methods such as init, test, send, readconfig and writeconfig do the shared work
' and then call the MustOverride do_* members. The shared bConfig flag switches all handlers into
' config-test mode: test then accepts handlers still in INIT, send refuses to send, log output
' goes through configtestlog, and no queue thread is started. In SEQUENTIAL mode, send places each
' request on an in-queue, a single background thread calls do_send for one request at a time, and
' the waiting caller collects the result from an out-queue.
Option Explicit On

Imports System.Threading

Friend MustInherit Class Handler

#Region "Members"

    ''' <summary>
    ''' Shared by every handler instance, so setting it puts all handlers into config-test mode at
    ''' once.
    ''' </summary>
    Public Shared bConfig As Boolean
    Public bNameModified As Boolean
    Public init_attempts As Integer
    ''' <summary>
    ''' INIT and DISABLED make test reject a request (INIT only outside config mode). SEND and
    ''' UNKNOWN let it go on to the domain and country checks.
    ''' </summary>
    Friend Enum HandlerState
        UNKNOWN = 0
        DISABLED = 1
        INIT = 2
        SEND = 3
    End Enum
    Friend Enum WriteStatusFileParam
        Initializing = 0
        PleaseWait = 1
        HandlerState = 2
    End Enum

    Public index As String
    Public desc As String
    Public guid As String
    Public type As HandlerType
    Public state As HandlerState
    Private _enabled As Boolean
    Friend httpsettings As New web.httpsettings
    Friend useproxy As Boolean
    Public domain As String
    Public countrycode As String
    Public trial_licence As Boolean
    Public Shared trial_exceeded As Boolean

    ''' <summary>
    ''' Counter that writeconfig writes as GatewayInit. Forcing a re-init bumps it modulo 10000, so
    ''' 9999 goes back to 0.
    ''' </summary>
    Public forceinit As Integer

    'An individual was using parallel requests through a modem which caused problems. 
    'The modem changed to serial mode so now all request go through the same modem port
    Public ThreadingModel As HandlerThreadingModel ' modem (parallel requests) vs modem mode failover)
    ''' <summary>
    ''' Pause in milliseconds after each request the queue thread sends. It stays 0 unless Create
    ''' sets it (2000 for modem types, 500 for iOS push).
    ''' </summary>
    Public sleep_between_sequential_requests As Integer ' SEQUENTIAL queuing
    ''' <summary>
    ''' Idle poll interval of the queue thread when queue_in is empty.
    ''' </summary>
    Public sleep_between_queue_poll As Integer = 250 ' SEQUENTIAL queuing (milliseconds)

    ''' <summary>
    ''' Create maps VOICE and SMPP to Handler_Web, MAILSMS to Handler_Email and MODEMIP to
    ''' Handler_Modem, so the type can differ from the class that handles it.
    ''' </summary>
    Friend Enum HandlerType
        UNKNOWN = 0
        EMAIL = 1
        WEB = 2
        MODEM = 3
        MODEMIP = 4
        VOICE = 5
        MAILSMS = 6
        SMPP = 7
        PUSH = 8
    End Enum
    Friend Enum HandlerThreadingModel
        SEQUENTIAL
        CONCURRENT
    End Enum

    ''' <summary>
    ''' Every assignment calls on_enabled or on_disabled, even when the value does not change.
    ''' Create and readconfig can therefore each trigger the subclass hook.
    ''' </summary>
    Public Property enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            If _enabled Then
                on_enabled()
            Else
                on_disabled()
            End If
        End Set
    End Property
#End Region

#Region "Factory"

    ''' <summary>
    ''' Returns Nothing when the gateway type is unknown or the push phone type is not one of the
    ''' three handled cases. Errors are logged, and Resume Next carries on at the statement after
    ''' the failing one.
    ''' </summary>
    Public Shared Function Create(ByVal index As String, Optional ByVal push_phone_type As softtoken.PhoneType = softtoken.PhoneType.None) As Handler
        On Error GoTo catch_
        GatewayConfig.shared_debug("----Create: begin: " & index.ToString & " -----------------------------------------", "Handler")

        ' read config
        Dim test As New GatewayConfig
        Dim gateway_type As HandlerType
        Dim bEnabled As Boolean
        ' A non-zero phone type reads the config entry keyed 1000 plus the enum value, for example
        ' value n reads entry 1000+n. That handler is always enabled, whatever the config says.
        If push_phone_type <> 0 Then
            test.getconfig((1000 + push_phone_type).ToString, Nothing)
            gateway_type = HandlerType.PUSH
            bEnabled = True
        Else
            test.getconfig(index, Nothing)
            gateway_type = test.eGatewayType
            bEnabled = test.bGatewayEnabled
        End If

        ' The threading model chosen here can be overwritten later for PUSH, after readconfig has
        ' run.
        Dim h As Handler = Nothing
        Select Case gateway_type
            Case HandlerType.EMAIL
                GatewayConfig.shared_debug("    Create: new EMAIL...", "Handler")
                h = New Handler_Email
                h.ThreadingModel = HandlerThreadingModel.CONCURRENT
            Case HandlerType.WEB
                GatewayConfig.shared_debug("    Create: new WEB...", "Handler")
                h = New Handler_Web
                h.ThreadingModel = HandlerThreadingModel.CONCURRENT
            Case HandlerType.MODEM
                GatewayConfig.shared_debug("    Create: new MODEM...", "Handler")
                h = New Handler_Modem
                h.ThreadingModel = HandlerThreadingModel.SEQUENTIAL
                ' Modems handle one request at a time, with a 2-second gap between sends.
                h.sleep_between_sequential_requests = 2000
            Case HandlerType.MODEMIP
                GatewayConfig.shared_debug("    Create: new MODEMIP...", "Handler")
                h = New Handler_Modem
                h.ThreadingModel = HandlerThreadingModel.SEQUENTIAL
                h.sleep_between_sequential_requests = 2000
            Case HandlerType.VOICE
                GatewayConfig.shared_debug("    Create: new VOICE...", "Handler")
                h = New Handler_Web
                h.ThreadingModel = HandlerThreadingModel.CONCURRENT
            Case HandlerType.MAILSMS
                GatewayConfig.shared_debug("    Create: new MAILSMS...", "Handler")
                h = New Handler_Email
                h.ThreadingModel = HandlerThreadingModel.CONCURRENT
            Case HandlerType.SMPP
                GatewayConfig.shared_debug("    Create: new SMPP...", "Handler")
                h = New Handler_Web
                h.ThreadingModel = HandlerThreadingModel.CONCURRENT
            Case HandlerType.PUSH
                Dim hp As New Handler_Push
                hp.phone_type = push_phone_type
                h = hp
            Case Else
                GatewayConfig.shared_debug("    Create:Unknown type", "Handler")
        End Select

        ' State is decided from bEnabled before readconfig runs. readconfig may set enabled again
        ' but does not change state.
        If Not h Is Nothing Then

            h.type = gateway_type
            h.index = index
            h.init_attempts = 0

            ' Setter runs on_enabled or on_disabled on the new subclass instance.
            h.enabled = bEnabled

            If h.enabled Then
                GatewayConfig.shared_debug("    Create: state INIT", "Main")
                h.state = HandlerState.INIT
            Else
                GatewayConfig.shared_debug("    Create: state DISABLED", "Main")
                h.state = HandlerState.DISABLED
            End If

            h.trial_licence = False

            h.guid = Nothing

            ' read config
            h.readconfig(test)
            ' readconfig overwrites type with the value from the loaded config, so PUSH is set
            ' again here. desc and threading model are chosen by phone type.
            If gateway_type = HandlerType.PUSH Then
                h.type = HandlerType.PUSH

                Select Case push_phone_type
                    Case softtoken.PhoneType.iOS
                        GatewayConfig.shared_debug("    Create: new PUSH(Apple)", "Handler")
                        h.desc = "ApplePushService"
                        h.ThreadingModel = HandlerThreadingModel.SEQUENTIAL
                        h.sleep_between_sequential_requests = 500
                    Case softtoken.PhoneType.Android
                        GatewayConfig.shared_debug("    Create: new PUSH(Google)", "Handler")
                        h.desc = "GoogleCloudMessaging"
                        h.ThreadingModel = HandlerThreadingModel.CONCURRENT
                    Case softtoken.PhoneType.WindowsPhone
                        GatewayConfig.shared_debug("    Create: new PUSH(Microsoft)", "Handler")
                        h.desc = "MicrosoftPushService"
                        h.ThreadingModel = HandlerThreadingModel.CONCURRENT
                    Case Else
                        ' Any other phone type drops the handler, so no queue is started and
                        ' Nothing is returned.
                        h = Nothing
                End Select
            End If


        End If

        If Not h Is Nothing Then

            'Start the queuing system if handler running in sequential mode
            If h.ThreadingModel = HandlerThreadingModel.SEQUENTIAL Then
                ' Must run before the first send, because queue_submit uses queue_in and
                ' queue_out, which queue_start creates.
                h.queue_start()
            End If
        Else
            GatewayConfig.shared_debug("    Create: state DISABLED", "Main")
        End If

        GatewayConfig.shared_debug("    Create: end", "Handler")
        Return h
' Only reached through On Error. Resume Next keeps the factory going after a logged error.
catch_:
        If Err.Number <> 0 Then
            GatewayConfig.shared_debug("    Create: ---------- WARNING ERROR " & Err.Description, "Main")
            Resume Next
        End If
        Return Nothing
    End Function

#End Region

    '*** generic

    Public Function logdesc() As String
        Return Me.desc
    End Function
    ''' <summary>
    ''' Wraps the subclass do_init with debug logging. The returned string is the subclass's result;
    ''' configtest treats a result starting with "OK" as success.
    ''' </summary>
    Public Function init() As String
        debug("<BASE> init: begin")
        debug("<BASE> init: state:" & Me.state.ToString)
        debug("<BASE> init: attempts so far:" & Me.init_attempts.ToString)
        init = do_init()
        debug("<BASE> init: returning:" & init)
    End Function

    ''' <summary>
    ''' Decides whether this handler may take the request: state check first, then the optional
    ''' domain and country filters, and finally the subclass do_test. The first failing check jumps
    ''' to exit_ with ret still False.
    ''' </summary>
    Public Function test(ByRef request As GatewayConfig.Request) As String
        Dim ret As Boolean = False
        Select Case Me.state
            Case HandlerState.INIT
                If bConfig = False Then
                    debug("<BASE > test: NO (Reason: I'm in INIT state)")
                    GoTo exit_
                End If
            Case HandlerState.DISABLED
                debug("<BASE > test: NO (Reason: No I'm in DISABLED state)")
                GoTo exit_
        End Select

        ' domain check
        If Not Me.domain Is Nothing Then
            ' An empty or Nothing domain list turns the domain filter off.
            If Me.domain.Length > 0 Then
                If request.sUserID.Contains("@") = False Then
                    debug("<BASE > test: NO (Reason: user " & request.sUserID & " has no domain information)")
                    GoTo exit_
                Else
                    ' Takes the text after the first "@", trimmed and lowercased. Each
                    ' comma-separated list entry is also trimmed and lowercased, so user a@B
                    ' matches list "b, c".
                    Dim user_domain As String = request.sUserID.Substring(request.sUserID.IndexOf("@") + 1).Trim.ToLower
                    Dim tmp_domain() As String = Me.domain.Split(",")
                    Dim b As Boolean = False
                    For Each item As String In tmp_domain
                        item = item.Trim.ToLower
                        If item = user_domain Then
                            b = True
                            Exit For
                        End If
                    Next
                    If b = False Then
                        debug("<BASE > test: NO (Reason: user " & request.sUserID & " not in domain list: " & Me.domain)
                        GoTo exit_
                    End If
                    ' domain check ok
                End If
            End If
        End If


        ' country check
        If Not Me.countrycode Is Nothing Then
            ' An empty or Nothing countrycode turns the country filter off.
            If Me.countrycode.Length > 0 Then
                ' check IF: request.mobile starts with line to any element of this.countrycode
                Dim bCodeok As Boolean = False
                ' Email and push requests are not tied to a phone number, so they skip the prefix
                ' test.
                If request.bEmail = True Then
                    bCodeok = True
                ElseIf request.bPush = True Then
                    bCodeok = True
                Else
                    Dim code() As String
                    If Me.countrycode.Contains(",") Then
                        debug("<BASE > test: splitting countrycode...")
                        code = Me.countrycode.Split(",")
                    Else
                        ReDim code(0)
                        code(0) = Me.countrycode
                    End If

                    For Each item As String In code
                        debug("<BASE > test: checking country code " & item)
                        ' Plain prefix match on the destination: with countrycode "44,33",
                        ' destination "447..." matches on the first entry and the loop stops.
                        bCodeok = request.sDestination.StartsWith(item)

                        If bCodeok = True Then
                            Exit For
                        End If
                    Next
                    If bCodeok = False Then
                        debug("<BASE > test: NO (Reason: mobile number " & request.sDestination & " does not start with any country code from " & Me.countrycode)
                        GoTo exit_
                    End If
                End If
                ' country check ok
            End If
        End If

        ' do_test is only reached when every base-class check has passed.
        ret = do_test(request)
exit_:
        Return ret
    End Function

    ''' <summary>
    ''' Logs the request fields, refuses in config mode, removes subject lines from SMS text, then
    ''' sends either through the queue (SEQUENTIAL) or directly on the caller's thread (CONCURRENT).
    ''' </summary>
    Public Function send(ByRef request As GatewayConfig.Request) As String
        debug("request: sMessage            : " & request.sMessage)
        debug("request: sMobile_number      : " & request.sDestination)
        debug("request: sMessageID          : " & request.sMessageID)
        debug("request: bEmail              : " & request.bEmail.ToString)
        debug("request: sUserID             : " & request.sUserID)
        debug("request: sRecipient          : " & request.sRecipient)
        debug("request: bSimple             : " & request.bSimple.ToString)
        debug("request: sSender             : " & request.sSender)
        debug("request: bReplaceExistingSMS : " & request.bReplaceExistingSMS.ToString)
        debug("request: bRealTimeCodes      : " & request.bRealTimeCodes.ToString)

        If bConfig = True Then
            Return "ERR Advanced config mode"
        End If

        'Strip Subject out of any SMS Request
        'This ensure compatibility with all the Gateways
        If Not request.bEmail AndAlso Not request.bVoiceCall Then
            debug("send: stripping [SUBJECT]...")
            ' Every line containing [SUBJECT] is dropped, and each kept line gets a trailing CRLF.
            ' For example "[SUBJECT] x" CRLF "hi" becomes "hi" CRLF.
            If request.sMessage.Contains("[SUBJECT]") Then
                debug("send.Ignoring [SUBJECT] line")
                Dim ssms As String = ""
                Dim arrMessage() As String = Split(request.sMessage, vbCrLf)

                For Each strLine As String In arrMessage
                    If Not strLine.Contains("[SUBJECT]") Then ssms &= strLine & vbCrLf
                Next
                request.sMessage = ssms
            End If
        End If

        ' queue_submit blocks the caller until the queue thread has processed the request or the
        ' wait times out.
        If Me.ThreadingModel = HandlerThreadingModel.SEQUENTIAL Then
            Return queue_submit(request)
        Else
            Return do_send(request)
        End If
    End Function

    ''' <summary>
    ''' Loads a fresh GatewayConfig for this handler's index.
    ''' </summary>
    Protected Function getconfig() As GatewayConfig
        Dim envgateway As New GatewayConfig
        envgateway.getconfig(Me.index, Nothing)
        Return envgateway
    End Function

    ''' <summary>
    ''' Copies gateway settings from a config object into the handler fields and lets the config add
    ''' subclass-specific settings. When no config is passed, a fresh one is loaded by index and
    ''' assigned back to the ByRef argument.
    ''' </summary>
    Friend Function readconfig(Optional ByRef envgateway As GatewayConfig = Nothing) As Boolean
        ' Indexes whose first character is not a digit keep their current fields. An empty index
        ' would fail on Chars(0).
        If Not Char.IsDigit(Me.index.Chars(0)) Then
            debug("readconfig skipped")
            Return True
        End If

        debug("readconfig...")


        If envgateway Is Nothing Then
            envgateway = getconfig()
        End If

        Me.desc = envgateway.sGatewayDesc
        Me.guid = envgateway.sGatewayGUID
        Me.type = envgateway.eGatewayType
        Me.domain = envgateway.sGatewayDomain
        Me.countrycode = envgateway.sGatewayCountryCode
        Me.enabled = envgateway.bGatewayEnabled ' also init state
        Me.forceinit = envgateway.iGatewayInit
        Me.useproxy = envgateway.useproxy ' Setting common to all handlers

        ' Hands the handler to the config object so the subclass settings can be read in through
        ' it.
        envgateway.getextraconfig(Me)

        debug("readconfig ok")

        Return True
    End Function

    ''' <summary>
    ''' Passes the key/value pair on to the subclass.
    ''' </summary>
    Friend Function readsetting(ByRef key As String, ByRef value As String) As Boolean
        Return Me.do_readsetting(key, value)
    End Function

    ' the caller can send a real env(buffer) or just a string(buffer) 
    ' it is transparent for the caller
    Protected Sub writeline(ByRef buffer As String, ByRef prefix As String, ByRef key As String, ByRef value As String)
        ' Appends one "prefix+key=value" line with CRLF. With String + a Nothing value
        ' concatenates as empty text, so the line becomes "prefix+key=".
        buffer += prefix + key + "=" + value + vbCrLf
    End Sub

    ''' <summary>
    ''' Appends this handler's settings to buffer and derives guid from them. guid is the MD5 hex of
    ''' the lines written by this call, with the prefix removed, plus the proxy values when useproxy
    ''' is set. GatewayGUID and GatewayEnabled are written after hashing and are not part of the
    ''' hash.
    ''' </summary>
    Friend Function writeconfig(ByRef buffer As String, ByRef prefix As String, ByVal bForceInit As Boolean) As Boolean
        On Error GoTo catch_
        debug("writeconfig: begin")

        ' Remembers where this handler's lines start, so only they are hashed later and not
        ' earlier content in buffer.
        Dim x As Integer = buffer.Length

        writeline(buffer, prefix, "GatewayName", Me.desc)

        'PUSH does not need 'global' settings - these are not usualy manipulated in SMSGateway
        If Me.type <> HandlerType.PUSH Then
            writeline(buffer, prefix, "GatewayType", Me.type.ToString)
            writeline(buffer, prefix, "GatewayDomain", Me.domain)
            writeline(buffer, prefix, "GatewayCountryCode", Me.countrycode)
        End If

        If bForceInit = True Then
            ' Changing GatewayInit also changes the hash below, and with it the guid.
            forceinit = (forceinit + 1) Mod 10000
        End If

        writeline(buffer, prefix, "GatewayInit", Me.forceinit.ToString)
        ' Common setting for every handler 
        If useproxy Then
            writeline(buffer, prefix, "UseProxy", Me.useproxy.ToString)
        End If

        ' Subclass lines are written before hashing, so subclass settings feed into the guid.
        Me.do_writeconfig(buffer, prefix)

        ' Splitting on CR leaves the LF at the start of the next piece; Trim removes it. Lines no
        ' longer than the prefix are dropped. With prefix "p_", "p_GatewayName=X" contributes
        ' "GatewayName=X" CRLF.
        Dim substring As String = buffer.Substring(x)
        Dim content() As String = substring.Split(vbCr)

        substring = ""

        Dim prefixlen As Integer = prefix.Length

        For Each l As String In content
            l = l.Trim
            If l.Length > prefixlen Then substring = String.Concat(substring, l.Substring(prefixlen), vbCrLf)
        Next
        ' Proxy values are added to the hashed text without separators, so any proxy change alters
        ' the guid even though these values are not written into buffer here.
        If Me.useproxy Then
            substring += Me.httpsettings.sProxy
            substring += Me.httpsettings.sProxy2
            substring += Me.httpsettings.sProxyUserID
            substring += Me.httpsettings.sProxyPassword
            substring += Me.httpsettings.bHttpWebRequest_bKeepAlive.ToString
            substring += Me.httpsettings.bHttpWebRequest_bExpect100Continue.ToString
            substring += Me.httpsettings.bHttpWebRequest_bUnsafeHeaderParsing.ToString
        End If

        ' guid is 32 lowercase hex characters, two per MD5 byte. It also names the status file
        ' used by write_status_file and read_status_file.
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(substring)
        bytes = md5.ComputeHash(bytes)
        Me.guid = ""
        For Each b As Byte In bytes
            Me.guid += b.ToString("x2")
        Next

        writeline(buffer, prefix, "GatewayGUID", Me.guid)

        If Me.type <> HandlerType.PUSH Then
            writeline(buffer, prefix, "GatewayEnabled", Me.enabled.ToString)
        End If

        debug("writeconfig: end")
        Return True
catch_:
        If Err.Number <> 0 Then
            debug("writeconfig---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Tags every debug line with this handler's index so log output from several handlers can be
    ''' told apart.
    ''' </summary>
    Protected Sub debug(ByVal s As String)
        If Not Me.index Is Nothing Then
            GatewayConfig.shared_debug("  " + s, "Handler:" + Me.index.ToString)
        Else
            GatewayConfig.shared_debug("  " + s, "Handler:")
        End If
    End Sub

    ''' <summary>
    ''' Filters audit-log writes. In SEND state every message is written. While initialising, the
    ''' first attempt writes everything; later attempts write only Fatal messages that differ from
    ''' the last Fatal message written, so retry loops do not repeat the same failure.
    ''' </summary>
    Friend Overridable Sub writelog(ByVal mt As AuditLog.MessageType, ByVal userid As String, ByVal message As String, Optional ByVal bEventlog As Boolean = True)
        Dim write As Boolean = False
        ' Config-mode messages and UPDATERESULT/APPENDRESULT messages go only to configtestlog,
        ' which writes nothing unless bConfig is set.
        If bConfig = True Then
            configtestlog(message)
        ElseIf message.StartsWith("UPDATERESULT:") OrElse message.StartsWith("APPENDRESULT:") Then
            configtestlog(message)

        Else
            ' Any state other than SEND goes through the init-attempt filter below.
            If state = HandlerState.SEND Then
                write = True
            Else
                ' init
                debug("LOG: message:" & message)
                debug("LOG: prev message:" & Me.writelog_previous)
                If Me.init_attempts = 0 Then
                    debug("LOG: logging this message (first attempt)")
                    write = True
                ElseIf mt = AuditLog.MessageType.Fatal Then
                    ' Only Fatal messages are compared, because writelog_previous is updated only
                    ' when a Fatal message is written.
                    If Me.writelog_previous <> message Then
                        debug("LOG: logging this message (hash different)")
                        write = True
                    End If
                End If
            End If
        End If

        ' The logdesc text is placed in brackets before the message, so entries show which gateway
        ' wrote them.
        If write = True Then
            GatewayConfig.writelog(mt, userid, "(" & Me.logdesc() & ") " & message, bEventlog)
            If mt = AuditLog.MessageType.Fatal Then
                Me.writelog_previous = message
            End If
        End If
    End Sub
    ''' <summary>
    ''' Holds the last Fatal message written. It is compared with new messages on later init
    ''' attempts.
    ''' </summary>
    Private writelog_previous As String = ""


    ''' <summary>
    ''' In config mode, writes messages to the audit log without the event log. Messages longer than
    ''' 80 characters are written as 80-character pieces between dashed rule lines.
    ''' </summary>
    Friend Sub configtestlog(ByVal message As String)
        If bConfig = True Then
            If message.StartsWith("UPDATERESULT:") OrElse message.StartsWith("APPENDRESULT:") Then
                GatewayConfig.writelog(AuditLog.MessageType.Information, "", message, False)
            Else
                Dim max_length As Integer = 80
                If message.Length > max_length Then
                    Try
                        GatewayConfig.writelog(AuditLog.MessageType.Information, "", "------------------------------------------------------", False)

                        Dim current_position As Integer = 0
                        While True
                            ' The piece is the next 80 characters, or whatever remains. A
                            ' 170-character message gives pieces of 80, 80 and 10; the
                            ' 10-character piece ends the loop.
                            Dim splitted_message As String = message.Substring(0, IIf(message.Length < max_length, message.Length, max_length))
                            GatewayConfig.writelog(AuditLog.MessageType.Information, "", splitted_message, False)
                            If splitted_message.Length < max_length Then
                                Exit While
                            End If
                            message = message.Substring(max_length)
                        End While
                        GatewayConfig.writelog(AuditLog.MessageType.Information, "", "-------------------------------------------------------", False)
                    Catch ex2 As Exception
                    End Try
                Else
                    GatewayConfig.writelog(AuditLog.MessageType.Information, "", message, False)
                End If
            End If
        End If
    End Sub

#Region "Polymorphic members"
    Protected MustOverride Function do_init() As String
    Protected MustOverride Function do_test(ByVal request As GatewayConfig.Request) As Boolean
    Protected MustOverride Function do_send(ByVal request As GatewayConfig.Request) As String
    Protected MustOverride Function do_readsetting(ByVal key As String, ByVal value As String) As Boolean
    Protected MustOverride Function do_writeconfig(ByRef buffer As String, ByVal prefix As String) As Boolean
    Protected MustOverride Sub do_cleanup()
    Protected MustOverride Sub on_enabled()
    Protected MustOverride Sub on_disabled()

#End Region

    ''' <summary>
    ''' Runs init with the shared logtest flag switched on, and writes the outcome into
    ''' GatewayConfig.logtest_result and logtest_body. Callers read those fields; the empty return
    ''' value carries nothing.
    ''' </summary>
    Friend Function configtest() As String
        GatewayConfig.logtest = True
        GatewayConfig.logtest_result = ""
        GatewayConfig.logtest_body = ""
        Dim test_result As String = Me.init()
        If test_result.StartsWith("OK") Then
            GatewayConfig.logtest_result = "OK"
            GatewayConfig.logtest_body += "OK" + vbCrLf
        Else
            If test_result.Length > 0 Then
                GatewayConfig.logtest_body += test_result + vbCrLf
                GatewayConfig.logtest_body += " " + vbCrLf
                GatewayConfig.logtest_body += "Test failed" + vbCrLf
            Else
                GatewayConfig.logtest_body += "Error: Test failed, but no error information available." + vbCrLf
            End If
        End If
        ' Turns the flag off again so later logging is no longer captured as test output.
        GatewayConfig.logtest = False
        Return ""
    End Function


    Friend Sub cleanup()
        do_cleanup()
    End Sub

    ''' <summary>
    ''' Writes a short readiness text to a temp file named "Handler_" plus guid. guid must already
    ''' be set by readconfig or writeconfig, or the file name ends with no suffix.
    ''' </summary>
    Friend Sub write_status_file(Optional ByVal p As WriteStatusFileParam = WriteStatusFileParam.HandlerState)
        On Error GoTo catch_
        Dim s As String = ""

        Select Case p
            Case WriteStatusFileParam.Initializing
                s = "Initializing..."
            Case WriteStatusFileParam.PleaseWait
                s = "Please wait..."
            Case WriteStatusFileParam.HandlerState
                Select Case Me.state
                    Case HandlerState.INIT
                        s = "Not ready"
                    Case HandlerState.SEND
                        s = "Ready"
                    Case HandlerState.DISABLED
                        s = "Disabled"
                    Case Else
                        s = "Unknown"
                End Select
            Case Else
                s = "Unknown"
        End Select

        ' Errors here, such as a missing data directory, are logged, and Resume Next lets the
        ' method continue.
        Dim ddir As datadir = datadir.GetDataDir("SMSGATEWAY_TMP")
        Dim file As String = String.Concat("Handler_", Me.guid)
        debug("write_status_file: writing file " & file)
        ddir.writefile(file, s)

        Exit Sub
catch_:
        If Err.Number <> 0 Then
            debug("write_handler_status_file.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Reads back the text that write_status_file wrote. Disabled handlers return an empty string
    ''' without touching the file.
    ''' </summary>
    Friend Function read_status_file() As String
        On Error GoTo catch_
        read_status_file = ""

        If Me.state = HandlerState.DISABLED Then
            Exit Function
        End If

        Dim ddir As datadir = datadir.GetDataDir("SMSGATEWAY_TMP")
        Dim file As String = String.Concat("Handler_", Me.guid)
        ' TrimEnd removes the trailing whitespace or line ending stored with the text, so callers
        ' compare plain text.
        read_status_file = ddir.getfile(file, Nothing, "$")
        read_status_file = read_status_file.TrimEnd()
        Exit Function
catch_:
        If Err.Number <> 0 Then
            debug("read_status_file.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Loads the key from config.db in the install directory, or from the parent directory when no
    ''' install directory is set. Keys shorter than 32 characters give Nothing, which makes encrypt
    ''' and decrypt return an empty string.
    ''' </summary>
    Private Shared Function gk() As String
        Dim s As New secure
        If GatewayConfig.sInstallDir = "" Then
            s.sconfig = "..\config.db"
        Else
            s.sconfig = GatewayConfig.sInstallDir + "\config.db"
        End If

        gk = s.getkey("KEY_PLACEHOLDER")
        If gk.Length < 32 Then
            gk = Nothing
        End If
    End Function

    ''' <summary>
    ''' The key always comes from gk, so the key argument has no effect. With no usable key the
    ''' result stays "".
    ''' </summary>
    Friend Shared Function encrypt(ByRef s As String, Optional ByVal key As String = Nothing) As String
        On Error GoTo catch_

        GatewayConfig.shared_debug("-------- encrypt: begin: (" & Len(s).ToString & " chars)", "Main")

        Dim aes As New AesCipher
        encrypt = ""
        key = gk()
        If Not key Is Nothing Then
            If key.Length > 0 Then
                GatewayConfig.shared_debug("-------- encrypt: key length: " & key.Length.ToString, "Main")
                encrypt = aes.EncryptStrStr(s, key, True)
            End If
        End If

        GatewayConfig.shared_debug("-------- encrypt: end: " & encrypt, "Main")

        Exit Function
catch_:
        If Err.Number <> 0 Then
            GatewayConfig.shared_debug("encrypt.---------- WARNING ERROR " & Err.Description, "Main")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Reverses encrypt with the same gk key. It returns "" when no key is available or when
    ''' decryption fails; with Resume Next the failure is only logged.
    ''' </summary>
    Friend Shared Function decrypt(ByRef s As String, Optional ByVal key As String = Nothing) As String
        On Error GoTo catch_

        Dim aes As New AesCipher
        decrypt = ""
        key = gk()
        If Not key Is Nothing Then
            If key.Length > 0 Then
                decrypt = aes.DecryptStrStr(s, key, True)
            End If
        End If
        Exit Function
catch_:
        If Err.Number <> 0 Then
            GatewayConfig.shared_debug("decrypt.---------- WARNING ERROR " & Err.Description, "Main")
            Resume Next
        End If
    End Function

    ' Thread safe this ensures that only one process is using the handler at any one time
    Public Sub queue_start()
        ' In config mode no thread is started, and queue_in and queue_out stay Nothing.
        If bConfig = False Then
            'Start thread
            debug("queue_start: starting queue thread...")
            ' Synchronized wrappers, plus the SyncLock on SyncRoot in callers, keep the submitting
            ' threads and the worker from changing a list at the same time.
            queue_in = ArrayList.Synchronized(New ArrayList)
            queue_out = ArrayList.Synchronized(New ArrayList)
            queue_run = True
            queue_thread = New Thread(AddressOf queue_thread_loop)
            ' A background thread does not keep the process alive when the application shuts down.
            queue_thread.IsBackground = True
            queue_thread.Start()
        Else
            debug("queue_start: (config mode) not starting queue thread.")
        End If
    End Sub

    ''' <summary>
    ''' Stops the worker by clearing queue_run and waits for it. The wait can last up to one sleep
    ''' interval plus any do_send already in progress.
    ''' </summary>
    Public Sub queue_end()
        debug("queue_end: begin")
        If Not queue_thread Is Nothing Then
            queue_run = False
            debug("queue_end: joining thread" & queue_thread.ManagedThreadId.ToString)
            queue_thread.Join()
        End If
        debug("queue_end: end")
    End Sub

    ' Every prcoess that call the handler must call through this check a message is not being sent.
    Public Function queue_submit(ByRef request As GatewayConfig.Request) As String
        debug("queue_submit:     begin")
        Dim res As String = "Unknown Error"
        Try
            ' Gives each request a unique id across threads. queue_next_id starts at 1, so the
            ' first request gets 2-1 = 1, the next 2.
            request.queue_id = Interlocked.Increment(queue_next_id) - 1

            debug("queue_submit: adding request to queue_in: (" & request.sProcess & ":" & request.queue_id.ToString & ")")

            SyncLock queue_in.SyncRoot
                queue_in.Add(request)
            End SyncLock

            debug("queue_submit: waiting for request: (" & request.sProcess & ":" & request.queue_id.ToString & ") ...")
            Dim found As Boolean = False
            ' The caller polls once a second, up to 60 times, so it gives up after about 60
            ' seconds and returns "Unknown Error".
            Dim tries As Integer = 60
            While found = False AndAlso tries > 0
                Thread.Sleep(1000)

                Dim queue_out_index As Integer = 0
                SyncLock queue_out.SyncRoot
                    If queue_out.Count > 0 Then
                        For queue_out_index = 0 To queue_out.Count - 1
                            debug("queue_submit: checking queue_out[" & queue_out_index.ToString & "] ...")
                            ' Out-queue entries are matched by queue_id, so each caller takes only
                            ' its own result even when several callers are waiting.
                            If TryCast(queue_out.Item(queue_out_index), GatewayConfig.Request).queue_id = request.queue_id Then
                                found = True
                                Exit For
                            End If
                        Next
                    End If
                    If found = True Then
                        ' Because request is ByRef, the caller gets the processed object back with
                        ' queue_result filled in, and the entry is removed so queue_out does not
                        ' keep growing.
                        request = CType(queue_out.Item(queue_out_index), GatewayConfig.Request)
                        res = request.queue_result

                        debug("queue_submit: request (" & request.sProcess & ":" & request.queue_id.ToString & ") has been processed: removing queue_out[" & queue_out_index.ToString & "] ...")
                        queue_out.RemoveAt(queue_out_index)
                    End If
                End SyncLock
                tries -= 1
            End While

            If found = False Then
                SyncLock queue_out.SyncRoot
                End SyncLock
            End If

        Catch ex As Exception
            debug("queue_submit: Exception " & ex.Message)
            res = "Exception: " & ex.Message
        End Try

        debug("queue_submit: end: returning " & res)
        Return res
    End Function

    ''' <summary>
    ''' Shared between submitting callers and the worker thread. queue_in is handled first in, first
    ''' out, and queue_out holds finished requests until their submitter collects them.
    ''' </summary>
    Private queue_in As ArrayList = Nothing
    Private queue_out As ArrayList = Nothing
    Private queue_run As Boolean = False
    Private queue_thread As Thread = Nothing
    ''' <summary>
    ''' Only changed through Interlocked.Increment in queue_submit.
    ''' </summary>
    Private queue_next_id As Integer = 1 ' incrementing request.queue_id

    ''' <summary>
    ''' Worker loop for SEQUENTIAL handlers: take the oldest request, send it, publish it to
    ''' queue_out, then pause. Only this thread calls do_send for queued requests, so sends never
    ''' overlap.
    ''' </summary>
    Public Sub queue_thread_loop()
        Dim task As GatewayConfig.Request = Nothing

        While True

            Try

                ' queue_run is checked once per pass, so queue_end takes effect after the current
                ' sleep.
                If Not queue_run Then
                    debug("queue_thread: exiting loop")
                    Exit While
                End If


                task = Nothing

                ' Index 0 is the oldest request, because queue_submit always appends.
                SyncLock queue_in.SyncRoot
                    If queue_in.Count > 0 Then
                        task = CType(queue_in.Item(0), GatewayConfig.Request)
                        debug("queue_thread: item found in queue_in: (" & task.sProcess & ":" & task.queue_id.ToString & ")")

                        queue_in.RemoveAt(0)
                    End If
                End SyncLock

                If Not task Is Nothing Then
                    Try
                        debug("queue_thread: sending request: (" & task.sProcess & ":" & task.queue_id.ToString & ") ...")
                        ' A send that throws still produces a result text, so the waiting
                        ' submitter is answered instead of timing out.
                        Dim result As String = do_send(task)
                        debug("queue_thread: result of request (" & task.sProcess & ":" & task.queue_id.ToString & "): " & result)
                        task.queue_result = result
                    Catch ex As Exception
                        debug("queue_thread: send ex: " & ex.Message)
                        If Not task Is Nothing Then
                            task.queue_result = "Exception:" & ex.Message
                        End If
                    End Try

                    ' The task goes to queue_out whether the send succeeded or failed.
                    debug("queue_thread: adding to processed queue with result: " & task.queue_result)
                    SyncLock queue_out.SyncRoot
                        queue_out.Add(task)
                    End SyncLock
                    debug("queue_thread: added")
                End If

                ' The longer gap after a real send keeps the required spacing between device
                ' requests; the short poll applies only while idle.
                If Not task Is Nothing Then
                    Threading.Thread.Sleep(Me.sleep_between_sequential_requests)
                Else
                    Threading.Thread.Sleep(Me.sleep_between_queue_poll)
                End If

            Catch ex As Exception
                debug("queue_thread: ex: " & ex.Message)
            End Try

        End While
        debug("queue_thread: end")
    End Sub

End Class
