' Drives a third-party SMS or voice gateway whose endpoints, request bodies and expected replies
' come from a template file, using either HTTP or SMPP depending on the template's Protocol key.
' Settings move in through do_readsetting and back out through do_writeconfig. do_init applies a
' back-off schedule, rereads the config, builds a fresh GatewayClass through creategateway (with
' trial credentials when they apply) and calls its init, which parses the template and probes
' Server1 and then Server2. do_send then hands each request to that stored object, whose send
' encodes the message, fills #NAME# placeholders and maps the reply text to "OK", "DROP", "INIT"
' or "VOICE_OTHER". For POST templates, init must run before send, because send relies on the post
' body, the protocol-prefixed server URLs and the active proxy that init leaves behind.
Imports System.Web

''' <summary>
''' All three handler types (WEB, VOICE, SMPP) share this class. The type only changes the debug
''' prefix, the audit text and which requests do_test accepts. Whether SMPP or HTTP is actually
''' spoken is decided by the template's Protocol key inside GatewayClass, not by the type.
''' </summary>
Friend Class Handler_Web
    Inherits Handler

    ''' <summary>
    ''' Also passed to the GatewayConfig trial lookups and copied into GatewayClass, which loads the
    ''' template of this name from the WEBSMSTEMPLATE data directory.
    ''' </summary>
    Friend sTemplateFile As String 'template file to use
    Friend sGatewayUserId As String
    Friend sGatewayPassword As String
    Friend sGatewayAdditionalAuth As String
    Private sServer1 As String
    Private sServer2 As String
    Private sLiveServer As String
    Private sSendTemplate As String
    ''' <summary>
    ''' Seconds, according to the gateway's debug messages. It goes into GatewayClass and from there
    ''' onto the smpp or web client. The "Timeout" setting replaces the default of 15.
    ''' </summary>
    Private lTimeout As Integer = 15
    ''' <summary>
    ''' When this is non-empty, GatewayClass.send uses it as the source address for destinations
    ''' starting with "1", or for every destination when TestVMN is set.
    ''' </summary>
    Private sVirtualMobileNumber As String = ""
    Private bTestVMN As String = False
    Private bReplaceExistingSMS As String = True
    Private bUseDomainAsSourceAddress As String = False

    ''' <summary>
    ''' When a caller has filled this with an already-encrypted password, do_writeconfig writes it
    ''' back unchanged instead of encrypting sGatewayPassword again.
    ''' </summary>
    Friend sGatewayPasswordEnc As String = ""
    Friend sProxyPasswordEnc As String = ""
    ''' <summary>
    ''' Set by do_init and read by do_send. It stays Nothing until do_init gets past its back-off
    ''' check, and that is the case in which do_send answers "INIT".
    ''' </summary>
    Private gateway As GatewayClass = Nothing

    ''' <summary>
    ''' Adds a fixed-width tag naming the handler type to each message. A type other than the three
    ''' listed matches no Case, so the message is dropped.
    ''' </summary>
    Protected Overloads Sub debug(ByRef s As String)
        Select Case type
            Case HandlerType.WEB
                MyBase.debug("<WEB  >   " & s)
            Case HandlerType.VOICE
                MyBase.debug("<VOICE>   " & s)
            Case HandlerType.SMPP
                MyBase.debug("<SMPP >   " & s)
        End Select
    End Sub

    ''' <summary>
    ''' Returns True for every key it recognises and False for any other key, so the caller can
    ''' handle or reject that key elsewhere. Each recognised key overwrites the field it names, so a
    ''' repeated key keeps its last value.
    ''' </summary>
    Protected Overloads Overrides Function do_readsetting(ByVal key As String, ByVal value As String) As Boolean
        On Error GoTo errorhandler
        Select Case key
            Case "GatewayUserID" : sGatewayUserId = value
            Case "GatewayPassword"
                sGatewayPassword = value
                If sGatewayPassword.Length > 0 Then
                    ' The setting is stored encrypted, so it is decrypted before use. An empty
                    ' value is left empty without decrypting, and IsTrial relies on that
                    ' emptiness.
                    sGatewayPassword = decrypt(sGatewayPassword, Nothing)
                End If
            Case "GatewayAdditionalAuth" : sGatewayAdditionalAuth = value
            Case "TemplateFile" : sTemplateFile = value
            ' Integer.Parse throws on non-numeric text. The handler below logs the error and
            ' resumes after this assignment, so lTimeout keeps its previous value (15 by default)
            ' and the method still returns True. The Boolean.Parse keys below fail the same way.
            Case "Timeout" : lTimeout = Integer.Parse(value)
            Case "VirtualMobileNumber" : sVirtualMobileNumber = value
            Case "TestVMN" : bTestVMN = Boolean.Parse(value)
            Case "ReplaceExistingSMS" : bReplaceExistingSMS = Boolean.Parse(value)
            Case "UseDomainAsSourceAddress" : bUseDomainAsSourceAddress = Boolean.Parse(value)
            ' Unknown keys are reported as not handled here.
            Case Else : Return False
        End Select

        Return True
errorhandler:
        ' This is reachable only through On Error, because Return True exits first. Resume Next
        ' continues at the statement after the one that failed.
        If Err.Number <> 0 Then
            debug("---------- WARNING ERROR do_readsetting() " & Err.Description & Err.Number)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Writes each key do_readsetting reads, plus UseProxy from the base handler, through writeline
    ''' with the given prefix. Any failing writeline is logged and skipped, and the method still
    ''' returns True.
    ''' </summary>
    Protected Overloads Overrides Function do_writeconfig(ByRef buffer As String, ByVal prefix As String) As Boolean
        On Error GoTo errorhandler
        writeline(buffer, prefix, "GatewayUserID", sGatewayUserId)

        ' Order of preference: the cached encrypted form first, then encrypting the plaintext,
        ' then an empty value.
        If sGatewayPasswordEnc IsNot Nothing AndAlso sGatewayPasswordEnc.Length > 0 Then
            debug("do_writeconfig() writing cached encrypted password...")
            writeline(buffer, prefix, "GatewayPassword", sGatewayPasswordEnc)
        ElseIf sGatewayPassword IsNot Nothing AndAlso sGatewayPassword.Length > 0 Then
            debug("do_writeconfig() encrypting password...")
            Dim cipher = New AesCipher
            ' The plaintext is encrypted on every write, because nothing here stores the result in
            ' sGatewayPasswordEnc.
            writeline(buffer, prefix, "GatewayPassword", encrypt(sGatewayPassword, Nothing))
        Else
            debug("do_writeconfig() password blank")
            ' do_readsetting reads a blank password back without calling decrypt.
            writeline(buffer, prefix, "GatewayPassword", "")
        End If

        writeline(buffer, prefix, "GatewayAdditionalAuth", sGatewayAdditionalAuth)
        writeline(buffer, prefix, "TemplateFile", sTemplateFile)
        writeline(buffer, prefix, "UseProxy", useproxy.ToString)
        writeline(buffer, prefix, "Timeout", lTimeout.ToString)
        writeline(buffer, prefix, "VirtualMobileNumber", sVirtualMobileNumber)
        writeline(buffer, prefix, "TestVMN", bTestVMN.ToString)
        writeline(buffer, prefix, "ReplaceExistingSMS", bReplaceExistingSMS.ToString)
        writeline(buffer, prefix, "UseDomainAsSourceAddress", bUseDomainAsSourceAddress.ToString)
        Return True
errorhandler:
        If Err.Number <> 0 Then
            debug("---------- WARNING ERROR do_writeconfig() " & Err.Description & Err.Number)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Copies the handler's settings into a new GatewayClass. The object is not yet usable for
    ''' sending: do_init calls its init afterwards, which reads the template and contacts the
    ''' servers. Errors while copying are logged and the remaining fields are still copied.
    ''' </summary>
    Private Function creategateway() As GatewayClass
        On Error GoTo errorhandler
        Dim g As New GatewayClass(Me)
        g.sTemplateFile = sTemplateFile
        g.sGatewayUserID = sGatewayUserId
        g.sGatewayPassword = sGatewayPassword
        g.sGatewayAdditionalAuth = sGatewayAdditionalAuth
        ' The debug flag and the customer name come from shared application state, not from this
        ' handler's settings. The customer name later becomes the default SMS source address.
        g.bDebug = mydebug.bDebug
        g.sCustomer = AppEnvironment.sCustomerName
        g.lTimeout = lTimeout
        ' httpsettings may be Nothing. GatewayClass.init checks for that before reading the proxy
        ' values, and this debug line records which case applies.
        g.httpsettings = httpsettings
        debug("creategateway: httpsettings object ok:" & (g.httpsettings IsNot Nothing).ToString)
        g.sVirtualMobileNumber = sVirtualMobileNumber
        g.bTestVMN = bTestVMN
        debug("creategateway: trial_licence:" & trial_licence.ToString & " IsTrial():" & IsTrial.ToString)
        ' IsTrial needs both the user ID and the password to be empty, so trial credentials only
        ' ever replace blank ones. They are written to the gateway object alone, never to this
        ' handler's fields, so do_writeconfig keeps saving the blanks.
        If trial_licence = True AndAlso IsTrial() Then
            debug("creategateway: using trial credentials ...")
            configtestlog("Using trial credentials...")
            g.sGatewayUserID = GatewayConfig.trial_username(sTemplateFile)
            g.sGatewayPassword = GatewayConfig.trial_password(sTemplateFile)
            g.sGatewayAdditionalAuth = GatewayConfig.trial_additional(sTemplateFile)
        End If

        Return g
