' Sends push notifications to phones through Apple, Google or Microsoft services, acting as one
' gateway handler. Handler_Push takes requests through do_test, do_init and do_send. do_init
' builds a PushClass, which reads control, init and send templates from the PUSH data folder and
' passes the filled text to a service object chosen by phone type. Every service call returns a
' string such as "OK", "DROP", "DROP_DELETE_PUSH_USER_DATA", "INIT" or "ERR", often followed by
' "|" and detail; do_send answers an "INIT" with one reinit and retry. Apple traffic goes over a
' raw TLS socket watched by a background reader thread, or through an HTTP/2 client loaded by
' reflection, while Google and Microsoft use HTTP POST.
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Management
Imports System.Threading

Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates


''' <summary>
''' Gateway handler for push requests. phone_type decides which requests do_test accepts and which
''' service PushClass builds in do_init.
''' </summary>
Friend Class Handler_Push
    Inherits Handler

    ''' <summary>
    ''' Copied into PushClass in do_init. A change made later takes effect only at the next do_init,
    ''' because reinits in do_send use the copy.
    ''' </summary>
    Public phone_type As softtoken.PhoneType

    '
    ' specific settings for the http based notification services
    '
    Public bHTTP As Boolean


    ' 
    ' inner class containing all the methods for communicating with the push notifications service
    '
    Public Class PushClass

        ''' <summary>
        ''' Proxy and HttpWebRequest options handed to the Google and Microsoft services when Init
        ''' creates them, so they must be assigned before Init runs.
        ''' </summary>
        Friend httpsettings As web.httpsettings

        ''' <summary>
        ''' Chooses which service object Init builds.
        ''' </summary>
        Public phone_type As softtoken.PhoneType

        Public Delegate Sub VerboseLog(msg As String)
        ''' <summary>
        ''' These hooks are Shared, so they are common to every PushClass instance. do_init assigns
        ''' them before it constructs one. Until then verbose points at an empty sub, and trace
        ''' output is discarded.
        ''' </summary>
        Friend Shared mydebug As mydebug = Nothing
        Friend Shared secommon As secommon = Nothing
        Friend Shared verbose As VerboseLog = AddressOf verbose_dummy

        ''' <summary>
        ''' Replaced on every Init. If the previous service implements IDisposable, it is disposed
        ''' first.
        ''' </summary>
        Private push_service As PushServiceBase
        ''' <summary>
        ''' Reloaded from push_strings.txt on every Send. Only its MESSAGE entry is read, as the
        ''' fallback text for requests with no push message of their own.
        ''' </summary>
        Private strings As datadir.KeyValueFile

        Private Shared Sub verbose_dummy(msg As String)

        End Sub
        '
        ' return codes
        '
        Private Const ErrUnknown As String = "ERR Unknown"

        '
        ' folder for push files
        '
        Friend push_dir As datadir = Nothing

        ''' <summary>
        ''' Opens the PUSH data folder, disposes the old service and builds a new one for
        ''' phone_type. It then loads the control file and, when the service asks for it, the init
        ''' template text and bytes, and runs the service Init. Any exception becomes "ERR " plus
        ''' its message, so callers only ever see result strings. Init must complete before Send,
        ''' because Send relies on push_dir and push_service being set here.
        ''' </summary>
        Public Function Init() As String
            mydebug.message("a", "push.Init() begin", "")

            Init = ErrUnknown

            Try
                '
                ' init data folder
                '
                push_dir = datadir.GetDataDir("PUSH")

                ' Disposing first closes the old Apple socket and stream. The old reader thread's
                ' blocking read then fails, and that thread ends, so reinitialising does not leave
                ' two connections open.
                If TypeOf push_service Is IDisposable Then
                    DirectCast(push_service, IDisposable).Dispose()
                End If

                Select Case phone_type
                    Case softtoken.PhoneType.None
                        mydebug.message("a", "push.Init() creating generic push object", "")

                    Case softtoken.PhoneType.iOS
                        mydebug.message("a", "push.Init() creating apple push service object...", "")
                        push_service = New ApplePushService

                    Case softtoken.PhoneType.Android
                        mydebug.message("a", "push.Init() creating google cloud messaging object...", "")
                        push_service = New GoogleCloudMessaging(httpsettings)

                    Case softtoken.PhoneType.Blackberry
                        mydebug.message("a", "push.Init() creating blackberry push service object...", "")

                    Case softtoken.PhoneType.WindowsPhone
                        mydebug.message("a", "push.Init() creating microsoft push service object...", "")
                        push_service = New MicrosoftPushNotificationService(httpsettings)

                End Select

                ' Loaded here with no replacements. Send reloads the file with USER filled in, so
                ' the init path only sees values that do not depend on a user.
                push_service._control = push_dir.getkeyvaluefile(push_service.control_file(), "=", False, Nothing, "$")

                '
                ' init push service
                '
                If push_service._bInitRequired Then
                    mydebug.message("a", "push.Init() calling push service init()...", "")
                    ' The init template is read without replacements and posted as written by the
                    ' HTTP services. Its UTF-8 bytes are kept beside the text.
                    push_service._init = push_dir.getfile(push_service.init_file(), Nothing, "$")
                    push_service._init_bytes = Encoding.UTF8.GetBytes(push_service._init)

                    ' The service result is passed back unchanged. Apple returns "OK|" plus the
                    ' chosen api, so callers test results with StartsWith("OK") rather than
                    ' equality.
                    Init = push_service.Init()
                Else
                    mydebug.message("a", "push.Init() init not required", "")

                    Init = "OK"
                End If


            Catch ex As Exception
                Init = "ERR " & ex.Message

            End Try

            mydebug.message("a", "push.Init() end: returning " & Init, "")
        End Function

        ''' <summary>
        ''' Builds the per-request template and calls the service Send. Two separate replacement
        ''' sets are used: the control file gets only USER, while the send template gets USER,
        ''' PAYLOAD and MESSAGE. An exception becomes "ERR " plus its message. do_send retries only
        ''' on results that start with "INIT", so these errors go back to the caller unchanged.
        ''' </summary>
        Public Function Send(request As GatewayConfig.Request) As String
            mydebug.message("a", "push.Send() begin", "")

            Send = ErrUnknown

            Try

                ' Read again on every call, so edits to the strings file apply to the next message
                ' without a restart.
                strings = push_dir.getkeyvaluefile("push_strings.txt", "=", True, Nothing, "$")

                Dim replacements As New Dictionary(Of String, String)

                '
                ' fill template with control file values
                '
                replacements("USER") = request.sDestination
                ' Reloading the control file for each request with USER set lets its entries, such
                ' as sendurl, contain the request's destination.
                push_service._control = push_dir.getkeyvaluefile(push_service.control_file(), "=", False, replacements, "$")


                '
                ' fill template with request values
                '
                replacements = New Dictionary(Of String, String)

                replacements("USER") = request.sDestination
                replacements("PAYLOAD") = request.sMessage

                Dim msg As String = request.sPushMessage
                ' A request with a null or empty push message falls back to the MESSAGE entry of
                ' push_strings.txt. Otherwise the request text is decoded, so "Code+is+ready"
                ' reaches seURLDecode as "Code is ready".
                If msg IsNot Nothing AndAlso msg.Length > 0 Then
                    ' A "+" is turned into a space before URL-decoding.
                    msg = msg.Replace("+", " ")
                    msg = secommon.seURLDecode(msg)
                    replacements("MESSAGE") = msg
                Else
                    replacements("MESSAGE") = strings("MESSAGE")
                End If

                ' The filled text and its UTF-8 bytes are stored on the service. The HTTP services
                ' post the text, and Apple writes the bytes into its frames. Characters outside
                ' ASCII take several bytes each, and the Apple length fields count bytes, not
                ' characters.
                push_service._send = push_dir.getfile(push_service.send_file(), replacements, "$")
                push_service._send_bytes = Encoding.UTF8.GetBytes(push_service._send)

                mydebug.message("a", "push.Send() template:" & vbCrLf & push_service._send, "")

                '
                ' send out
                '
                Send = push_service.Send(request)

            Catch ex As Exception
                Send = "ERR " & ex.Message

            End Try

            mydebug.message("a", "push.Send() end: returning " & Send, "")
        End Function

        '
        ' base class for all push services
        '
        Private MustInherit Class PushServiceBase

            ''' <summary>
            ''' Base name of the three template files in the PUSH folder. For example, "apple" gives
            ''' apple_control.txt, apple_init.txt and apple_send.txt.
            ''' </summary>
            Public _template_file As String
            ''' <summary>
            ''' Key/value settings. Google and Microsoft read URLs, content type and headers from
            ''' it, and Apple reads api, certificate names, server and port.
            ''' </summary>
            Public _control As datadir.KeyValueFile
            ''' <summary>
            ''' Filled by PushClass.Init before the service Init is called, and by PushClass.Send
            ''' before the service Send.
            ''' </summary>
            Public _init As String
            Public _init_bytes As Byte()
            Public _send As String
            Public _send_bytes As Byte()
            ''' <summary>
            ''' Every service constructor shown sets this True, so PushClass.Init always reads the
            ''' init template and runs the service Init.
            ''' </summary>
            Public _bInitRequired As Boolean

            ''' <summary>
            ''' do_init and do_send read the result strings by their prefixes, so implementations
            ''' signal retry with "INIT" and a permanent failure with "DROP".
            ''' </summary>
            Public MustOverride Function Init() As String
            Public MustOverride Function Send(request As GatewayConfig.Request) As String
            Public MustOverride Sub Stopped()

            Public Function control_file() As String
                Return _template_file & "_control.txt"
            End Function
            Public Function init_file() As String
                Return _template_file & "_init.txt"
            End Function
            Public Function send_file() As String
                Return _template_file & "_send.txt"
            End Function

            ''' <summary>
            ''' Prefixes log lines with "push:" and the template name, for example "push:apple:Init:
            ''' begin". The template name is left out while it is empty.
            ''' </summary>
            Protected Sub debug(msg As String)
                If _template_file IsNot Nothing AndAlso _template_file.Length > 0 Then
                    msg = "push:" & _template_file & ":" & msg

                Else
                    msg = "push:" & msg

                End If

                mydebug.message(msg)
            End Sub
        End Class

        '
        ' base class for http based push services (google/gcm, microsoft/mns)
        '
        Private MustInherit Class PushServiceHttp
            Inherits PushServiceBase

            ''' <summary>
            ''' Assigned by each subclass constructor from PushClass.httpsettings. Common copies the
            ''' proxy and request options from it on every call.
            ''' </summary>
            Protected _httpsettings As web.httpsettings

            ''' <summary>
            ''' Receives the HTTP status text, the body, the response headers and a flag saying
            ''' whether this was the init call, and maps them to a result string. An exception
            ''' thrown here is caught in Common, which then returns "ERR Unknown".
            ''' </summary>
            Public MustOverride Function CheckResponse(status As String, response As String, headers As Hashtable, bInit As Boolean) As String

            ' common send code
            Private Function Common(body As String, bInit As Boolean) As String
                debug("Http:Common: begin")

                Dim rc As String = ErrUnknown
                Dim w As New web

                w.sGetPost = "POST"

                '
                ' choose init/send url
                '
                w.sURL = ""

                ' URL choice example: a control file with only "url" posts both init and send to
                ' that address. With "sendurl" present, sends go there, and init still falls back
                ' to "url" when "initurl" is absent.
                If bInit Then
                    If _control.ContainsKey("initurl") Then
                        debug("Http:Common: Init: found initurl:" + _control("initurl"))
                        w.sURL = _control("initurl")
                    Else
                        debug("Http:Common: Init: initurl not found")
                    End If
                Else
                    If _control.ContainsKey("sendurl") Then
                        debug("Http:Common: Send: found sendurl:" + _control("sendurl"))
                        w.sURL = _control("sendurl")
                    Else
                        debug("Http:Common: Send: sendurl not found")
                    End If
                End If

                '
                ' if init url not specified use general url (used by google/gcm only)
                '
                If w.sURL.Length = 0 And _control.ContainsKey("url") Then
                    debug("Http:Common: using url:" + _control("url"))
                    w.sURL = _control("url")
                End If

                '
                ' specify body
                '
                w.sData = body

                '
                ' specify content type
                '
                w.sContentType = _control("contenttype")
                ' This value is overwritten from httpsettings further down, before the request is
                ' sent.
                w.bHttpWebRequest_bKeepAlive = False


                '
                ' specify headers
                '
                Dim headers As ArrayList
                ' The code accepts a "header" value either as a single String or as an ArrayList
                ' of strings. Each entry becomes one request header.
                If _control.ContainsKey("header") Then
                    If TypeOf _control("header") Is String Then
                        debug("Http:Common: one header")

                        headers = New ArrayList
                        headers.Add(_control("header"))
                    Else
                        debug("Http:Common: multiple headers")

                        headers = CType(_control("header"), ArrayList)
                    End If
                Else
                    debug("Http:Common: no headers")

                    headers = New ArrayList
                End If

                For Each header As String In headers
                    ' Splits at the first colon only, so header values may themselves contain
                    ' colons. For example, "Authorization: key=a:b" gives the name "Authorization"
                    ' and the value " key=a:b", with its leading space kept. An entry without a
                    ' colon has no second element, and the indexing throws.
                    Dim s() As String = header.Split(":".ToCharArray(), 2)
                    w.AdditionalHeaders.Add(s(0), s(1))
                Next

                ' do_init routes verbose output to configtestlog.
                verbose.Invoke("URL:" & w.sURL)
                verbose.Invoke("Post:" & vbCrLf & body & vbCrLf)

                '
                ' proxy
                '
                w.sProxy = _httpsettings.sProxy
                w.sProxyUserID = _httpsettings.sProxyUserID
                w.sProxyPassword = _httpsettings.sProxyPassword

                w.bHttpWebRequest_bKeepAlive = _httpsettings.bHttpWebRequest_bKeepAlive
                w.bHttpWebRequest_bExpect100Continue = _httpsettings.bHttpWebRequest_bExpect100Continue
                w.bHttpWebRequest_bUnsafeHeaderParsing = _httpsettings.bHttpWebRequest_bUnsafeHeaderParsing


                '
                ' send
                '
                Dim response As String = w.send(Nothing)
                debug("Http:Common: status:" + w.sStatus)
                debug("Http:Common: response data:" + response)

                verbose.Invoke("HTTP response code:" & w.sStatus)
                verbose.Invoke("HTTP response:" & vbCrLf & response & vbCrLf)

                Try
                    ' The status is passed as text. Each service compares it against its own
                    ' expected value; Google, for example, expects "OK".
                    rc = CheckResponse(w.sStatus, response, w.ResponseHeaders, bInit)
                Catch ex As Exception
                    debug("Http:Common: CheckResponse exception:" + ex.Message)
                End Try
                debug("Http:Common: end: returning :" + rc)
                Return rc
            End Function

            ' implementations for http services
            Public Overrides Function Init() As String
                ' Init posts the init template as loaded, with no replacements.
                Return Common(_init, True)
            End Function

            Public Overrides Function Send(request As GatewayConfig.Request) As String
                ' The request argument is not used here. Everything specific to the request was
                ' already merged into _send by PushClass.Send.
                Return Common(_send, False)
            End Function

            Public Overrides Sub Stopped()

            End Sub
        End Class


        ''' <summary>
        ''' Input to the HTTP/2 client: the full URL, header name/value pairs and the body bytes.
        ''' </summary>
        Private Class Apple_HTTP2_Request
            Public url As String
            Public headers As New Dictionary(Of String, String)
            Public content As Byte()

        End Class

        ''' <summary>
        ''' Status code and body text, read back from the client after each send.
        ''' </summary>
        Private Class Apple_HTTP2_Response
            Public status_code As Integer
            Public content As String

        End Class

        ''' <summary>
        ''' Small client contract that keeps ApplePushService independent of the reflected type.
        ''' SetClientCertificate must come before Init, because Init hands the stored path to the
        ''' library.
        ''' </summary>
        Private MustInherit Class Apple_HTTP2_BaseClient
            Protected _certificate_file As String = ""

            Friend MustOverride Function Init() As String
            Friend MustOverride Function [Send](request As Apple_HTTP2_Request) As Apple_HTTP2_Response

            Friend Sub SetClientCertificate(certificate_file As String)
                _certificate_file = certificate_file
            End Sub
        End Class

        ''' <summary>
        ''' Wraps a type from WindowsWebHttpClientWrapper.dll. The DLL is loaded at run time and
        ''' called only through reflection, so this project needs no compile-time reference to it.
        ''' </summary>
        Private Class Apple_HTTP2_WindowsWebHttpClient
            Inherits Apple_HTTP2_BaseClient

            Private assembly As Reflection.Assembly
            Private http2 As Object
            Private http2_type As Type
            Private http2_SetDebugFile As Reflection.MethodInfo
            Private http2_SetClientCertificate As Reflection.MethodInfo
            Private http2_Init As Reflection.MethodInfo
            Private http2_Send As Reflection.MethodInfo
            Private http2_GetResponseStatusCode As Reflection.MethodInfo
            Private http2_GetResponseBody As Reflection.MethodInfo

            Private methods As New Dictionary(Of String, Reflection.MethodInfo)

            ''' <summary>
            ''' Picks the DLL folder from the process name: "admin" uses ADMIN and "websms_gateway"
            ''' uses WebSMSgateway. Any other process returns early with http2 left Nothing, and
            ''' Init then reports a failure. Load errors here are not caught and propagate into
            ''' ApplePushService.Init.
            ''' </summary>
            Public Sub New()
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.New: begin", "")

                Dim processname As String = Process.GetCurrentProcess().ProcessName.ToLower()
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.Process: " & processname, "")

                Dim folder As String = ""

                Select Case processname
                    Case "admin"
                        folder = "ADMIN"

                    Case "websms_gateway"
                        folder = "WebSMSgateway"

                    Case Else
                        Return

                End Select

                Dim filename As String = AppEnvironment.sInstallDirFromEnv & folder & "\WindowsWebHttpClientWrapper.dll"
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.New: Loading dll " & filename & "...", "")

                assembly = Reflection.Assembly.LoadFrom(filename)

                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.New: Loaded: " & assembly.FullName, "")

                http2_type = assembly.GetType("WindowsWebHttpClientWrapper.WindowsWebHttpClientWrapper")
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.New: Type: " & http2_type.FullName, "")

                http2 = Activator.CreateInstance(http2_type)

                ' Only methods actually found on the type are cached. A missing name is skipped
                ' here, and InvokeMethod throws KeyNotFoundException when that name is first
                ' requested.
                For Each methodname As String In New String() {"SetDebugFile", "SetClientCertificate", "Init", "Send", "GetResponseStatusCode", "GetResponseBody"}
                    Dim method As Reflection.MethodInfo = http2_type.GetMethod(methodname)
                    If method IsNot Nothing Then
                        mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.New: method: " & method.Name, "")

                        methods(methodname) = method
                    End If
                Next

                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.New: end", "")
            End Sub

            ''' <summary>
            ''' Looks up the cached MethodInfo and calls it on the single wrapper instance.
            ''' Exceptions thrown inside the target arrive wrapped in a TargetInvocationException.
            ''' </summary>
            Private Function InvokeMethod(methodname As String, Optional parameters As Object() = Nothing) As Object
                Dim method As Reflection.MethodInfo = methods(methodname)
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.InvokeMethod: Calling method: " & method.Name & "...", "")

                Return method.Invoke(http2, parameters)
            End Function

            ''' <summary>
            ''' Order matters here: the debug file and the client certificate are set on the wrapper
            ''' before its own Init runs. ApplePushService treats any return other than "OK" as a
            ''' failure and throws it.
            ''' </summary>
            Friend Overrides Function Init() As String

                If http2 Is Nothing Then
                    mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.Failed to create instance", "")

                    Return "Failed to create WindowsWebHttpClientWrapper instance"
                End If

                ' A debug file is passed to the wrapper only while debugging is switched on, so
                ' its own logging follows the same switch.
                If mydebug.bDebug Then InvokeMethod("SetDebugFile", New Object() {mydebug.sDebugFile})

                InvokeMethod("SetClientCertificate", New Object() {_certificate_file})

                Dim rc As String = InvokeMethod("Init")
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.Init returned: " & rc, "")

                Return rc

            End Function

            ''' <summary>
            ''' Each send takes three calls: Send, then the status code and then the body, read back
            ''' separately. The wrapper therefore has to hold the last response until the next Send.
            ''' The wrapper's own Send return value is only logged.
            ''' </summary>
            Friend Overrides Function Send(request As Apple_HTTP2_Request) As Apple_HTTP2_Response
                Dim response As New Apple_HTTP2_Response

                Dim rc As String = InvokeMethod("Send", New Object() {request.url, request.headers, request.content})
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.Send returned: " & rc, "")

                response.status_code = InvokeMethod("GetResponseStatusCode")
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.GetResponseStatusCode returned: " & response.status_code.ToString(), "")

                response.content = InvokeMethod("GetResponseBody")
                mydebug.message("a", "push.Apple.Apple_HTTP2_WindowsWebHttpClient.GetResponseBody returned: " & response.content, "")

                Return response
            End Function
        End Class

        '#########################################################################
        ' apple push service
        '#########################################################################
        Private Class ApplePushService
            Inherits PushServiceBase
            Implements IDisposable

            ''' <summary>
            ''' One of "legacy", "binary" or "http2", resolved once in Init from the control file or
            ''' the OS check. Send uses it to choose the framing.
            ''' </summary>
            Private _api As String
            Private Const _api_default As String = "auto"
            Private _certificate_folder_path As String
            Private _tcpclient As System.Net.Sockets.TcpClient
            Private _sslstream As System.Net.Security.SslStream
            Private _certificate As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
            ''' <summary>
            ''' Shared by all Apple instances. Guards ReadBuffer between ReadThread and Send.
            ''' </summary>
            Private Shared ReadBufferLock As New Object
            ''' <summary>
            ''' Holds one of three states. Nothing means no response yet, an empty array means
            ''' ReadThread saw the connection close, and anything else holds the latest bytes read.
            ''' </summary>
            Private ReadBuffer As Byte() = Nothing
            Private http2 As Apple_HTTP2_BaseClient
            Private http2_url As String

            ''' <summary>
            ''' Only the template name and the init flag are set here. Connections are opened by
            ''' Init.
            ''' </summary>
            Public Sub New()
                _template_file = "apple"
                _tcpclient = Nothing
                _sslstream = Nothing
                _bInitRequired = True
            End Sub

            ''' <summary>
            ''' Closes the socket and then the stream, each inside its own Try, so a failure on one
            ''' still lets the other be attempted. PushClass.Init calls this before replacing the
            ''' service. The HTTP/2 client is left untouched.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                debug("Dispose: begin")

                Try
                    If _tcpclient IsNot Nothing Then
                        debug("Dispose: closing tcpclient...")

                        _tcpclient.GetStream().Close()
                        _tcpclient.Close()
                    End If
                Catch ex As Exception
                    debug("Dispose: ex " & ex.Message)
                End Try

                Try
                    If _sslstream IsNot Nothing Then
                        debug("Dispose: disposing sslstream...")

                        _sslstream.Dispose()
                    End If
                Catch ex As Exception
                    debug("Dispose: ex " & ex.Message)
                End Try

                debug("Dispose: end")
            End Sub

            ''' <summary>
            ''' Runs on a background thread, one per binary or legacy connection. It blocks on the
            ''' TLS stream and publishes each chunk it reads to ReadBuffer for Send. It ends when a
            ''' read returns 0 or throws. Before ending, it marks the buffer empty and clears the
            ''' client and the stream, so the next Send returns "INIT". Each chunk replaces
            ''' ReadBuffer rather than appending to it.
            ''' </summary>
            Private Sub ReadThread()
                debug("Apple: ReadThread: begin")

                Dim buffer(1024) As Byte
                Dim nread = 0
                '
                ' the timeout may interfere with the reading logic
                '
                _sslstream.ReadTimeout = Timeout.Infinite

                Do
                    Try
                        debug("Apple: ReadThread: blocking read...")

                        nread = _sslstream.Read(buffer, 0, buffer.Length)
                        debug("Apple: ReadThread: read returned:" + nread.ToString())

                    Catch ex As Exception
                        debug("Apple: ReadThread: ex:" & ex.Message)

                        ' An exception is treated as a zero-byte read, so both kinds of failure go
                        ' through the same close handling.
                        nread = 0
                    End Try

                    If nread = 0 Then
                        '
                        ' 0 usually means the socket was closed.
                        '
                        debug("Apple: ReadThread: connection closed")

                        ' The lock makes the empty buffer and the cleared fields appear to Send
                        ' together.
                        SyncLock ReadBufferLock
                            debug("Apple: ReadThread: setting read buffer to empty")

                            ' set read buffer to empty to force Send() to reconnect
                            ReadBuffer = New Byte() {}

                            Try
                                ' Errors while closing are ignored, because the connection is
                                ' being abandoned either way.
                                _tcpclient.Close()
                            Catch ex3 As Exception

                            End Try

                            _tcpclient = Nothing
                            _sslstream = Nothing
                        End SyncLock

                        Exit Do
                    End If

                    '
                    ' save response for Send() to examine
                    '
                    debug("Apple: ReadThread: setting read buffer...")

                    SyncLock ReadBufferLock
                        ' Sized exactly to the bytes read. A 6-byte error response, for example,
                        ' gives a 6-element buffer, which Send matches on length 6.
                        ReadBuffer = New Byte(nread - 1) {}
                        Array.Copy(buffer, 0, ReadBuffer, 0, nread)
                    End SyncLock

                    ' One-second pause between reads; data arriving meanwhile stays in the stream
                    ' for the next read.
                    System.Threading.Thread.Sleep(1000)
                Loop

                debug("Apple: ReadThread: end")
            End Sub

            ''' <summary>
            ''' Resolves the api, loads the PKCS#12 certificate, and then either opens the TLS
            ''' socket with its reader thread or sets up the HTTP/2 client. Failures throw, and
            ''' PushClass.Init turns them into "ERR " plus the message. On success it returns
            ''' "OK|binary", "OK|legacy" or "OK|http2".
            ''' </summary>
            Public Overrides Function Init() As String
                debug("Init: begin")

                Init = ErrUnknown

                '
                ' api
                '
                _api = _api_default
                ' "legacy" can only come from the control file. The automatic choice is between
                ' http2 and binary.
                If _control.ContainsKey("api") Then
                    _api = CStr(_control("api"))
                End If
                If _api = _api_default Then
                    '
                    ' check os to see if 2016, if it is use http2 api , else use binary
                    '
                    Try
                        debug("Init: api auto, checking OS...")

                        Dim ostype As String = String.Empty
                        ' Takes the Caption of the first OS object returned. A caption containing
                        ' "2016" selects http2. Any WMI failure falls back to binary.
                        Dim osquery As New ManagementObjectSearcher("SELECT Caption FROM Win32_OperatingSystem")
                        For Each os As ManagementObject In osquery.Get()
                            ostype = os("Caption").ToString()
                            Exit For
                        Next
                        mydebug.message("a", "push.Apple.Init: OS: " & ostype, "")

                        If ostype.Contains("2016") Then
                            debug("Init: 2016, using http2")
                            _api = "http2"

                        Else
                            debug("Init: not 2016, using binary")
                            _api = "binary"

                        End If

                    Catch ex As Exception
                        debug("Init: ex:(" & ex.Message & "), using binary")
                        _api = "binary"

                    End Try

                End If
                verbose.Invoke("api: " & _api)

                '
                ' certificate path
                '
                _certificate_folder_path = AppEnvironment.sDirData & "\PUSH"
                ' An api value other than the three known ones leaves this path ending in the
                ' folder separator. File.ReadAllBytes then fails and Init throws.
                Dim certificate_file_path = _certificate_folder_path & "\"
                Select Case _api
                    Case "legacy", "binary"
                        certificate_file_path += _control("certificate")

                    Case "http2"
                        certificate_file_path += _control("http2_certificate")

                End Select

                debug("Init: certificate path:" & certificate_file_path)
                verbose.Invoke("cert: " & certificate_file_path)

                '
                ' certificate password
                '
                Dim certificate_pass As String = ""
                ' The choice is case-insensitive on the certificate file name.
                If certificate_file_path.ToLower().Contains("sandbox") Then
                    certificate_pass = "<sandbox-certificate-password>"
                Else
                    Dim p1 = "APS"
                    Dim p = "push.Apple.Init".Substring(0, 4)
                    Dim n = 2016
                    Dim algo = "S"
                    algo += p1.Length.ToString() + p1.ToLower() + p.ToUpper() + n.ToString()
                    certificate_pass = algo
                End If

                '
                ' read file bytes
                '
                debug("Init: reading certificate...")

                Dim file_bytes As Byte() = File.ReadAllBytes(certificate_file_path)

                debug("Init: read " & file_bytes.Length.ToString() & " bytes")

                verbose.Invoke("certificate read ok")

                '
                ' create certificate
                '
                debug("Init: creating certificate...")

                ' MachineKeySet keeps the private key in the machine key store instead of a user
                ' profile. PersistKeySet keeps it after the object is released, and Exportable
                ' allows it to be exported.
                Dim certificate_flags As X509KeyStorageFlags = X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.MachineKeySet
                _certificate = New X509Certificate2(file_bytes, certificate_pass, certificate_flags)

                '
                ' create certificate collection
                '
                debug("Init: creating certificate collection...")

                ' Client certificate for mutual TLS in the binary handshake. For http2, only the
                ' file path is passed on, not this object.
                Dim certificate_list As New X509Certificate2Collection(_certificate)

                '
                ' connect client
                '
                Select Case _api
                    Case "legacy", "binary"
                        verbose.Invoke("server:" + _control("server") + " " + _control("port"))

                        debug("Init: creating tcp client...")

                        _tcpclient = New TcpClient()
                        ' Server and port come from the control file. The port must parse as an
                        ' Integer, or Init throws before any stream exists.
                        _tcpclient.Connect(_control("server"), Integer.Parse(_control("port")))
                        verbose.Invoke("tcp client created")

                        Try
                            ' Cleared before the new connection, so an empty buffer left by a
                            ' previously closed connection is not read as a closure of this one.
                            ReadBuffer = Nothing

                            debug("Init: creating ssl stream...")

                            _sslstream = New SslStream(_tcpclient.GetStream(), False)
                            ' The five-second limit applies only while the handshake runs. Reads
                            ' are then unbounded for ReadThread.
                            _sslstream.ReadTimeout = 5000

                            debug("Init: authenticating ssl stream...")

                            ' TLS 1.2 is required. The last argument turns on the certificate
                            ' revocation check.
                            _sslstream.AuthenticateAsClient(_control("server"), certificate_list, SslProtocols.Tls12, True)
                            _sslstream.ReadTimeout = Timeout.Infinite

                            verbose.Invoke("secure stream created")

                        Catch ex As Exception
                            debug("Init: error: SSL ex: " & ex.Message)
                            verbose.Invoke("error:" & ex.Message)

                            ' On handshake failure, the socket is closed and both fields are
                            ' cleared, so a later Send returns "INIT". The exception is then
                            ' rethrown to PushClass.Init.
                            _tcpclient.Close()
                            _tcpclient = Nothing
                            _sslstream = Nothing
                            Throw ex

                        End Try

                        '
                        ' start read thread
                        '
                        debug("Init: starting read thread...")

                        Dim thread As New Thread(AddressOf ReadThread)
                        ' As a background thread, it does not keep the process alive at shutdown.
                        thread.IsBackground = True
                        thread.Start()

                    Case "http2"
                        ' setup .net 4 tls 1.2 protocol since windows 2008/2012 tls 1.2 available but .net 4 not see https://support.microsoft.com/en-gb/help/3154520/support-for-tls-system-default-versions-included-in-the-net-framework
                        ' not necessary with .net 4.5+ which uses OS tls setting
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                        http2_url = "https://" + _control("http2_server") + ":" + _control("http2_port")

                        debug("Init: http2 url:" & http2_url)
                        verbose.Invoke("http2 url:" & http2_url)

                        ' A new client is created on every Init. Any failure text from the wrapper
                        ' becomes the exception message.
                        http2 = New Apple_HTTP2_WindowsWebHttpClient
                        http2.SetClientCertificate(certificate_file_path)
                        Dim rc = http2.Init()
                        If rc <> "OK" Then
                            debug("Init: error: http2 init error: " & rc)
                            verbose.Invoke("error:" & rc)

                            Throw New Exception(rc)
                        End If
                End Select

                debug("Init: end")
                Init = "OK|" & _api
            End Function

            ''' <summary>
            ''' Validates the device token, checks that a connection exists, builds a legacy or
            ''' binary frame or an HTTP/2 request, and maps the service answer to a result string.
            ''' Any exception, including a failed parse or a write to a dead stream, returns "INIT"
            ''' so the caller reconnects.
            ''' </summary>
            Public Overrides Function Send(request As GatewayConfig.Request) As String

                debug("Send: begin")

                Try
                    Dim rc As String = ErrUnknown
                    Dim ms As MemoryStream = Nothing
                    Dim fs As BinaryWriter = Nothing

                    Dim wresult = ""
                    Dim bin As Byte() = Nothing

                    '
                    ' check Destination
                    '
                    Dim user As Byte() = byteutils.HexStringToByteArray(request.sDestination.ToUpper())
                    If user Is Nothing Then
                        debug("Send: user data decode failed:" & request.sDestination)

                        Return "DROP"
                    End If

                    If user.Length <> 32 Then
                        debug("Send: user data length invalid (" & user.Length.ToString() & " bytes)")

                        Return "DROP"
                    End If

                    '
                    ' if not already initialised
                    '
                    If _api Is Nothing OrElse _api.Length = 0 Then
                        debug("Send: unexpected: Api invalid, using default:" & _api_default)

                        _api = _api_default
                    End If

                    Select Case _api
                        Case "legacy", "binary"

                            '
                            ' check ssl stream exists
                            '
                            If _sslstream Is Nothing Then
                                debug("Send: end: sslstream is nothing")

                                Return "INIT"
                            End If

                            '
                            ' check tcp client exists
                            '
                            If _tcpclient Is Nothing Then
                                debug("Send: end: tcpclient is nothing")

                                Return "INIT"
                            End If

                            '
                            ' check ssl stream is writeable
                            '
                            If Not _sslstream.CanWrite Then
                                debug("Send: end: stream not writeable")

                                Return "INIT"
                            End If

                            '
                            ' allocate a new memory stream and binary writer
                            '
                            ms = New MemoryStream
                            fs = New BinaryWriter(ms)

                        Case "http2"
                            '
                            ' check http2 exists
                            '
                            If http2 Is Nothing Then
                                debug("Send: end: httpclient null")

                                Return "INIT"
                            End If

                    End Select

                    Select Case _api
                        Case "legacy"
                            '
                            ' build notification legacy apple push message
                            '
                            debug("Send: legacy api")

                            ' Legacy frame layout: command 0, then a two-byte token length written
                            ' as 0 and 32, the token, a two-byte payload length and the payload.
                            ' For example, a 300-byte payload length is written as bytes 1 and 44,
                            ' since 300 = 1 × 256 + 44.
                            fs.Write(Convert.ToByte(0))
                            fs.Write(Convert.ToByte(0))
                            fs.Write(Convert.ToByte(user.Length))
                            fs.Write(user)
                            fs.Write(Convert.ToByte((_send_bytes.Length >> 8) And &HFF))
                            ' As in the binary frame, the payload length is written big-endian,
                            ' high byte first.
                            fs.Write(Convert.ToByte(_send_bytes.Length And &HFF))
                            fs.Write(_send_bytes)

                        Case "binary"
                            '
                            ' build push notification binary api
                            '
                            debug("Send: binary api")

                            ' Binary frame layout: command 2 and a four-byte big-endian frame
                            ' length, then five items. Each item has a one-byte id and a two-byte
                            ' length; id 1 is the token, 2 the payload, 3 the identifier, 4 the
                            ' expiry and 5 the priority.
                            fs.Write(Convert.ToByte(2))

                            ' Each of the five items has a three-byte header, giving the 15. Then
                            ' come the token, the payload, four bytes of identifier, four of
                            ' expiry and one of priority. For example, a 32-byte token with a
                            ' 100-byte payload gives 15 + 32 + 100 + 4 + 4 + 1 = 156.
                            Dim frame_length As UInt32 = 15 + user.Length + _send_bytes.Length + 4 + 4 + 1
                            debug("Send: frame length:" & frame_length.ToString())

                            fs.Write(byteutils.UInt32ToByteArray(frame_length, byteutils.ByteOrder.BigEndian))

                            fs.Write(Convert.ToByte(1))
                            fs.Write(Convert.ToByte(0))
                            fs.Write(Convert.ToByte(user.Length))
                            fs.Write(user)

                            fs.Write(Convert.ToByte(2))
                            fs.Write(Convert.ToByte((_send_bytes.Length >> 8) And &HFF))
                            ' The item length is written big-endian as a high byte plus a low
                            ' byte.
                            fs.Write(Convert.ToByte(_send_bytes.Length And &HFF))
                            fs.Write(_send_bytes)

                            fs.Write(Convert.ToByte(3))
                            fs.Write(Convert.ToByte(0))
                            fs.Write(Convert.ToByte(4))
                            ' sProcess must parse as a UInt32. If it does not, the exception makes
                            ' Send return "INIT". Apple echoes this identifier in the last four
                            ' bytes of an error response, but only the first two bytes are
                            ' examined below.
                            Dim proc As UInt32 = UInt32.Parse(request.sProcess)
                            fs.Write(byteutils.UInt32ToByteArray(proc, byteutils.ByteOrder.BigEndian))

                            fs.Write(Convert.ToByte(4))
                            fs.Write(Convert.ToByte(0))
                            fs.Write(Convert.ToByte(4))
                            ' An expiry of 0 is written as four zero bytes.
                            Dim expiry As UInt32 = 0
                            fs.Write(byteutils.UInt32ToByteArray(expiry, byteutils.ByteOrder.BigEndian))

                            fs.Write(Convert.ToByte(5))
                            fs.Write(Convert.ToByte(0))
                            fs.Write(Convert.ToByte(1))
                            ' Priority item: one data byte holding 10.
                            fs.Write(Convert.ToByte(10))

                        Case "http2"

                    End Select

                    '
                    ' write message
                    '
                    Select Case _api
                        Case "legacy", "binary"
                            ' The writer is flushed before ToArray, so every byte written reaches
                            ' the memory stream.
                            fs.Flush()
                            bin = ms.ToArray()
                            debug("Send: writing Data:   " & BitConverter.ToString(bin))
                            _sslstream.Write(bin)
                            _sslstream.Flush()

                            '
                            ' wait for response
                            '
                            System.Threading.Thread.Sleep(500)
                            debug("Send: checking for response...")

                            Try
                                ' Checks ReadBuffer ten times with no pause between checks. Each
                                ' pass clears the buffer, so a given response is handled once.
                                Dim i As Integer = 1
                                Do
                                    SyncLock ReadBufferLock
                                        If ReadBuffer IsNot Nothing Then
                                            debug("Apple: Send: response received: " & BitConverter.ToString(ReadBuffer))

                                            ' Length 0 means ReadThread saw the connection close.
                                            ' Length 6 with a first byte of 8 is an error
                                            ' response, whose second byte is the status. Any other
                                            ' length leaves wresult unchanged.
                                            Select Case ReadBuffer.Length
                                                Case 0
                                                    debug("Apple: Send: read buffer empty, socket was closed")

                                                    wresult = "INIT"

                                                Case 6
                                                    If ReadBuffer(0) = 8 Then
                                                        debug("Apple: Send: error response with status code:" & ReadBuffer(1).ToString())

                                                        ' Status 8 (invalid token) asks for the push user
                                                        ' data to be deleted. Statuses 1 to 7 drop the
                                                        ' message, and 10 or unknown statuses ask for a
                                                        ' reinit. For example, bytes 08 08 give
                                                        ' "DROP_DELETE_PUSH_USER_DATA|Invalid token [8]".
                                                        Select Case ReadBuffer(1)
                                                            Case 0
                                                                ' No errors encountered

                                                            Case 1
                                                                wresult = "DROP|Processing error"

                                                            Case 2
                                                                wresult = "DROP|Missing device token"

                                                            Case 3
                                                                wresult = "DROP|Missing topic"

                                                            Case 4
                                                                wresult = "DROP|Missing payload"

                                                            Case 5
                                                                wresult = "DROP|Invalid token size"

                                                            Case 6
                                                                wresult = "DROP|Invalid topic size"

                                                            Case 7
                                                                wresult = "DROP|Invalid payload size"

                                                            Case 8
                                                                wresult = "DROP_DELETE_PUSH_USER_DATA|Invalid token"

                                                            Case 10
                                                                wresult = "INIT|Shutdown"

                                                            Case 255
                                                                wresult = "INIT|Unknown"

                                                            Case Else
                                                                wresult = "INIT|Unknown"

                                                        End Select
                                                        wresult &= " [" & ReadBuffer(1).ToString() & "]"

                                                    Else
                                                        debug("Apple: Send: unexpected: byte[0] not 8")

                                                        wresult = "INIT"

                                                    End If

                                            End Select    ' end select readbuffer

                                        End If

                                        ReadBuffer = Nothing
                                    End SyncLock

                                    i += 1

                                    '
                                    ' end loop after 10 iterations if no response or error
                                    ' was received
                                    '
                                Loop While i <= 10

                            Catch ex2 As Exception
                                debug("Apple: binary/legacy response exception: " & ex2.GetType().ToString() & ":" & ex2.Message)

                                wresult = "INIT|" & ex2.Message
                            End Try

                            ' Any non-empty result ends Send. For INIT results, the socket is
                            ' closed first, which also makes the reader thread's read fail so that
                            ' thread ends.
                            If wresult.Length > 0 Then
                                debug("Send: Send: Error:" & wresult)

                                If wresult.StartsWith("INIT") Then
                                    debug("Send: Send: INIT, closing tcp client...")

                                    _tcpclient.Close()
                                End If

                                debug("Send: Send: end: DROP")

                                Return wresult
                            End If

                        Case "http2"
                            Dim http2_request As New Apple_HTTP2_Request
                            http2_request.url = http2_url & "/" & "3/device/" & request.sDestination
                            debug("Send: url: " & http2_request.url)
                            ' Each message gets a fresh apns-id. Expiration 0 and priority 10
                            ' repeat the values written in the binary frame, and the topic is
                            ' fixed.
                            http2_request.headers.Add("apns-id", System.Guid.NewGuid().ToString("D"))
                            http2_request.headers.Add("apns-expiration", "0")
                            http2_request.headers.Add("apns-priority", "10")
                            http2_request.headers.Add("apns-topic", "com.lorvilin.www.softtoken")
                            http2_request.content = _send_bytes

                            Dim http2_response As Apple_HTTP2_Response = http2.[Send](http2_request)
                            ' Only status 200 counts as delivered. For any other status, the body
                            ' is reduced to its reason. For example, 400 with
                            ' {"reason":"BadDeviceToken"} becomes "DROP|400:BadDeviceToken" once
                            ' the word reason, colons, braces and quotes are removed.
                            If http2_response.status_code <> 200 Then
                                Dim status = http2_response.status_code
                                Dim content = http2_response.content
                                content = content.Replace("reason", "")
                                content = content.Replace(":", "")
                                content = content.Replace("{", "")
                                content = content.Replace("}", "")
                                content = content.Replace("""", "")
                                wresult = "DROP|" & status.ToString() & ":" & content
                            End If

                            If wresult.Length > 0 Then
                                If wresult.StartsWith("INIT") Then
                                    debug("Send: INIT, closing http client...")
                                End If

                                Return wresult
                            End If

                    End Select

                    debug("Send: end: OK")
                    Send = "OK"


                Catch ex As Exception
                    debug("Send: end: exception: " & ex.Message)
                    ' Every exception inside Send becomes "INIT", so do_send may reinitialise and
                    ' retry.
                    Send = "INIT"

                End Try

            End Function

            ''' <summary>
            ''' Closes only the TCP socket and clears the field. The stream and the HTTP/2 client
            ''' are not touched here.
            ''' </summary>
            Public Overrides Sub Stopped()

                Try
                    debug("Stopped: begin")

                    If _tcpclient IsNot Nothing Then
                        _tcpclient.Close()
                        _tcpclient = Nothing
                    End If

                    debug("Stopped: end")

                Catch ex As Exception
                    debug("Stopped: ex:" & ex.Message)

                End Try
            End Sub
        End Class

        '#########################################################################
        ' google cloud messaging
        '#########################################################################
        Private Class GoogleCloudMessaging
            Inherits PushServiceHttp

            ''' <summary>
            ''' Uses the google_* templates. Its httpsettings are copied for Common.
            ''' </summary>
            Public Sub New(httpsettings As web.httpsettings)
                _template_file = "google"
                _bInitRequired = True
                _httpsettings = httpsettings
            End Sub

            ''' <summary>
            ''' A non-OK HTTP status returns the status text when called from init, or "INIT" when
            ''' called from send. Otherwise the body is scanned as comma-separated key:value pairs,
            ''' looking for the keys named in the control file.
            ''' </summary>
            Public Overrides Function CheckResponse(status As String, response As String, headers As Hashtable, bInit As Boolean) As String
                If status <> "OK" Then
                    debug("CheckResponse: http status error:" + status)

                    If bInit Then
                        ' for init
                        ' return error in http request
                        Return status
                    Else
                        ' for send
                        ' return reinit
                        Return "INIT"
                    End If
                End If


                '
                ' split response
                '
                Dim array() As String = response.Split(","c)

                Dim result As String = ""
                For Each item In array
                    ' Example: the body
                    ' {"multicast_id":5,"success":0,"results":[{"error":"NotRegistered"}]} splits
                    ' at commas. Its first item gives the key multicast_id once quotes and braces
                    ' are trimmed. An item without a colon throws on kv(1), and Common catches
                    ' that.
                    Dim kv() As String = item.Split(":".ToCharArray(), 2)

                    Dim key As String = kv(0).Trim("""{}".ToCharArray())
                    Dim value As String = kv(1)

                    debug("CheckResponse: key:  " + key)
                    debug("CheckResponse: value:" + value)

                    Select Case key
                        ' When the success key's value is 1, this returns "OK" at once and ignores
                        ' the rest of the body. CDbl throws on a value that is not a number.
                        Case DirectCast(_control("ReturnSendSuccessKey"), String)
                            If CDbl(value) = 1 Then
                                debug("CheckResponse: OK")

                                Return "OK"
                            End If

                        Case DirectCast(_control("ReturnSendResultsKey"), String)
                            ' With "results" as the results key, the value
                            ' [{"error":"NotRegistered"}] is stripped to letters, digits, colon
                            ' and underscore. That gives "error:NotRegistered", and then
                            ' "NotRegistered".
                            result = System.Text.RegularExpressions.Regex.Replace(value, "[^A-Za-z0-9:_]", "")
                            debug("CheckResponse: result:" + result)
                            result = result.Replace("error:", "")

                    End Select
                Next

                '
                ' handle google errors
                '
                Dim rc As String = ""

                ' The init call counts as successful when the extracted error equals the expected
                ' one, which is MissingRegistration unless ReturnInitOK in the control file says
                ' otherwise.
                If bInit Then
                    Dim expectedresult As String = "MissingRegistration"
                    If _control.ContainsKey("ReturnInitOK") Then
                        expectedresult = DirectCast(_control("ReturnInitOK"), String)
                        debug("CheckResponse: ReturnInitOK from control:" + expectedresult)
                    Else
                        debug("CheckResponse: ReturnInitOK using default:" + expectedresult)
                    End If

                    verbose.Invoke("Expected result:" & expectedresult)

                    If result = expectedresult Then
                        verbose.Invoke("Found")

                        Return "OK"
                    Else
                        verbose.Invoke("Not found")

                        ' The bare error text goes back to do_init. Because it does not start with
                        ' "OK", do_init logs a fatal entry.
                        Return result
                    End If
                Else
                    ' Example: NotRegistered gives "DROP_DELETE_PUSH_USER_DATA|NotRegistered". An
                    ' empty result after a success value other than 1 gives "INIT|".
                    Select Case result
                        Case "MissingRegistration", "InvalidRegistration", "NotRegistered"
                            '
                            ' invalid/not registered push users should be deleted
                            '
                            rc = "DROP_DELETE_PUSH_USER_DATA"

                        Case "InvalidPackageName", "MismatchSenderId", "MessageTooBig", "InvalidDataKey", "InvalidTtl"
                            '
                            ' code errors should drop message
                            '
                            rc = "DROP"

                        Case "Unavailable", "InternalServerError", "DeviceMessageRateExceeded", "TopicsMessageRateExceeded"
                            '
                            ' reinit google push connexion
                            '
                            rc = "INIT"

                        Case Else
                            rc = "INIT"

                    End Select

                    Return rc + "|" + result
                End If

            End Function
        End Class

        '#########################################################################
        ' google/firebase legacy push service
        '#########################################################################
        Private Class FirebaseLegacy
            Inherits GoogleCloudMessaging

            ''' <summary>
            ''' Keeps Google's response handling but reads the firebase_* templates instead.
            ''' </summary>
            Public Sub New(httpsettings As web.httpsettings)
                MyBase.New(httpsettings)
                _template_file = "firebase"
            End Sub
        End Class

        '#########################################################################
        ' microsoft push notification service
        '#########################################################################
        Private Class MicrosoftPushNotificationService
            Inherits PushServiceHttp

            ''' <summary>
            ''' Uses the microsoft_* templates. Its httpsettings are copied for Common.
            ''' </summary>
            Public Sub New(httpsettings As web.httpsettings)
                _template_file = "microsoft"
                _bInitRequired = True
                _httpsettings = httpsettings
            End Sub

            ''' <summary>
            ''' The init call passes when the status equals 0 and the body contains "(400)";
            ''' otherwise the status is returned. A send starts at "OK". Any X-NotificationStatus
            ''' other than "Received" sets "DROP". An "Expired" X-SubscriptionStatus then overrides
            ''' that with "DROP_DELETE_PUSH_USER_DATA", and a failure while reading either header
            ''' sets "DROP".
            ''' </summary>
            Public Overrides Function CheckResponse(status As String, response As String, headers As Hashtable, bInit As Boolean) As String

                debug("CheckResponse: begin")

                Dim rc As String = "UNKNOWN"

                Dim value As String = ""

                If bInit Then
                    '
                    ' there is no init for microsoft push but
                    ' it is called to check connectivity:
                    ' an invalid message answered with (400)
                    ' means the connexion is ok
                    '
                    If status = 0 AndAlso response.Contains("(400)") Then
                        rc = "OK"

                    Else
                        rc = status

                    End If

                Else
                    '
                    ' for microsoft response is mostly in headers
                    '
                    rc = "OK"

                    '
                    ' http://msdn.microsoft.com/en-US/library/windows/apps/hh868245.aspx
                    '
                    ' X-NotificationStatus
                    '
                    Try
                        debug("CheckResponse: checking X-NotificationStatus...")

                        ' A missing header reads back as Nothing from the Hashtable. Nothing
                        ' compares unequal to "Received", so the message is dropped.
                        value = headers("X-NotificationStatus")

                        debug("CheckResponse: value: " & value)

                        If (value <> "Received") Then
                            ' should be "Dropped" or "QueueFull"

                            rc = "DROP"

                        End If

                    Catch ex As Exception
                        debug("CheckResponse: X-NotificationStatus ex:" + ex.Message)

                        rc = "DROP"

                    End Try

                    '
                    ' check X-SubscriptionStatus
                    '
                    Try
                        debug("CheckResponse: checking X-SubscriptionStatus...")

                        ' Checked after the notification status, so an expired subscription wins
                        ' even when the notification was received.
                        value = headers("X-SubscriptionStatus")
                        debug("CheckResponse: value: " & value)

                        If value = "Expired" Then
                            '
                            ' X-SubscriptionStatus
                            ' Active
                            ' Expired
                            '
                            rc = "DROP_DELETE_PUSH_USER_DATA"

                        End If

                    Catch ex As Exception
                        debug("CheckResponse: X-SubscriptionStatus ex:" + ex.Message)

                        rc = "DROP"

                    End Try

                End If

                debug("CheckResponse: end: returning:" + rc)
                Return rc
            End Function
        End Class

    End Class


    ''' <summary>
    ''' Created in do_init. do_send calls it directly.
    ''' </summary>
    Private push As PushClass

    ''' <summary>
    ''' Adds this handler's description to each line, for example "&lt;PUSH:desc&gt;do_init: begin",
    ''' before the base debug call.
    ''' </summary>
    Protected Sub debug(ByVal s As String)
        MyBase.debug("<PUSH:" & desc & ">" & s)
    End Sub

    '
    ' read config file settings
    '
    Protected Overrides Function do_readsetting(key As String, value As String) As Boolean
        ' No setting keys are handled here. The function returns False for every key.
        Return False
    End Function

    ' Write config file settings for this handler.
    Protected Overrides Function do_writeconfig(ByRef buffer As String, prefix As String) As Boolean
        ' Nothing is added to the config buffer.
        Return False
    End Function

    ''' <summary>
    ''' Rejects requests that are not pushes. Handlers for iOS, Android or WindowsPhone accept only
    ''' pushes for their own phone type. A handler with any other phone_type accepts every push
    ''' request.
    ''' </summary>
    Protected Overrides Function do_test(request As GatewayConfig.Request) As Boolean
        ' return true if this is a push request
        ' for push phone types only
        If Not request.bPush Then
            debug("test: NO (Reason: It's not a push)")

            Return False
        End If


        ' check this handler is for this phone type
        If phone_type = softtoken.PhoneType.iOS AndAlso request.push_phone_type <> softtoken.PhoneType.iOS Then
            debug("test: NO (Reason: It's not an apple push)")

            Return False
        End If

        If phone_type = softtoken.PhoneType.Android Then
            If request.push_phone_type <> softtoken.PhoneType.Android Then
                debug("test: NO (Reason: It's not a google push)")

                Return False
            End If
        End If

        If phone_type = softtoken.PhoneType.WindowsPhone Then
            If request.push_phone_type <> softtoken.PhoneType.WindowsPhone Then
                debug("test: NO (Reason: It's not a microsoft push)")
                Return False
            End If
        End If

        debug("do_test: YES")
        Return True
    End Function

    ''' <summary>
    ''' Sets the shared PushClass hooks before creating the object, then runs Init. A result that
    ''' does not start with "OK" is written as a fatal audit entry but still returned. Through On
    ''' Error, a failing statement is logged and execution resumes at the next statement.
    ''' </summary>
    Protected Overrides Function do_init() As String
        On Error GoTo ErrHandler

        debug("do_init: begin")

        debug("do_init: creating push object for phone type:" & phone_type.ToString())

        PushClass.mydebug = GatewayConfig.mydebug
        PushClass.secommon = GatewayConfig.mysecommon
        ' Sends verbose service output to configtestlog.
        PushClass.verbose = AddressOf configtestlog
        push = New PushClass

        push.httpsettings = httpsettings
        push.phone_type = Me.phone_type

        '
        ' initialise
        '
        debug("do_init: calling push Init()...")
        Dim result As String = push.Init()
        debug("do_init: push Init() returned:" + result)

        ' "OK|binary" and "OK|http2" pass this check, because only the prefix is tested.
        If Not result.StartsWith("OK") Then
            writelog(AuditLog.MessageType.Fatal, "System", "Initialization failed: " & result, True)
        End If

        Return result

ErrHandler:
        If Err.Number Then
            debug("do_init: ERROR " & Err.Description & Err.Number)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Forwards the request to PushClass.Send. An "INIT" result is handled here only under the
    ''' sequential threading model; any other result is returned unchanged.
    ''' </summary>
    Protected Overrides Function do_send(request As GatewayConfig.Request) As String
        On Error GoTo ErrHandler

        debug("do_send: begin")

        debug("do_send: calling push Send()...")
        Dim result As String = push.Send(request)
        debug("do_send: push Send() returned:" + result)

        ' Under the sequential threading model, waits one second, reinitialises and retries the
        ' request once. For example, an Apple socket closed by the server gives "INIT", Init
        ' reconnects, and Send runs again. Under other threading models, "INIT" is returned to the
        ' caller.
        If result.StartsWith("INIT") AndAlso ThreadingModel = HandlerThreadingModel.SEQUENTIAL Then
            debug("do_send: Attempting immediate reinit...")
            ' Wait.
            System.Threading.Thread.Sleep(1000)

            Dim reinit_result As String = push.Init()
            If reinit_result.StartsWith("OK") Then
                debug("do_send: reinit OK, calling push Send()...")

                result = push.Send(request)
                debug("do_send: push Send() returned:" + result)
            Else
                debug("do_send: reinit failed:" + reinit_result)
            End If
        End If

        Return result

ErrHandler:
        If Err.Number Then
            debug("do_send: ERROR " & Err.Description & Err.Number)
            Resume Next
        End If
    End Function

    Protected Overrides Sub do_cleanup()

    End Sub

    Protected Overrides Sub on_enabled()

    End Sub

    Protected Overrides Sub on_disabled()

    End Sub

End Class