errorhandler:
        If Err.Number <> 0 Then
            debug("---------- WARNING ERROR creategateway() " & Err.Description & Err.Number)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Returns "ERR Backoff" when the back-off table says to skip this call, "OK" when the new
    ''' gateway initialises, and "ERR" when it does not. init_attempts is read here and reset to 0
    ''' on success, but never incremented here.
    ''' </summary>
    Protected Overloads Overrides Function do_init() As String
        On Error GoTo errorhandler
        debug("do_init: begin")
        Dim try_init As Boolean = False
        Dim Return_Value As String
        If init_attempts < 10 Then
            ' init every 'X' seconds for first 'Y' tests
            debug("do_init: init attempts < 10")
            try_init = True
        ElseIf init_attempts < 60 Then
            ' init every 2 mins for first hour
            debug("do_init: init attempts < 60")
            try_init = ((init_attempts Mod 2) = 0)
        ElseIf init_attempts < 1440 Then
            ' init every 5 mins for next 23 hours
            debug("do_init: init attempts < 1440")
            try_init = ((init_attempts Mod 5) = 0)
        ElseIf init_attempts < 2880 Then
            ' init every 10 mins for next 24 hours
            debug("do_init: init attempts < 2880")
            try_init = ((init_attempts Mod 10) = 0)
        ElseIf init_attempts < 10080 Then
            ' init every 30 mins for next 7 days
            debug("do_init: init attempts < 10080")
            try_init = ((init_attempts Mod 30) = 0)
        ElseIf init_attempts < 20160 Then
            ' init every 60 mins for next 7 days
            debug("do_init: init attempts < 20160")
            try_init = ((init_attempts Mod 60) = 0)
        End If
        ' Tracing the table: 7 always tries; 45 is odd, so it skips; 300 Mod 5 = 0, so it tries;
        ' 2885 is not a multiple of 30, so it skips. From 20160 upward no branch sets try_init, so
        ' every call returns "ERR Backoff".
        If try_init = False Then
            debug("do_init: init skipped because of back-off")
            Return "ERR Backoff"
        End If

        '------------------------------------------------------------------------------------------------------------
        ' refresh templates
        Dim e As GatewayConfig = Nothing
        ' Called before creategateway, so anything readconfig changes is reflected in the gateway
        ' built next.
        readconfig(e)
        '------------------------------------------------------------------------------------------------------------

        debug("do_init: creating gateway object...")
        ' A fresh object on every attempt replaces the previous one, whatever this attempt's
        ' result.
        gateway = creategateway()
        debug("do_init: calling gateway::init()...")
        ' init does the template parsing and the server failover. It returns True only when a
        ' server gave the expected reply (for HTTP) or a successful bind (for SMPP).
        If gateway.init() = True Then
            debug("do_init: gateway.init() ok")
            ' Resetting the counter returns the back-off to its fastest stage if a later init
            ' fails.
            init_attempts = 0
            ' The success audit entry is written only when bConfig is True.
            If bConfig = True Then
                Select Case type
                    Case HandlerType.WEB : writelog(AuditLog.MessageType.Success, "System", "Web Gateway Initialised OK", True)
                    Case HandlerType.VOICE : writelog(AuditLog.MessageType.Success, "System", "Voice Gateway Initialised OK", True)
                    Case HandlerType.SMPP : writelog(AuditLog.MessageType.Success, "System", "SMPP Gateway Initialised OK", True)
                End Select
            End If
            Return_Value = "OK"
        Else
            debug("do_init: gateway.init() failed")
            ' The object created above stays in gateway even after a failed init, and
            ' init_attempts is not changed here.
            Return_Value = "ERR"
        End If
        debug("do_init: end: returning '" & Return_Value & "'")
        Return Return_Value
errorhandler:
        If Err.Number <> 0 Then
            debug("do_init: WARNING ERROR " & Err.Description & Err.Number)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Decides whether this handler takes a request. Email and push requests are always refused,
    ''' and trial handlers refuse once the trial allowance is exceeded. WEB and SMPP handlers take
    ''' only non-voice requests, VOICE handlers take only voice calls, and a handler of any other
    ''' type accepts whatever passed the earlier checks.
    ''' </summary>
    Protected Overloads Overrides Function do_test(ByVal request As GatewayConfig.Request) As Boolean
        If request.bEmail = True Then
            debug("do_test: NO (Reason: it's an email)")
            Return False
        End If
        If request.bPush = True Then
            debug("test: NO (Reason: It's a push)")
            Return False
        End If
        ' All three conditions must hold, so a handler with its own credentials (IsTrial False) is
        ' never stopped by the trial limit.
        If trial_licence = True AndAlso trial_exceeded = True AndAlso IsTrial() Then
            debug("do_test: NO (Reason: trial sms exceeded)")
            Return False
        End If

        Select Case type
            Case HandlerType.WEB
                If request.bVoiceCall = True Then
                    debug("do_test: NO (Reason: it's a voicecall)")
                    Return False
                End If
            Case HandlerType.VOICE
                If request.bVoiceCall = False Then
                    debug("do_test: NO (Reason: it's not a voicecall)")
                    Return False
                End If
            Case HandlerType.SMPP
                If request.bVoiceCall = True Then
                    debug("do_test: NO (Reason: it's a voicecall)")
                    Return False
                End If
        End Select

        debug("do_test: YES")
        Return True

    End Function

    ''' <summary>
    ''' Returns "INIT" when do_init has not yet built a gateway. Otherwise it passes through
    ''' GatewayClass.send's status: "OK", "DROP", "INIT" or "VOICE_OTHER".
    ''' </summary>
    Protected Overloads Overrides Function do_send(ByVal request As GatewayConfig.Request) As String
        On Error GoTo errorhandler
        debug("do_send: begin (request id:" & request.sProcess & ")")

        If gateway Is Nothing Then
            debug("do_send: gateway is null. aborting")
            Return "INIT"
        End If

        debug("do_send: calling gateway.send()...")
        ' Runtime errors in the call are logged by the handler below, which resumes on the next
        ' line.
        Dim s As String = gateway.send(request)
        debug("do_send: end: returning " & s.ToString)
        Return s

errorhandler:
        If Err.Number <> 0 Then
            debug("do_send: WARNING ERROR " & Err.Description & Err.Number)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' True only when the template offers trial credentials and the configured user ID and password
    ''' are both empty strings.
    ''' </summary>
    Friend Function IsTrial() As Boolean
        Return GatewayConfig.trial_available(sTemplateFile) = True AndAlso sGatewayUserId.Length = 0 AndAlso sGatewayPassword.Length = 0
    End Function


    ''' <summary>
    ''' Nothing is released here; the next do_init replaces the gateway object.
    ''' </summary>
    Protected Overloads Overrides Sub do_cleanup()

    End Sub

    Protected Overloads Overrides Sub on_enabled()

    End Sub

    Protected Overloads Overrides Sub on_disabled()

    End Sub

#Region "Gateway"

    ''' <summary>
    ''' Holds everything read from one template, plus the credentials copied in by creategateway.
    ''' Its Friend fields must be filled first, then init called (which runs readtemplate and probes
    ''' the servers), then send may be called repeatedly. init rewrites sServer1, sServer2 and
    ''' sInitURI in place, and send depends on those rewritten values.
    ''' </summary>
    Friend Class GatewayClass

        ''' <summary>
        ''' Used only for the random part of the username tokens that are offered as #USERNAMETOKEN#
        ''' placeholders.
        ''' </summary>
        Private oCrypt As scrypt = New scrypt
        ''' <summary>
        ''' Source of both the template and post-data files, and the folder where clientcert.cer is
        ''' expected.
        ''' </summary>
        Private websmstemplate_dir As datadir
        ''' <summary>
        ''' SMPP client used only when the template's Protocol is "smpp". Its port, addresses and
        ''' encodings are set directly by readtemplate.
        ''' </summary>
        Private smpp As smpp = New smpp
        ''' <summary>
        ''' Owning handler, used for audit log entries and config test log lines.
        ''' </summary>
        Private oHandler As Handler

        Friend sGatewayUserID As String
        Friend sGatewayPassword As String
        Friend sGatewayAdditionalAuth As String
        Friend sVirtualMobileNumber As String
        Friend bTestVMN As Boolean
        Friend bDebug As Boolean
        Friend sCustomer As String
        Friend httpsettings As web.httpsettings
        ''' <summary>
        ''' In seconds; assigned to both the smpp and the web client timeouts.
        ''' </summary>
        Friend lTimeout As Long
        Friend sTemplateFile As String

        ''' <summary>
        ''' The fields from here down are filled by readtemplate. Keys absent from the template keep
        ''' these defaults.
        ''' </summary>
        Friend sName As String = ""
        Friend sEnrolInfo As String = ""
        Friend bSupportsOverwrite As Boolean = False
        Friend bSupportsVoiceCall As Boolean = False
        Friend sAdditionalAuthPrompt As String = ""
        Private sInitfileName As String = ""
        Private sSendFileName As String = ""
        Private sOverWriteTrue As String = ""
        Private sOverWriteFalse As String = ""
        Private sFlashTrue As String = ""
        Private sFlashFalse As String = ""
        Private sTextEncoding As String
        Private sDocumentEncoding As String
        Private sPrependPostData As String
        Private sAppendPostData As String

        ''' <summary>
        ''' Path and query appended to the server URL. They may contain #NAME# placeholders; init
        ''' replaces sInitURI with its expanded form.
        ''' </summary>
        Friend sInitURI As String = ""
        Friend sSendURI As String = ""

        ''' <summary>
        ''' Reply markers, each matched case-insensitively as a substring of the server's response
        ''' text, except the ReturnVoiceOther entries.
        ''' </summary>
        Private sReturnInitOK As String = ""
        Private sReturnSendOK As String = ""
        Private sReturnInvalidMobileNumber As String = ""
        Private sReturnAuthDenied As String = ""
        Private sReturnRetry As String = ""
        Private sReturnPreDTMF As String = ""
        Private sReturnPostDTMF As String = ""
        ''' <summary>
        ''' Grows with each ReturnVoiceOther line; comma-separated values are appended, not
        ''' replaced.
        ''' </summary>
        Private sReturnVoiceOther As ArrayList = Nothing

        ''' <summary>
        ''' Bodies for POST templates, loaded from files during init. send expands the send body per
        ''' message.
        ''' </summary>
        Private sInitPostData As String = ""
        Private sSendPostData As String = ""

        Friend sServer1 As String = ""
        Friend sServer2 As String = ""
        Friend sProtocol As String = ""
        Private sDataEncoding As String = ""

        ''' <summary>
        ''' Passed to web.send with each request. Nothing means the template listed none.
        ''' </summary>
        Private sAllowedResponseCodes() As String = Nothing
        Private bAddStatusToReturnData As Boolean = False
        Private sGetPost As String = ""
        Private sContentType As String = ""
        Private bUseClientCert As Boolean = False
        Private bUseBasicAuth As Boolean = False
        Private bUseMD5Hash As Boolean = False

        ''' <summary>
        ''' Proxy the last init pass used: the primary one, or the backup if the primary pass
        ''' failed. send reuses it without retrying the other.
        ''' </summary>
        Private sActiveProxy As String = ""

        ''' <summary>
        ''' Looks up the WEBSMSTEMPLATE data directory once per object; readtemplate, init and send
        ''' all read from it.
        ''' </summary>
        Public Sub New(ByRef oHandler As Handler)
            Me.oHandler = oHandler
            websmstemplate_dir = datadir.GetDataDir("WEBSMSTEMPLATE")
        End Sub

        ''' <summary>
        ''' Indents the message and files it under the "Webgateway" category of the shared debug
        ''' log.
        ''' </summary>
        Private Sub debug(ByRef s As String)
            GatewayConfig.shared_debug("  " & s, "Webgateway")
        End Sub

        ''' <summary>
        ''' Parses key=value lines from the template into fields and into the smpp client. It
        ''' returns False only when the file cannot be read. Any exception while parsing is logged
        ''' and ends the parse early, but True is still returned, so init carries on with whatever
        ''' was set so far.
        ''' </summary>
        Friend Function readtemplate() As Boolean
            Try
                ' read the gateway info
                Dim t As String
                Dim s() As String

                ' reset any previous allowed response codes
                sAllowedResponseCodes = Nothing

                ' read the gateway file
                t = websmstemplate_dir.getfile(sTemplateFile, Nothing, "$")
                ' A missing template is logged as Fatal and stops init before any server is
                ' contacted.
                If t Is Nothing Then
                    debug("readtemplate.template file read error")
                    oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Template file " & sTemplateFile & " not found", True)
                    Return False
                End If

                ' convert to array of strings
                s = Split(t, vbCrLf)

                ' lets parse the template file
                For Each line As String In s
                    ' NB ignore fully commented out lines
                    If line.StartsWith("#") = False AndAlso line.StartsWith("[") = False AndAlso line.Length > 0 AndAlso line.Contains("=") Then

                        ' first split the line at the = sign
                        Dim parts As String() = line.Split("=".ToCharArray(), 2)
                        ' Splitting at the first "=" keeps later "=" signs in the value, so
                        ' "SendURI=/send?u=#USERID#" gives name "SendURI" and value
                        ' "/send?u=#USERID#". Lines were split on CRLF, so a template with bare LF
                        ' endings arrives as a single line.
                        Dim name As String = parts(0)
                        Dim value As String = parts(1)

                        ' now work out what variable to set
                        Select Case name
                            ' Names must match exactly; unknown names fall through the Select and
                            ' are ignored.
                            Case "Name" : sName = value
                            Case "EnrolInfo" : sEnrolInfo = value
                            ' Boolean.Parse accepts only True or False in any letter case. Other
                            ' text throws into the Catch, which skips all later lines.
                            Case "Supports_Overwrite" : bSupportsOverwrite = Boolean.Parse(value)
                            Case "VoiceCall" : bSupportsVoiceCall = Boolean.Parse(value)
                            Case "AdditionalAuthPrompt" : sAdditionalAuthPrompt = value
                            Case "InitfileName" : sInitfileName = value
                            Case "SendFileName" : sSendFileName = value
                            Case "GetPost" : sGetPost = value
                            Case "ContentType" : sContentType = value
                            ' These three use VB's implicit string-to-Boolean conversion instead
                            ' of Boolean.Parse, so numeric text such as "1" or "0" is also
                            ' accepted.
                            Case "UseClientCert" : bUseClientCert = value
                            Case "UseBasicAuth" : bUseBasicAuth = value
                            Case "UseMD5Hash" : bUseMD5Hash = value

                            Case "OverWriteTrue" : sOverWriteTrue = value
                            Case "OverWriteFalse" : sOverWriteFalse = value
                            Case "FlashTrue" : sFlashTrue = value
                            Case "FlashFalse" : sFlashFalse = value
                            Case "InitURI" : sInitURI = value
                            Case "SendURI" : sSendURI = value
                            Case "Server1" : sServer1 = value
                            Case "Server2" : sServer2 = value
                            Case "Protocol" : sProtocol = value

                            Case "ReturnInitOK" : sReturnInitOK = value
                            Case "ReturnSendOK" : sReturnSendOK = value
                            Case "ReturnInvalidMobileNumber" : sReturnInvalidMobileNumber = value
                            Case "ReturnAuthDenied" : sReturnAuthDenied = value
                            Case "ReturnRetry" : sReturnRetry = value
                            Case "ReturnPreDTMF" : sReturnPreDTMF = value
                            Case "ReturnPostDTMF" : sReturnPostDTMF = value
                            Case "ReturnVoiceOther"
                                ' Created on first use, so the field stays Nothing for templates
                                ' without this key, and send's null check then skips the
                                ' voice-other test.
                                If sReturnVoiceOther Is Nothing Then sReturnVoiceOther = New ArrayList
                                sReturnVoiceOther.AddRange(value.Split(","c))

                            Case "TextEncoding" : sTextEncoding = value
                            Case "DocumentEncoding" : sDocumentEncoding = value
                            Case "PrependPostData" : sPrependPostData = value
                            Case "AppendPostData" : sAppendPostData = value

                            ' CInt rounds decimal text and throws on non-numeric text, which ends
                            ' parsing as described above.
                            Case "Port" : smpp.iPort = CInt(value)
                            Case "SrcAddress" : smpp.sSrcAdr = value
                            Case "SrcAddressTON" : smpp.sSrcAdrTON = value
                            Case "SrcAddressNPI" : smpp.sSrcAdrNPI = value
                            Case "DestAddressTON" : smpp.sDestAdrTON = value
                            Case "DestAddressNPI" : smpp.sDestAdrNPI = value
                            Case "DataEncoding" : smpp.sDataEncoding = value
                            ' Split on commas without trimming, so "200, 202" yields "200" and "
                            ' 202".
                            Case "AllowedResponseCodes" : sAllowedResponseCodes = value.Split(","c)

                                '---------------------------------------------------------------
                                ' New option to reserve the status=XX from within the http body
                            Case "AddStatusToReturnData" : bAddStatusToReturnData = Boolean.Parse(value)

                        End Select
                    End If
                Next

                debug("readtemplate.InitfileName=" & sInitfileName)
                debug("readtemplate.SendFileName=" & sSendFileName)
                debug("readtemplate.web.sGetPost=" & sGetPost)
                debug("readtemplate.web.sContentType=" & sContentType)
                debug("readtemplate.web.bUseClientCert=" & bUseClientCert)
                debug("readtemplate.web.bUseBasicAuth=" & bUseBasicAuth)
                debug("readtemplate.web.bUseMD5HASH=" & bUseMD5Hash)
                debug("readtemplate.OverWriteTrue=" & sOverWriteTrue)
                debug("readtemplate.OverWriteFalse=" & sOverWriteFalse)
                debug("readtemplate.FlashTrue=" & sFlashTrue)
                debug("readtemplate.FlashFalse=" & sFlashFalse)
                debug("readtemplate.InitURI=" & sInitURI)
                debug("readtemplate.SendURI=" & sSendURI)
                debug("readtemplate.Server1=" & sServer1)
                debug("readtemplate.Server2=" & sServer2)
                debug("readtemplate.Protocol=" & sProtocol)
                debug("readtemplate.ReturnInitOK=" & sReturnInitOK)
                debug("readtemplate.ReturnSendOK=" & sReturnSendOK)
                debug("readtemplate.ReturnInvalidMobileNumber=" & sReturnInvalidMobileNumber)
                debug("readtemplate.ReturnRetry=" & sReturnRetry)
                debug("readtemplate.ReturnAuthDenied=" & sReturnAuthDenied)
                debug("readtemplate.ReturnPreDTMF=" & sReturnPreDTMF)
                debug("readtemplate.ReturnPostDTMF=" & sReturnPostDTMF)
                If sReturnVoiceOther IsNot Nothing Then
                    Dim z As Integer = 0
                    For Each tmp As String In sReturnVoiceOther
                        debug("readtemplate.ReturnVoiceOther[" & z.ToString & "]=" & tmp)
                        z += 1
                    Next
                End If
                debug("readtemplate.TextEncoding=" & sTextEncoding)
                debug("readtemplate.DocumentEncoding=" & sDocumentEncoding)
                debug("readtemplate.PrependPostData=" & sPrependPostData)
                debug("readtemplate.AppendPostData=" & sAppendPostData)
                debug("readtemplate.Port=" & smpp.iPort)
                debug("readtemplate.SrcAddress=" & smpp.sSrcAdr)
                debug("readtemplate.SrcAddressTON=" & smpp.sSrcAdrTON)
                debug("readtemplate.SrcAddressNPI=" & smpp.sSrcAdrNPI)
                debug("readtemplate.DestAddressTON=" & smpp.sDestAdrTON)
                debug("readtemplate.DestAddressNPI=" & smpp.sDestAdrNPI)
                debug("readtemplate.Smpp DataEncoding=" & smpp.sDataEncoding)
                If sAllowedResponseCodes IsNot Nothing Then
                    debug("readtemplate.AllowedResponseCodes=" & String.Join(" , ", sAllowedResponseCodes))
                Else
                    debug("readtemplate.AllowedResponseCodes=")
                End If
                debug("readtemplate.AddStatusToReturnData=" & bAddStatusToReturnData)
            Catch ex As Exception
                debug("readtemplate.exception:" & ex.Message)
            End Try
            ' Reached on success and after a caught exception alike.
            Return True
        End Function

        ''' <summary>
        ''' Only when the template sets AddStatusToReturnData is the first two characters of the
        ''' status prefixed to the response. A status "OK" turns body "sent" into "[STATUS:OK]
        ''' sent", so reply markers can then match on the status as well as the body.
        ''' </summary>
        Private Sub UpdateReturnDataWithStatus(ByRef sReturnData As String, ByVal sStatus As String)
            'if required, prefix status code to returned web content

            If bAddStatusToReturnData = True Then
                sReturnData = "[STATUS:" & Left(sStatus, 2) & "] " & sReturnData
                debug("UpdateReturnDataWithStatus.Updated return data with status code:" & sReturnData)
            End If
        End Sub

        ''' <summary>
        ''' Applied to POST bodies only, after placeholder expansion, in both init and send.
        ''' Prepended and appended template text is added afterwards, so it is never encoded.
        ''' </summary>
        Private Function EncodePostData(ByVal s As String) As String
            Dim sReturn As String = ""

            Select Case sDocumentEncoding
                Case "URL"
                    debug("send.URL encoding post data")
                    ' URL encoding uses ISO-8859-1 bytes. HttpUtility.UrlEncode leaves "!" as is,
                    ' so it is escaped by hand: "a b!" becomes "a+b%21".
                    Dim enc As Text.Encoding = Text.Encoding.GetEncoding("ISO-8859-1")
                    sReturn = HttpUtility.UrlEncode(s, enc)
                    sReturn = Replace(sReturn, "!", "%21")
                Case "UNICODE"
                    ' Takes the UTF-8 bytes and reads them back as UTF-16 code units, so each pair
                    ' of bytes becomes one character: "AB" (bytes 41 42) becomes the single
                    ' character U+4241.
                    sReturn = System.Text.Encoding.Unicode.GetString(System.Text.Encoding.UTF8.GetBytes(s))
                Case Else
                    sReturn = s
            End Select
            Return sReturn
        End Function

        ''' <summary>
        ''' Adds hex digests of the password under PASSWORDMD5, PASSWORDSHA1, PASSWORDSHA256 and
        ''' PASSWORDSHA512. The plain and "L" names get lowercase hex, and the "U" name gets
        ''' uppercase hex. The password is taken as ASCII, so any non-ASCII character is hashed as
        ''' "?". If anything throws (for example a Nothing password), the error is logged and the
        ''' remaining hash variables are not added.
        ''' </summary>
        Private Sub AddPasswordHashVars(ByVal vars As System.Collections.IDictionary)
            Dim s As String = ""
            Try
                ' load the password into a byte array
                Dim passwordbytelist() As Byte = System.Text.Encoding.ASCII.GetBytes(sGatewayPassword)

                ' now hash in the different ways
                Dim hashtypes As New Generic.Dictionary(Of String, System.Security.Cryptography.HashAlgorithm)
                hashtypes("MD5") = New System.Security.Cryptography.MD5CryptoServiceProvider
                hashtypes("SHA1") = New System.Security.Cryptography.SHA1CryptoServiceProvider
                hashtypes("SHA256") = New System.Security.Cryptography.SHA256CryptoServiceProvider
                hashtypes("SHA512") = New System.Security.Cryptography.SHA512CryptoServiceProvider
                For Each hashtype As String In hashtypes.Keys
                    ' MD5 yields 16 bytes, giving 32 hex characters; SHA512 yields 64 bytes,
                    ' giving 128.
                    Dim hashbytelist() As Byte = hashtypes(hashtype).ComputeHash(passwordbytelist)
                    Dim sPasswordHash As String = ""
                    For Each b As Byte In hashbytelist
                        sPasswordHash &= b.ToString("x2")
                    Next
                    vars("PASSWORD" & hashtype) = sPasswordHash
                    vars("PASSWORD" & hashtype & "L") = sPasswordHash
                    vars("PASSWORD" & hashtype & "U") = sPasswordHash.ToUpper
                Next
            Catch ex As Exception
                debug("AddPasswordHashVars: ex:" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Hands the gateway password, and the proxy password when one is set, to
        ''' mydebug.password_list_add. It runs in both init and send, so a password changed since
        ''' init is also passed.
        ''' </summary>
        Private Sub AddPasswordDebugs()
            Try
                mydebug.password_list_add(sGatewayPassword)
                If httpsettings IsNot Nothing AndAlso httpsettings.sProxyPassword IsNot Nothing AndAlso httpsettings.sProxyPassword.Length > 0 Then
                    mydebug.password_list_add(httpsettings.sProxyPassword)
                End If
            Catch ex As Exception
                debug("AddPasswordDebugs: ex:" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Loads the template, then checks that a server answers, trying Server1 and then Server2
        ''' when the latter is set. SMPP succeeds on a bind reply starting with "OK". HTTP succeeds
        ''' when the status starts with "OK" (or status checking is turned off) and the body
        ''' contains ReturnInitOK. For HTTP a second pass may repeat the servers through the backup
        ''' proxy. Errors are logged and execution resumes at the next statement.
        ''' </summary>
        Friend Function init() As Boolean
            On Error GoTo errorhandler
            ' Copies the handler's debug flag into the shared debug object, which affects all
            ' later debug output, not only this gateway's.
            mydebug.bDebug = bDebug

            Dim Status As String = ""
            Dim r As String = ""

            ' Sets the process name used by the shared audit log from here on.
            AuditLog.CallingProcess = "WebSMS Gateway"

            ' read the template data
            If readtemplate() = False Then Return False

            ' Runs before any request is built, so the passwords are already handed to mydebug
            ' before any later debug line can show them.
            AddPasswordDebugs()
            '----------------------------------------------------------------------------------------------------------------------
            If sProtocol = "smpp" Then
                ' SMPP path: the gateway user ID and password become the SMPP system ID and
                ' password for the bind.
                smpp.iTimeout = lTimeout
                debug("Init.set smpp timeout to " & smpp.iTimeout & " seconds")
                smpp.sSystemID = sGatewayUserID
                smpp.sPassword = sGatewayPassword

                'Get server to connect to
                Dim sCurServer As String = sServer1
                ' Two attempts when Server2 is set, otherwise one. The same pattern recurs in each
                ' failover loop below.
                Dim iNoTried As Integer = 2
                If sServer2 = "" Then iNoTried = 1
                For i As Short = 1 To iNoTried
                    smpp.sHost = sCurServer
                    Status = smpp.bind()
                    ' Only the first two characters decide success, so any text after "OK" is
                    ' ignored.
                    If Left(Status, 2) <> "OK" Then
                        debug("Init.#### Failed to get OK from smpp server, got " & Status)
                        oHandler.writelog(AuditLog.MessageType.Warning, "System", "Third Party SMS Gateway Server " & sCurServer & " failed with " & Status, True)
                        ' Second failure with two servers configured: init fails.
                        If i = 2 Then
                            debug("Init.Both smpp servers failed!")
                            oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Both Third Party SMS Gateway Server's are Not Responding Correctly", True)
                            Return False
                        Else
                            ' With only one server there is nothing to fail over to, so init fails
                            ' here on the first attempt.
                            If iNoTried = 1 Then
                                oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Third Party SMS Gateway Server " & sCurServer & " failed and is the only server configured", True)
                                Return False
                            End If
                            debug("Init.trying next server")
                            sCurServer = sServer2
                        End If
                    Else
                        ' The successful bind is a probe only; the connection is closed, and send
                        ' binds again for each message.
                        init = True
                        smpp.disconnect()
                        Return init
                    End If
                    ' Closes the failed connection before the next server is tried.
                    smpp.disconnect()
                Next
                '---------------------------------------------------------------------------------------------------------------------------------
            Else
                ' show the expected result
                oHandler.configtestlog("Expected response: " & sReturnInitOK)

                ' create the web control and Set the properties
                sServer1 = sProtocol & "://" & sServer1
                If sServer2 <> "" Then sServer2 = sProtocol & "://" & sServer2

                Dim WebSMS As web = New web

                WebSMS.sGetPost = sGetPost
                WebSMS.sContentType = sContentType
                WebSMS.bUseClientCert = bUseClientCert
                WebSMS.bUseBasicAuth = bUseBasicAuth
                WebSMS.bUseMD5Hash = bUseMD5Hash
                ' The client certificate file is always expected in the template directory under
                ' this fixed name.
                WebSMS.sClientCertFile = websmstemplate_dir.path & "clientcert.cer"

                ' The token is "UsernameToken-" plus eight characters from oCrypt.Random, and the
                ' Base64 variant encodes its UTF-8 bytes.
                Dim sUsernameToken As String = "UsernameToken-" & oCrypt.Random(8)
                Dim sUsernameTokenBase64 As String = Convert.ToBase64String(New Text.UTF8Encoding().GetBytes(sUsernameToken))

                Dim vars As New Generic.Dictionary(Of String, String)
                vars("USERID") = sGatewayUserID
                vars("PASSWORD") = sGatewayPassword
                vars("ADDITIONALAUTH") = sGatewayAdditionalAuth
                AddPasswordHashVars(vars)
                ' sInitURI is expanded before the POST-only variables are added, so only USERID,
                ' PASSWORD, ADDITIONALAUTH and the password hashes are available in it.
                sInitURI = datadir.replacevars(sInitURI, vars, "#")

                'if post or get method then we need to setup the post data
                If WebSMS.sGetPost = "POST" Then
                    ' Both bodies are loaded here, even though only the init body is used now.
                    ' send expands sSendPostData later, so a POST template that never ran init has
                    ' no send body.
                    sInitPostData = websmstemplate_dir.getfile(sInitfileName, Nothing, "$")
                    sSendPostData = websmstemplate_dir.getfile(sSendFileName, Nothing, "$")
                    debug("Init.Init Post Data=" & sInitPostData)
                    debug("Init.Send Post Data=" & sSendPostData)
                    vars("USERNAMETOKEN") = sUsernameToken
                    vars("USERNAMETOKENBASE64") = sUsernameTokenBase64
                    vars("TIMENOW") = DateTime.Now.ToString("HH:mm:ss")
                    vars("DATENOW") = DateTime.Now.ToString("yyyy-MM-dd")
                    If WebSMS.bUseMD5Hash = True Then
                        ' In init the hash is taken over the raw template body before its
                        ' placeholders are expanded; send hashes the expanded and encoded body
                        ' instead.
                        Dim sHash As String = HashCM(sInitPostData, sGatewayPassword)
                        debug("Init.Hash=" & sHash)
                        vars("MD5HASH") = sHash
                    End If
                    ' The body is expanded with the fuller variable set, then encoded. Prepend and
                    ' append text is added after encoding, so it is sent verbatim.
                    sInitPostData = datadir.replacevars(sInitPostData, vars, "#")
                    WebSMS.sData = EncodePostData(sInitPostData)
                    If sPrependPostData <> "" Then
                        debug("Init.Prepending " & sPrependPostData)
                        WebSMS.sData = sPrependPostData & WebSMS.sData
                    End If
                    If sAppendPostData <> "" Then
                        debug("Init.Appending " & sAppendPostData)
                        WebSMS.sData &= sAppendPostData
                    End If
                End If

                ' Credentials are always given to the init client. send gives them only when
                ' UseBasicAuth is set.
                WebSMS.sGatewayUserID = sGatewayUserID
                WebSMS.sGatewayPassword = sGatewayPassword

                Dim bSuccess As Boolean = False

                'Set the Timeout
                WebSMS.lTimeout = lTimeout
                debug("Init.set web timeout to " & WebSMS.lTimeout & " seconds")

                ' A second pass is allowed only when a backup proxy is configured. sActiveProxy
                ' starts at the primary proxy, which may be empty.
                Dim bTryBackupProxy As Boolean = False
                If httpsettings IsNot Nothing Then
                    bTryBackupProxy = (httpsettings.sProxy2.Length > 0)
                    sActiveProxy = httpsettings.sProxy
                End If

                ' Runs once with the primary proxy and, if every server failed, once more with the
                ' backup. bTryBackupProxy is cleared after the switch, so there are never more
                ' than two passes.
                Do
                    ' load the proxy settings
                    If httpsettings IsNot Nothing Then
                        WebSMS.sProxyUserID = httpsettings.sProxyUserID
                        WebSMS.sProxyPassword = httpsettings.sProxyPassword
                        WebSMS.bHttpWebRequest_bKeepAlive = httpsettings.bHttpWebRequest_bKeepAlive
                        WebSMS.bHttpWebRequest_bExpect100Continue = httpsettings.bHttpWebRequest_bExpect100Continue
                        WebSMS.bHttpWebRequest_bUnsafeHeaderParsing = httpsettings.bHttpWebRequest_bUnsafeHeaderParsing
                    End If

                    'Set the Proxy (always set or use settings from machine.config!)
                    WebSMS.sProxy = sActiveProxy
                    ' Traces the proxy in effect for this pass.
                    debug("Init.set web proxy to " & WebSMS.sProxy)
                    ' The proxy appears in the config test log only in config mode and when a
                    ' proxy is actually set.
                    If bConfig = True AndAlso WebSMS.sProxy IsNot Nothing AndAlso WebSMS.sProxy.Length > 0 Then
                        oHandler.configtestlog("Using proxy " & WebSMS.sProxy & "...")
                    End If

                    'Get server to connect to
                    Dim sCurServer As String = sServer1
                    Dim iNoTried As Integer = 2
                    If sServer2 = "" Then iNoTried = 1
                    For i As Short = 1 To iNoTried
                        ' The already-expanded init URI is appended to the protocol-prefixed
                        ' server.
                        WebSMS.sURL = sCurServer & sInitURI
                        ' Only the part before "?" is logged, so query values such as an expanded
                        ' #PASSWORD# stay out of the config test log.
                        Dim iQueryStart As Integer = WebSMS.sURL.IndexOf("?")
                        If iQueryStart < 0 Then iQueryStart = WebSMS.sURL.Length
                        oHandler.configtestlog("Trying " & WebSMS.sURL.Substring(0, iQueryStart) & " ...")

                        debug("Init.trying Server " & sCurServer)
                        ' The allowed response codes from the template go with the request;
                        ' sStatus is read straight after.
                        r = WebSMS.send(sAllowedResponseCodes)
                        Status = WebSMS.sStatus
                        debug("Init.Web Server Status=" & WebSMS.sStatus)
                        debug("Init.Server returned " & r)
                        oHandler.configtestlog("HTTP Result:" & WebSMS.sStatus)
                        oHandler.configtestlog("HTTP Response data: " & r)

                        '-------------------------------------------------------------------------------------
                        If bAddStatusToReturnData = False AndAlso WebSMS.sStatus.StartsWith("OK") = False Then
                            'Check the status code starts with OK because we may have HTTP message attached
                            'Check for the HTTP code if not then when to the next server
                            debug("Init.#### Failed to get OK from web server, got " & WebSMS.sStatus)

                            ' When a proxy is active, failure messages note it, so primary and
                            ' backup passes can be told apart in the audit log.
                            Dim sVia As String = ""
                            If sActiveProxy IsNot Nothing AndAlso sActiveProxy.Length > 0 Then sVia = " [Via proxy " & sActiveProxy & "]"

                            ' if website returned "0" and there is some response data in r, then incorporate this into error
                            Dim sBody As String = ""
                            ' When the status is "0" and a body came back, the body is added to
                            ' the error text.
                            If WebSMS.sStatus = "0" AndAlso r.Length > 0 Then
                                sBody = " [" & r & "]"
                            End If

                            oHandler.writelog(AuditLog.MessageType.Warning, "System", "Third Party SMS Gateway Server " & sCurServer & " failed with Web Server error " & WebSMS.sStatus & sBody & sVia, True)
                            oHandler.writelog(AuditLog.MessageType.Success, "", "UPDATERESULT:Web server error: " & WebSMS.sStatus & sBody & sVia, True)

                            ' Two servers: the first failure moves to Server2 and the second ends
                            ' this pass. One server: the first failure ends the pass. Either way
                            ' the backup-proxy check below decides what follows.
                            If i = 2 Then
                                debug("Init.Both web servers failed!")
                                oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Both Third Party SMS Gateway Servers are Not Responding Correctly", True)
                                Exit For
                            Else
                                If iNoTried = 1 Then
                                    oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Third Party SMS Gateway Server " & sCurServer & " failed and is the only server configured", True)
                                    Exit For
                                End If
                                sCurServer = sServer2 'try next server
                            End If
                        Else
                            ' The status prefix is added before the marker tests, so ReturnInitOK
                            ' and ReturnAuthDenied can match on it.
                            UpdateReturnDataWithStatus(r, Status)
                            ' Case-insensitive substring test for the expected init reply.
                            If InStr(r.ToLower(), sReturnInitOK.ToLower()) = 0 Then
                                debug("Init.#### Failed to get correct return data, Got '" & r & "'")
                                ' write any error message that my be in the result data
                                debug("Init.Checking for match to ReturnAuthDenied: '" & sReturnAuthDenied & "' ...")
                                ' The auth-denied marker only chooses which warning is logged; the
                                ' failover logic below is the same either way.
                                If InStr(r.ToLower(), sReturnAuthDenied.ToLower()) > 0 Then
                                    oHandler.writelog(AuditLog.MessageType.Warning, "System", "Invalid UserID or Password When Connecting To Third Party SMS Gateway", True)
                                    oHandler.writelog(AuditLog.MessageType.Success, "", "UPDATERESULT:Authentication error - Invalid UserID or Password", True)
                                Else
                                    oHandler.writelog(AuditLog.MessageType.Warning, "System", "Third Party SMS Server " & sCurServer & " Didn't Return The Correct Response - It Returned " & r, True)
                                    oHandler.writelog(AuditLog.MessageType.Success, "", "UPDATERESULT:Unexpected response from server: '" & r & "'", True)
                                End If
                                If i = 2 Then
                                    debug("Init.#### Both web servers failed! ####")
                                    oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Both Third Party SMS Servers are Not Returning the Correct Data", True)
                                    Exit For
                                Else
                                    If iNoTried = 1 Then
                                        oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Third Party SMS Gateway Server " & sCurServer & " Failed To Get The Correct Response and It's The Only Server Configured", True)
                                        Exit For
                                    End If
                                    sCurServer = sServer2 'try next server
                                End If
                            Else
                                ' A matching reply ends the server loop with success, and the
                                ' backup proxy is not tried.
                                debug("Init.Web Server URL " & sCurServer & " responded OK")
                                bSuccess = True
                                Exit For
                            End If
                        End If
                        '-------------------------------------------------------------------------------------

                    Next

                    ' After the switch sActiveProxy keeps the backup value, and send later sends
                    ' through it.
                    If bTryBackupProxy = True AndAlso bSuccess = False Then
                        sActiveProxy = httpsettings.sProxy2
                        bTryBackupProxy = False
                    Else
                        Exit Do
                    End If

                Loop

                ' False when every server on every proxy pass failed.
                Return bSuccess
            End If
errorhandler:
            ' Errors are logged and execution resumes at the next statement, so a failure part-way
            ' through the setup still continues to the network attempts.
            If Err.Number <> 0 Then
                debug("Init.---------- WARNING ERROR " & Err.Description)
                Resume Next
            End If
        End Function

        ''' <summary>
        ''' Sends one message and returns "OK", "DROP" (the gateway rejected it, or the number is
        ''' invalid), "INIT" (the servers or credentials failed, so the handler should
        ''' re-initialise) or "VOICE_OTHER" (a voice call ended without digits). RETRY replies never
        ''' come back as "RETRY": they lead to Server2 or to "INIT". Voice calls also leave an
        ''' encrypted reply file through replyauthcode.
        ''' </summary>
        Friend Function send(ByRef request As GatewayConfig.Request) As String
            On Error GoTo errorhandler
            Dim sMessageIn As String = request.sMessage
            Dim sSender As String = request.sSender
            Dim sDest As String = request.sDestination
            Dim bReplaceExisting As Boolean = request.bReplaceExistingSMS
            Dim sMessageID As String = request.sMessageID
            Dim bFlash As Boolean = request.bRealTimeCodes
            Dim bVoiceCall As Boolean = request.bVoiceCall
            Dim sSessionID As String = request.sSessionID
            Dim sProcess As String = request.sProcess
            ' "INIT" is the default result, so a path that leaves the function without assigning a
            ' result reports a reset.
            send = "INIT"
            Dim success As Boolean = False
            Dim i As Short
            Dim sReturnData As String = ""

            ' make sure latest password used if percentage variables are reloaded
            AddPasswordDebugs()

            ' A missing process ID is treated as empty, so the padding below gives ten zeros.
            If sProcess = Nothing Then sProcess = ""

            'Pad the process into 10 digits
            ' 1234567890 
            Dim pr As String = ""
            ' Left-pads with zeros to ten characters: "123" becomes "0000000123". IDs of ten or
            ' more characters skip the loop and pass unchanged.
            For i = 1 To 10 - sProcess.Length
                pr &= "0"
            Next
            pr &= sProcess
            debug("send.10 Digit ID=" & pr)

            ' A new random token is made for each message, unlike the init request's token.
            Dim sUsernameToken As String = "UsernameToken-" & oCrypt.Random(8)
            Dim sUsernameTokenBase64 As String = Convert.ToBase64String(New Text.UTF8Encoding().GetBytes(sUsernameToken))

            'deal with message length issues
            Dim sAdjustedMessage As String = ""
            ' The template's TextEncoding selects one transform of the message text. The result
            ' becomes #MESSAGE# or the SMPP payload; an unknown or empty encoding passes the text
            ' through unchanged.
            debug("send.Encoding message with encoding:" & sTextEncoding)
            Select Case sTextEncoding
                ' Four characters get fixed two-digit codes. Every other character becomes
                ' Hex(Asc(c)) in uppercase with no zero padding, so "A@" gives "4100" but a tab
                ' gives just "9".
                Case "HexIA5"
                    Dim s As String = ""
                    For i = 0 To sMessageIn.Length - 1
                        If sMessageIn.Substring(i, 1) = "@" Then
                            s = s & "00"
                        ElseIf sMessageIn.Substring(i, 1) = "$" Then
                            s = s & "02"
                        ElseIf sMessageIn.Substring(i, 1) = vbLf Then
                            s = s & "0A"
                        ElseIf sMessageIn.Substring(i, 1) = vbCr Then
                            s = s & "0D"
                        Else
                            s = s & Hex(Asc(sMessageIn.Substring(i, 1)))
                        End If
                    Next
                    debug("send.Hex Message=" & s)
                    sAdjustedMessage = s

                ' The escaped text is URL-encoded as a whole, so "&amp;" travels as "%26amp%3b".
                Case "XMLGSM"
                    'fix XML characters
                    Dim s As String = ""
                    ' Only the curly left quote (U+2018) becomes &apos;, and a straight apostrophe
                    ' passes through. CR and LF become hex character references before the URL
                    ' encoding.
                    For i = 0 To sMessageIn.Length - 1
                        If sMessageIn.Substring(i, 1) = "‘" Then
                            s = s & "&apos;"
                        ElseIf sMessageIn.Substring(i, 1) = """" Then
                            s = s & "&quot;" 'else the gateway will strip them out by CR
                        ElseIf sMessageIn.Substring(i, 1) = "&" Then
                            s = s & "&amp;"
                        ElseIf sMessageIn.Substring(i, 1) = ">" Then
                            s = s & "&gt;"
                        ElseIf sMessageIn.Substring(i, 1) = "<" Then
                            s = s & "&lt;"
                        ElseIf sMessageIn.Substring(i, 1) = vbLf Then
                            s = s & "&#x000A;"
                        ElseIf sMessageIn.Substring(i, 1) = vbCr Then
                            s = s & "&#x000D;"
                        Else
                            s = s & sMessageIn.Substring(i, 1)
                        End If
                    Next
                    debug("send.XMLGSM Message=" & s)
                    'make sure it's encoded for the HTTP post
                    sAdjustedMessage = HttpUtility.UrlEncode(s)

                ' XMLONLYEX also writes every character above code 127 as a hex character
                ' reference, e.g. 'é' becomes "&#xE9;"; XMLONLY leaves such characters as they
                ' are. Neither is URL-encoded.
                Case "XMLONLY", "XMLONLYEX"
                    'just fix XML characters (and leave unicode/extended ASCII?)
                    Dim s As String = ""
                    ' Each character and its code are written to the debug log, so long messages
                    ' produce one debug line per character.
                    For Each c As Char In sMessageIn
                        debug("XMLONLY:" & c.ToString & " " & AscW(c).ToString)
                        Select Case c
                            Case "‘" : s &= "&apos;"
                            Case """" : s &= "&quot;" 'else the gateway will strip them out by CR
                            Case "&" : s &= "&amp;"
                            Case ">" : s &= "&gt;"
                            Case "<" : s &= "&lt;"
                            ' LF becomes "&#013;" here and CR is passed through unchanged, unlike
                            ' the XMLGSM branch, which encodes both.
                            Case vbLf : s &= "&#013;"
                            Case Else
                                If sTextEncoding = "XMLONLYEX" AndAlso AscW(c) > 127 Then
                                    s &= "&#x" + AscW(c).ToString("X") & ";"
                                Else
                                    s &= c.ToString
                                End If

                        End Select
                    Next
                    debug("send.XML Only Message=" & s)
                    sAdjustedMessage = s

                ' UTF-8 URL encoding turns spaces into "+".
                Case "URL"
                    sAdjustedMessage = HttpUtility.UrlEncode(sMessageIn, System.Text.Encoding.UTF8)

                ' UrlEncode first turns a literal "+" into "%2b", so the replace then touches only
                ' spaces: "a b+c" becomes "a+b%2bc" and then "a%20b%2bc".
                Case "URL20"
                    sAdjustedMessage = HttpUtility.UrlEncode(sMessageIn, System.Text.Encoding.UTF8)
                    ' swap any plus's for %20
                    sAdjustedMessage = sAdjustedMessage.Replace("+", "%20")

                ' Percent-encodes every character outside the unreserved set, so "a b" becomes
                ' "a%20b".
                Case "PERCENT"
                    ' same as new UrlEncoder even when unicode characters
                    sAdjustedMessage = System.Uri.EscapeDataString(sMessageIn)

                ' Escapes characters such as <, >, & and quotes for HTML.
                Case "HTML"
                    ' not unicode compatible?
                    sAdjustedMessage = HttpUtility.HtmlEncode(sMessageIn)

                ' Big-endian UTF-16 bytes written as lowercase hex, four digits per character.
                Case "HexUnicode"
                    sAdjustedMessage = ToUnicodeHex(sMessageIn)

                ' The message is used exactly as given.
                Case Else
                    'just pass the message onto the gateway
                    sAdjustedMessage = sMessageIn

            End Select

            ' The source address chosen here replaces request.sSender on every path. The VMN is
            ' used when set and the destination starts with "1", or for every destination when
            ' TestVMN is set.
            If sVirtualMobileNumber.Length > 0 AndAlso (sDest.StartsWith("1") OrElse bTestVMN = True) Then
                'if it starts with '1' it means non-test mode ...
                sVirtualMobileNumber = Replace(sVirtualMobileNumber, "+", "")
                ' The "+" is removed from the field itself, so "+123" stays "123" for later sends
                ' too.
                sSender = sVirtualMobileNumber
            Else
                'if its not a VMN then Set sender to the first 11 characters of the site name
                sSender = Left(sCustomer, 11)
            End If
            debug("send.Source Address Set To " & sSender)

            '------------------------------------------------------------------------------------------------------------------------------------
            If sProtocol = "smpp" Then
                'Set the Timeout
                smpp.iTimeout = lTimeout
                debug("send.set smpp timeout to " & smpp.iTimeout & " seconds")

                ' SMPP path: the bind repeats for each message with the same Server1-then-Server2
                ' failover as init, and the connection is closed after the message.
                smpp.sSystemID = sGatewayUserID
                smpp.sPassword = sGatewayPassword

                'Get server to connect to
                Dim sCurServer As String = sServer1
                Dim iNoTried As Integer = 2
                If sServer2 = "" Then iNoTried = 1
                For i = 1 To iNoTried
                    smpp.sHost = sCurServer
                    Dim sRes As String = smpp.bind()
                    ' A failed bind on the last server returns "INIT", so the handler
                    ' re-initialises instead of dropping the message.
                    If Left(sRes, 2) <> "OK" Then
                        debug("send.#### Failed to get OK from smpp server, got " & sRes)
                        oHandler.writelog(AuditLog.MessageType.Warning, "System", "Third Party SMS Gateway Server " & sCurServer & " failed with " & sRes, True)
                        If i = 2 Then
                            debug("send.Both smpp servers failed!")
                            oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Both Third Party SMS Gateway Server's are Not Responding Correctly", True)
                            send = "INIT" 'Reset, we failed here
                            Return send
                        Else
                            If iNoTried = 1 Then
                                oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Third Party SMS Gateway Server " & sCurServer & " failed and is the only server configured", True)
                                send = "INIT" 'Reset, we failed here
                                Return send
                            End If
                            debug("Init.trying next server")
                            sCurServer = sServer2
                        End If
                    Else
                        ' Reached only after a successful bind. The first server that binds takes
                        ' the message; Server2 is never tried after a send failure.
                        smpp.sDestAdr = sDest
                        smpp.sMessage = sAdjustedMessage
                        smpp.bRealTimeCodes = bFlash 'surpress timer: appends the replacement text to the sms message currently used for real time codes
                        ' Overwrite is requested only for a replace-existing message that is not
                        ' flagged realtime (bRealTimeCodes, held here as bFlash).
                        If (bReplaceExisting = True And bFlash = False) Then
                            smpp.bMessageOverwrite = True
                        Else
                            smpp.bMessageOverwrite = False
                        End If
                        sReturnData = smpp.send()
                        ' The send result is read the same way as the bind: only its first two
                        ' characters matter, and a rejected message is dropped without retry.
                        If Left(sReturnData, 2) <> "OK" Then
                            oHandler.writelog(AuditLog.MessageType.Warning, "System", sReturnData, True) 'write out failure message from the web server
                            send = "DROP"
                        Else
                            send = "OK"
                        End If
                        smpp.disconnect()
                        Return send
                    End If
                    smpp.disconnect()
                Next
                '------------------------------------------------------------------------------------------------------------------------------------------------
            Else
                ' create the web control and set the properties
                Dim webclient As New web

                ' HTTP path: a new web client is built per message. Credentials are set only for
                ' Basic authentication.
                webclient.sGetPost = sGetPost
                webclient.sContentType = sContentType
                webclient.bUseClientCert = bUseClientCert
                webclient.bUseBasicAuth = bUseBasicAuth
                If webclient.bUseBasicAuth = True Then
                    webclient.sGatewayUserID = sGatewayUserID
                    webclient.sGatewayPassword = sGatewayPassword
                End If
                webclient.bUseMD5Hash = bUseMD5Hash
                webclient.sClientCertFile = websmstemplate_dir.path & "clientcert.cer"

                'Set proxy to use
                webclient.sProxy = sActiveProxy
                ' The proxy is the one init ended on (primary or backup). Credentials and HTTP
                ' options come from httpsettings.
                webclient.sProxyUserID = httpsettings.sProxyUserID
                webclient.sProxyPassword = httpsettings.sProxyPassword
                webclient.bHttpWebRequest_bKeepAlive = httpsettings.bHttpWebRequest_bKeepAlive
                webclient.bHttpWebRequest_bExpect100Continue = httpsettings.bHttpWebRequest_bExpect100Continue
                webclient.bHttpWebRequest_bUnsafeHeaderParsing = httpsettings.bHttpWebRequest_bUnsafeHeaderParsing

                Dim sSendURIExpanded As String

                ' Variable set for the send URI and body. It extends init's set with message
                ' details, so a template can use #MOBILENUMBER#, #MESSAGE#, #10DIGITID# and the
                ' others below.
                Dim vars As New Generic.Dictionary(Of String, String)
                vars("USERID") = sGatewayUserID
                vars("PASSWORD") = sGatewayPassword
                AddPasswordHashVars(vars)
                vars("ADDITIONALAUTH") = sGatewayAdditionalAuth
                vars("USERNAMETOKEN") = sUsernameToken
                vars("USERNAMETOKENBASE64") = sUsernameTokenBase64
                vars("TIMENOW") = DateTime.Now.ToString("HH:mm:ss")
                vars("DATENOW") = DateTime.Now.ToString("yyyy-MM-dd")
                vars("MOBILENUMBER") = sDest
                vars("SOURCEADDRESS") = sSender
                ' The message is already transformed by TextEncoding, so the template must not
                ' encode it again.
                vars("MESSAGE") = sAdjustedMessage
                vars("10DIGITID") = pr
                ' #PROCESS# gets the raw request ID and #10DIGITID# the zero-padded one.
                vars("PROCESS") = request.sProcess

                ' Replace-existing and realtime are exclusive for overwrite purposes: replace True
                ' with realtime True still uses OverWriteFalse, while FLASH uses FlashTrue.
                If bReplaceExisting = True And bFlash = False Then
                    vars("OVERWRITE") = sOverWriteTrue
                Else
                    vars("OVERWRITE") = sOverWriteFalse
                End If

                If bFlash = True Then
                    vars("FLASH") = sFlashTrue
                Else
                    vars("FLASH") = sFlashFalse
                End If

                ' The send URI is expanded into a local copy for each message, so sSendURI keeps
                ' its placeholders for later sends.
                sSendURIExpanded = datadir.replacevars(sSendURI, vars, "#")

                If webclient.sGetPost = "POST" Then
                    ' The POST body is expanded from the template text that init loaded.
                    webclient.sData = datadir.replacevars(sSendPostData, vars, "#")
                    debug("POST:" & webclient.sData)

                    ' Unlike init, the MD5 hash here is computed over the body after expansion and
                    ' document encoding.
                    webclient.sData = EncodePostData(webclient.sData)

                    If webclient.bUseMD5Hash = True Then
                        Dim sHash As String = HashCM(webclient.sData, sGatewayPassword)
                        debug("send.Hash=" & sHash)
                        ' MD5HASH is not among the variables, so its placeholder is filled by
                        ' plain text replacement after encoding.
                        webclient.sData = Replace(webclient.sData, "#MD5HASH#", sHash)
                    End If
                    ' Prepend and append text are added after encoding and hashing, so neither
                    ' affects the hash.
                    If sPrependPostData <> "" Then
                        debug("send.URL Prepending " & sPrependPostData)
                        webclient.sData = sPrependPostData & webclient.sData
                    End If
                    If sAppendPostData <> "" Then
                        debug("send.Appending " & sAppendPostData)
                        webclient.sData = webclient.sData & sAppendPostData
                    End If
                End If

                'Get server to connect to
                Dim sCurServer As String = sServer1
                ' Same failover rule as init: two attempts only when Server2 is set.
                Dim iNoTried As Short = 2
                If sServer2 = "" Then iNoTried = 1
                For i = 1 To iNoTried

                    ' Each attempt reuses the same expanded URI and body; only the server prefix
                    ' changes.
                    webclient.sURL = sCurServer & sSendURIExpanded

                    debug("send.trying Server " & sCurServer)
                    ' The allowed response codes from the template go with each request.
                    sReturnData = webclient.send(sAllowedResponseCodes)
                    debug("send.Web Server Status=" & webclient.sStatus)
                    debug("send.Server returned " & sReturnData)
                    'Check for the HTTP code if not then when to the next server
                    '-----------------------------------------------------------------------------------
                    If bAddStatusToReturnData = False AndAlso webclient.sStatus.StartsWith("OK") = False Then
                        ' A non-OK HTTP status with status checking on never drops the message: it
                        ' fails over, or returns "INIT" when no server is left.
                        debug("send.#### Failed to get OK from web server, got " & webclient.sStatus)
                        oHandler.writelog(AuditLog.MessageType.Warning, "System", "Third Party SMS Gateway Server " & sCurServer & " Failed With Web Server Error " & webclient.sStatus, True)
                        If i = 2 Then
                            debug("send.Both web servers failed!")
                            oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Both Third Party SMS Gateway Servers Are Not Responding Correctly", True)
                            Return "INIT" 'Reset, we failed here
                        Else
                            If iNoTried = 1 Then
                                oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Third Party SMS Gateway Server " & sCurServer & " Failed To Get The Correct Response And It's The Only Server Configured", True)
                                Return "INIT" 'Reset, we failed here
                            End If
                            ' Only the first failure with two servers configured reaches here.
                            sCurServer = sServer2 'try next server
                        End If
                    Else
                        '-----------------------------------------------------------------------------------------
                        debug("send.HTTP status OK")

                        ' prefix data with HTTP status code?
                        UpdateReturnDataWithStatus(sReturnData, webclient.sStatus)

                        ' bSendFailed is True when the send failed. A ReturnSendOK beginning with '!'
                        ' is inverted, so the rest of it is a failure marker: "!error" fails any
                        ' response containing "error". Without '!', the response fails when it
                        ' lacks ReturnSendOK. Both checks ignore case.
                        Dim bSendFailed As Boolean = True
                        If Left(sReturnSendOK, 1) = "!" Then
                            bSendFailed = (InStr(sReturnData.ToLower(), Mid(sReturnSendOK.ToLower(), 2)) > 0)
                        Else
                            bSendFailed = (InStr(sReturnData.ToLower(), sReturnSendOK.ToLower()) <= 0)
                        End If

                        ' Markers are tested in a fixed order: auth denied ("INIT"), invalid
                        ' number ("DROP"), retry ("RETRY"), voice-other (returns at once), then
                        ' anything else ("DROP"). An empty marker is skipped.
                        If bSendFailed Then
                            Dim sStatus1App As String
                            Dim sStatus1 As String
                            If Len(sReturnAuthDenied) > 0 And InStr(sReturnData.ToLower(), sReturnAuthDenied.ToLower()) > 0 Then
                                sStatus1App = "Invalid UserID or Password"
                                sStatus1 = "INIT"
                            ElseIf Len(sReturnInvalidMobileNumber) > 0 And InStr(sReturnData.ToLower(), sReturnInvalidMobileNumber.ToLower()) > 0 Then
                                sStatus1App = "Invalid destination phone number"
                                sStatus1 = "DROP"
                            ElseIf Len(sReturnRetry) > 0 And InStr(sReturnData.ToLower(), sReturnRetry.ToLower()) > 0 Then
                                sStatus1App = "Too many messages in queue retrying"
                                sStatus1 = "RETRY"
                            Else
                                'a voicecall has no authcode
                                Dim bIsReturnVoiceOther As Boolean = False
                                ' Voice-other values are tested only for voice calls, and
                                ' case-sensitively with Contains, unlike the other markers. Empty
                                ' entries, for example from a trailing comma, are skipped.
                                If bVoiceCall AndAlso sReturnVoiceOther IsNot Nothing Then
                                    For Each tmp As String In sReturnVoiceOther
                                        debug("send.ReturnVoiceOther check: " & tmp)
                                        If tmp.Length > 0 AndAlso sReturnData.Contains(tmp) Then
                                            bIsReturnVoiceOther = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                If bIsReturnVoiceOther Then
                                    debug("send.ReturnVoiceOther match")
                                    oHandler.writelog(AuditLog.MessageType.Information, request.sUserID, "Voice call not completed (eg No answer / Digits not entered)", True)
                                    ' The raw response follows "ERROR" in the reply file, and the
                                    ' message is finished without trying Server2.
                                    replyauthcode(sSessionID, "ERROR" & sReturnData, "") 'status will not be used for voicecalls
                                    Return "VOICE_OTHER"
                                Else
                                    sStatus1App = "Unhandled Gateway Error!, Error Message " & sReturnData
                                    sStatus1 = "DROP"
                                End If
                            End If

                            debug("send.#### Error, " & sStatus1App)
                            oHandler.writelog(AuditLog.MessageType.Warning, "System", "Third Party SMS Gateway Server " & sCurServer & " returned " & sStatus1App, True)
                            ' Any classified failure on the second server becomes "INIT", even an
                            ' invalid-number one.
                            If i = 2 Then
                                debug("send.#### Both web servers failed! ####")
                                oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Both Third Party SMS Gateway Servers are not returning the correct data - resetting", True)
                                send = "INIT" 'Reset, we failed here
                                If bVoiceCall = True Then replyauthcode(sSessionID, "ERROR" & sStatus1App, "")
                                Return send
                            Else
                                ' On the first server a "DROP" verdict returns at once without
                                ' trying Server2. "INIT" and "RETRY" verdicts fail over, or return
                                ' "INIT" when Server2 is not set. So a retry reply from both
                                ' servers goes Server1, then Server2, then "INIT".
                                If sStatus1 = "DROP" Then
                                    If bVoiceCall = True Then replyauthcode(sSessionID, "ERROR" & sStatus1App, "")
                                    Return sStatus1
                                Else
                                    ' Voice callers get the error in the reply file before the
                                    ' reset is returned.
                                    If iNoTried = 1 Then
                                        ' only 1 server so give up on it
                                        If bVoiceCall = True Then replyauthcode(sSessionID, "ERROR" & sStatus1App, "")
                                        oHandler.writelog(AuditLog.MessageType.Fatal, "System", "Third Party SMS Gateway Server is not returning the correct data and it's the only one configured - resetting", True)
                                        Return "INIT" 'Reset, we failed here
                                    Else
                                        sCurServer = sServer2  'try next server
                                    End If
                                End If
                            End If
                        Else
                            ' Success. A voice call also writes a reply file with the digits when
                            ' the PreDTMF marker appears in the response.
                            debug("send.Web Server URL " & sCurServer & " responded OK")
                            send = "OK"
                            If bVoiceCall = True Then 'Getting digits from voiceline
                                If InStr(sReturnData.ToLower(), sReturnPreDTMF.ToLower()) > 0 Then
                                    debug("send.Getting entered passcode from return")

                                    debug("send.sReturnPreDTMF=" & sReturnPreDTMF & " length=" & sReturnPreDTMF.Length)
                                    ' The digits are cut from the lowercased response. With
                                    ' PreDTMF "digits=", PostDTMF ";" and response "OK
                                    ' Digits=1234;END", the text after the marker is "1234;end".
                                    Dim sDTMF As String = Mid(sReturnData.ToLower(), InStr(sReturnData.ToLower(), sReturnPreDTMF.ToLower()) + sReturnPreDTMF.ToLower().Length)
                                    If sReturnPostDTMF Is Nothing OrElse sReturnPostDTMF.Length = 0 Then
                                        debug("send.DTMF: skipping ReturnPostDTMF as its not set")
                                    Else
                                        ' Keeps the text before the first PostDTMF marker, turning
                                        ' "1234;end" into "1234".
                                        sDTMF = Left(sDTMF, InStr(sDTMF, sReturnPostDTMF.ToLower()) - 1)
                                    End If
                                    debug("send.DTMF=" & sDTMF)
                                    ' The reply file carries status "OK" and the digits found.
                                    replyauthcode(sSessionID, send, sDTMF)
                                Else
                                    debug("send.no " & sReturnPreDTMF & " found in return message")
                                    replyauthcode(sSessionID, send, "")
                                End If
                            End If
                            'if you get here we have sent the stuff etc..
                            Exit For
                        End If
                    End If
                    '----------------------------------------------------------------------------------------------------------------------------
                Next
            End If
' Errors anywhere in send are logged and execution resumes at the next statement. The function
' then returns the last value assigned to send, which starts as "INIT".
errorhandler:
            If Err.Number <> 0 Then
                debug("send.---------- WARNING ERROR " & Err.Description)
                Resume Next
            End If

        End Function

        ''' <summary>
        ''' Reads the whole file at the given path. On an error it logs, resumes at the next
        ''' statement and may return Nothing.
        ''' </summary>
        Private Function getfile(ByRef sFile As String) As String
            On Error GoTo errorhandler
            Dim sr As New IO.StreamReader(sFile)
            Dim s As String
            debug("getfile.opening file " & sFile)
            s = sr.ReadToEnd
            sr.Close()
            getfile = s
errorhandler:
            If Err.Number <> 0 Then
                debug("getfile.---------- WARNING ERROR " & Err.Description)
                Resume Next
            End If
        End Function

        ''' <summary>
        ''' Returns the MD5 of the input as 32 lowercase hex characters. The text is encoded with
        ''' Encoding.Default, the system's default encoding, unlike the ASCII bytes used for the
        ''' password hash variables.
        ''' </summary>
        Friend Function getMd5Hash(ByVal sInput As String) As String
            On Error GoTo errorhandler
            getMd5Hash = ""
            Dim sFreshHash As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim data() As Byte = sFreshHash.ComputeHash(System.Text.Encoding.Default.GetBytes(sInput))
            Dim sb As New System.Text.StringBuilder
            Dim x As Integer
            For x = 0 To data.Length - 1
                sb.Append(data(x).ToString("x2"))
            Next
            Return sb.ToString
errorhandler:
            If Err.Number <> 0 Then
                debug("getMd5Hash.---------- WARNING ERROR " & Err.Description)
                Resume Next
            End If
        End Function

        ''' <summary>
        ''' Parses the XML body and collects five values: the reference attribute of callrequest,
        ''' the text of customer and of recipient, and the id and culture attributes of scenario. It
        ''' concatenates them in that order with the shared key and returns their MD5. For example,
        ''' "R1", "C", "07", "5", "en" and key K hash "R1C075en" followed by K. A repeated element
        ''' overwrites the earlier value.
        ''' </summary>
        Public Function HashCM(ByRef sXML As String, ByRef sSharedKey As String) As String
            On Error GoTo errorhandler
            Dim xmlDoc = New Xml.XmlDocument
            ' No XmlResolver, so external resources referenced by the body are not fetched during
            ' LoadXml.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(sXML)
            Dim xmlRead As New Xml.XmlNodeReader(xmlDoc)
            Dim sReference As String = ""
            Dim sCustomer As String = ""
            Dim sRecipient As String = "'"
            Dim sID As String = ""
            Dim sCulture As String = ""

            While xmlRead.Read
                If xmlRead.Name.ToString = "callrequest" Then
                    If xmlRead.HasAttributes Then
                        While xmlRead.MoveToNextAttribute
                            If xmlRead.Name = "reference" Then sReference = xmlRead.Value
                        End While
                    End If
                End If
                If xmlRead.Name.ToString = "customer" Then
                    ' ReadString returns the element's text content, which is trimmed before use.
                    sCustomer = Trim(xmlRead.ReadString)
                End If
                If xmlRead.Name.ToString = "recipient" Then
                    sRecipient = Trim(xmlRead.ReadString)
                End If
                If xmlRead.Name.ToString = "scenario" Then
                    If xmlRead.HasAttributes Then
                        While xmlRead.MoveToNextAttribute
                            If xmlRead.Name = "id" Then sID = xmlRead.Value
                            If xmlRead.Name = "culture" Then sCulture = xmlRead.Value
                        End While
                    End If
                End If
            End While
            xmlRead.Close()

            debug("HashCM.XML reference=" & sReference)
            debug("HashCM.XML customer=" & sCustomer)
            debug("HashCM.XML recipient=" & sRecipient)
            debug("HashCM.XML ID=" & sID)
            debug("HashCM.XML culture=" & sCulture)
            debug("HashCM.Shared Key length=" & Len(sSharedKey))

            Dim sHashMe As String = sReference & sCustomer & sRecipient & sID & sCulture
            sHashMe &= sSharedKey
            ' The key is written as "****" in the debug line; only its length is logged above.
            debug("HashCM.Data To Hash=" & sReference & sCustomer & sRecipient & sID & sCulture & "****")

            ' An XML parse error is logged and execution resumes, so the hash is then computed
            ' over whatever values were read.
            Return getMd5Hash(sHashMe)

errorhandler:
            If Err.Number <> 0 Then
                debug("HashCM.---------- WARNING ERROR " & Err.Description)
                Resume Next
            End If
        End Function

        ''' <summary>
        ''' Writes the outcome of a voice call to a file named after the session ID in the
        ''' GATEWAYRESPONCE data directory. The file has three lines, "FLAG VOICECALL", "STATUS ..."
        ''' and "DTMF ...", and is encrypted with AppEnvironment.sKey. Shared, so it uses the shared
        ''' debug log rather than an instance's.
        ''' </summary>
        Friend Shared Sub replyauthcode(ByVal sSessionID As String, ByVal sStatus As String, ByVal sDTMF As String)
            On Error GoTo errorhandler
            Dim d As datadir = datadir.GetDataDir("GATEWAYRESPONCE")
            GatewayConfig.shared_debug("replyauthcode.Creating reply file " & sSessionID, "Main")

            Dim s As String = ""
            ' The status is "OK" or "ERROR" followed by text. The DTMF line has no trailing CRLF
            ' and is empty when no digits were found.
            s = "FLAG VOICECALL" & vbCrLf
            s &= "STATUS " & sStatus & vbCrLf
            s &= "DTMF " & sDTMF
            GatewayConfig.shared_debug("replyauthcode.writing the following:" & vbCrLf & s, "Main")

            Dim c As New scrypt
            ' The whole text is encrypted before writing, so the file is not plain text.
            s = c.Encrypt(s, AppEnvironment.sKey)

            ' Writing to the same session ID again uses the same file name.
            d.writefile(sSessionID, s)
errorhandler:
            If Err.Number <> 0 Then
                GatewayConfig.shared_debug("replyauthcode.---------- WARNING ERROR " & Err.Description, "Main")
                Resume Next
            End If
        End Sub


        Private Function ToUnicodeHex(ByVal strVal As String) As String
            ' Big-endian UTF-16 without a byte-order mark; GetBytes never writes a BOM in any
            ' case.
            Dim UnicodeEnc As System.Text.Encoding = New System.Text.UnicodeEncoding(True, False)


            ' Two bytes per character, high byte first, e.g. "Aé" gives 00 41 00 E9.
            Dim bytes() As Byte = UnicodeEnc.GetBytes(strVal)

            ' Hex is lowercase, so "Aé" ends as "004100e9".
            Return ByteArrayToString(bytes)

        End Function

        ''' <summary>
        ''' Two lowercase hex digits per byte with no separators. The builder's initial capacity is
        ''' only a starting size and grows as needed.
        ''' </summary>
        Private Function ByteArrayToString(ByVal ba() As Byte) As String
            Dim hex As New Text.StringBuilder(ba.Length)
            For i As Integer = 0 To ba.Length - 1
                hex.AppendFormat("{0:x2}", ba(i))

            Next
            Return hex.ToString()

        End Function

    End Class

#End Region

End Class
