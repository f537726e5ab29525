' Handles the admin requests that change the gateway configuration: proxy settings, the order of
' SMS and voice gateways, adding or editing one gateway, testing a gateway, and deleting selected
' gateways. Each handler reads its inputs from the shared nvQuery collection and initialises
' dratavan.Services with a fresh mydebug. It then loads Gateway.ini through a new gatewayadmin,
' changes its proxy fields or handler lists, and writes the file back with WriteGatewayIni. Most
' handlers finish by redirecting to the admin gateways or wizard page through send_data, carrying
' sCookieNonce, with the outcome left in the shared sMessage; TestGateway instead answers with
' JSON through send_ajax_data. CreateSMSGatewayFromParams and CreateVoiceGatewayFromParams turn
' form fields into Handler objects for both the update and the test paths, reporting validation
' failures through a ByRef flag and sMessage.
Imports adminAPI
Partial Module Main

    ''' <summary>
    ''' Validates the proxy form and, only when every check passes, stores both proxy addresses, the
    ''' user ID and the encrypted password in Gateway.ini; a redirect to the gateways page follows
    ''' either way. For example, proxyaddress1 "proxy.local" with proxyport1 "80a" fails the numeric
    ''' check, so nothing is written and the page shows the numeric-port message.
    ''' </summary>
    Private Sub goGatewayProxyUpdate()
        ' Any runtime error jumps to eh, which logs it and resumes at the statement after the
        ' failing one, so a failing step does not stop the remaining steps or the redirect.
        On Error GoTo eh
        mydebug.message("a", "goGatewayProxyUpdate.Started", "")
        Dim bErrors As Boolean = False

        ' A new mydebug is attached and the services are initialised before gatewayadmin is
        ' created and the ini is read, the same order every handler here uses before loading the
        ' configuration.
        dratavan.Services.mydebug = New mydebug
        dratavan.Services.init()
        Dim GatewayAdmin As New gatewayadmin
        Handler.bConfig = True
        ' Loads the current configuration first, because this handler only replaces the proxy
        ' fields before writing the whole file back.
        GatewayAdmin.ReadGatewayIni()
        'parameters
        'proxyaddress1 - IP/URL and port for proxy 1
        'proxyaddress2 - IP/URL and port for proxy 2
        'proxyport1 - port for proxy 1 if address 1
        'proxyport2 - port for proxy 2 if address 2
        'proxyuserid
        'proxypassword

        Dim sProxyAddress1 As String = ""
        ' Every value defaults to an empty string, so a parameter that is missing or blank in the
        ' query counts as not supplied; an empty address later clears that proxy.
        Dim sProxyAddress2 As String = ""
        Dim sProxyPort1 As String = ""
        Dim sProxyPort2 As String = ""
        Dim sProxyUserID As String = ""
        Dim sProxyPassword As String = ""

        'check for Proxy Server
        If Not IsNullOrBlank(nvQuery, "proxyaddress1") Then
            sProxyAddress1 = nvQuery("proxyaddress1")
        End If

        If Not IsNullOrBlank(nvQuery, "proxyaddress2") Then
            sProxyAddress2 = nvQuery("proxyaddress2")
        End If

        If Not IsNullOrBlank(nvQuery, "proxyport1") Then
            sProxyPort1 = nvQuery("proxyport1")
        End If

        ' A port is required only when its address was given; a port sent without an address is
        ' read but never used.
        If Not String.IsNullOrWhiteSpace(sProxyAddress1) Then
            If String.IsNullOrWhiteSpace(sProxyPort1) Then
                'error need a port
                sMessage = "Error: Please enter a port for Proxy Server 1"
                bErrors = True
            ElseIf Not Integer.TryParse(sProxyPort1, Nothing) Then
                sMessage = "Error: Please enter a numeric port for Proxy Server 1"
                bErrors = True
            End If
        End If

        ' Proxy 2 follows the same rules as proxy 1: its port must be present and numeric whenever
        ' its address is given.
        If Not IsNullOrBlank(nvQuery, "proxyport2") Then
            sProxyPort2 = nvQuery("proxyport2")
        End If

        If Not String.IsNullOrWhiteSpace(sProxyAddress2) Then
            If String.IsNullOrWhiteSpace(sProxyPort2) Then
                'error need a port
                sMessage = "Error: Please enter a port for Proxy Server 2"
                bErrors = True
            ElseIf Not Integer.TryParse(sProxyPort2, Nothing) Then
                sMessage = "Error: Please enter a numeric port for Proxy Server 2"
                bErrors = True
            End If
        End If

        ' A user ID requires a password, but a password without a user ID is accepted as it is.
        If Not IsNullOrBlank(nvQuery, "proxyuserid") Then
            sProxyUserID = nvQuery("proxyuserid")
        End If
        If Not IsNullOrBlank(nvQuery, "proxypassword") Then
            sProxyPassword = nvQuery("proxypassword")
        End If

        If Not String.IsNullOrWhiteSpace(sProxyUserID) Then
            If String.IsNullOrWhiteSpace(sProxyPassword) Then
                'error need a password
                sMessage = "Error: Please enter a password"
                bErrors = True
            End If
        End If

        ' Each failing check overwrites sMessage, so only the last failure is shown; with proxy 1
        ' missing its port and a user ID missing its password, the page shows "Please enter a
        ' password" and nothing is saved.
        If bErrors = False Then

            'create formatted urls for the proxy servers
            If Not String.IsNullOrWhiteSpace(sProxyAddress1) Then
                GatewayAdmin.Proxy1 = secommon.MakeFormattedURLFromURLandPort(sProxyAddress1, CInt(sProxyPort1)).Replace("http://", "").Replace("https://", "").TrimEnd("/")
            Else
                ' An empty address clears the stored proxy, which is how a proxy is removed.
                GatewayAdmin.Proxy1 = ""
            End If
            If Not String.IsNullOrWhiteSpace(sProxyAddress2) Then
                GatewayAdmin.Proxy2 = secommon.MakeFormattedURLFromURLandPort(sProxyAddress2, CInt(sProxyPort2)).Replace("http://", "").Replace("https://", "").TrimEnd("/")
            Else
                GatewayAdmin.Proxy2 = ""
            End If

            ' The user ID is stored as entered, while the password goes through Handler.encrypt;
            ' an empty password is passed to encrypt too, so the stored field is always the output
            ' of encrypt.
            GatewayAdmin.proxyUserID = sProxyUserID
            'encrypt the proxy password
            GatewayAdmin.proxyPassword = Handler.encrypt(sProxyPassword, Nothing)

            'write the Gateway.ini
            GatewayAdmin.WriteGatewayIni()
            ' Reached only when the checks passed; this message replaces any earlier value of
            ' sMessage.
            sMessage = "OK, gateway proxy servers updated"
        End If


        'redirect
        Dim sLoc As String = sAdminURL & "?action=gateways&senonce=" & sCookieNonce

        ' The redirect goes out whether or not the ini was written, and the nonce from the cookie
        ' is passed back to the gateways page.
        mydebug.message("a", "goGatewayUpdate.sending " & sLoc & " as redirect location", "")
        send_data("", sLoc)
        Exit Sub
eh:
        ' Only a non-zero error number is logged; Resume Next then continues after the failing
        ' statement, so the later steps and the redirect still run.
        If Err.Number Then
            mydebug.message("a", "goGatewayProxyUpdate.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the SMS and voice handler lists in the order given by comma-separated guid lists,
    ''' then saves the ini. For example, with SMS handlers A, B, C and sms-order "C,A", the new list
    ''' is C, A: handlers not named are not carried into the new list, guids that match no handler
    ''' are skipped, and a guid listed twice adds the same handler twice.
    ''' </summary>
    Private Sub goGatewayReorder()
        On Error GoTo eh
        mydebug.message("a", "goGatewayReorder.Started", "")

        dratavan.Services.mydebug = New mydebug
        dratavan.Services.init()
        Dim GatewayAdmin As New gatewayadmin
        Handler.bConfig = True
        GatewayAdmin.ReadGatewayIni()
        'parameters
        'sms-order  csv list of guids in new sms order
        'voice-order  csv list of guids in new voice order

        Dim smsOrder As String = ""
        Dim voiceOrder As String = ""

        ' Decides whether the redirect returns to the wizard or to the plain gateways page.
        Dim bFromWizard As Boolean = False

        'check for list of sms ordered guids
        If Not IsNullOrBlank(nvQuery, "sms-order") Then
            smsOrder = nvQuery("sms-order")
        End If

        'check for list of voice ordered guids
        If Not IsNullOrBlank(nvQuery, "voice-order") Then
            voiceOrder = nvQuery("voice-order")
        End If

        'check for from wizard
        If nvQuery("fromwizard") IsNot Nothing Then
            ' CBool accepts text such as "True" or "False"; any other text raises an error, which
            ' eh logs before resuming.
            bFromWizard = CBool(nvQuery("fromwizard"))
        Else
            bFromWizard = False
        End If

        If Not String.IsNullOrWhiteSpace(smsOrder) Then
            'change the SMS gateway ordering
            mydebug.message("a", "goGatewayReorder.Reordering SMS", "")
            ' Splitting on a bare comma keeps any spaces, so in "A, B" the second guid is " B" and
            ' will not match any handler.
            Dim GuidSMSList As List(Of String) = smsOrder.Split(",").ToList
            Dim orderedlist As New gatewayadmin.HandlerList

            For Each guid As String In GuidSMSList
                For Each item As Handler In GatewayAdmin.HandlerListSMS
                    ' The inner loop stops at the first handler with this guid, so each listed
                    ' guid adds at most one handler.
                    If guid = item.guid Then
                        orderedlist.Add(item)
                        Exit For
                    End If

                Next

            Next
            'replace old list with new ordered list
            GatewayAdmin.HandlerListSMS = orderedlist
        End If
        ' The voice list is rebuilt by the same matching as the SMS list, independently of it.
        If Not String.IsNullOrWhiteSpace(voiceOrder) Then
            'change the Voice ordering
            mydebug.message("a", "goGatewayReorder.Reordering Voice", "")
            Dim GuidVoiceList As List(Of String) = voiceOrder.Split(",").ToList
            Dim orderedlist As New gatewayadmin.HandlerList

            For Each guid As String In GuidVoiceList
                For Each item As Handler In GatewayAdmin.HandlerListVoice
                    If guid = item.guid Then
                        orderedlist.Add(item)
                        Exit For
                    End If

                Next
            Next
            'replace old list with new ordered list
            GatewayAdmin.HandlerListVoice = orderedlist
        End If

        ' The file is written only when at least one order list was supplied; a request with
        ' neither list just redirects.
        If Not String.IsNullOrWhiteSpace(smsOrder) OrElse Not String.IsNullOrWhiteSpace(voiceOrder) Then
            'write the Gateway.ini
            mydebug.message("a", "goGatewayReorder.Writing ini file", "")
            GatewayAdmin.WriteGatewayIni()
        End If

        Dim sLoc As String = ""
        ' A request from the wizard returns to the wizard's gateways section rather than to the
        ' gateways page.
        If bFromWizard = True Then
            'redirect
            sLoc = sAdminURL & "?action=wizard&section=gateways&senonce=" & sCookieNonce
        Else
            'redirect
            sLoc = sAdminURL & "?action=gateways&senonce=" & sCookieNonce
        End If


        mydebug.message("a", "goGatewayReorder.sending " & sLoc & " as redirect location", "")
        send_data("", sLoc)
        Exit Sub
eh:
        If Err.Number Then
            mydebug.message("a", "goGatewayReorder.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Adds a new gateway or replaces an existing one with a handler built from the form, then
    ''' saves the ini and redirects with the gateway's guid. Type "s" or "v" picks the SMS or voice
    ''' list; for an edit, the entry is found by guid, its enabled state is kept, and the new
    ''' handler takes its place at the same position. When validation fails, goGateways redisplays
    ''' the form for the failing gateway and no redirect is sent.
    ''' </summary>
    Private Sub goGatewayUpdate()
        On Error GoTo eh
        mydebug.message("a", "goGatewayUpdate.Started", "")
        Dim sGatewayType As String = ""
        Dim sGateway As String = ""
        Dim bFromWizard As Boolean = False  'from wizard flag
        'check for from wizard
        If Not IsNullOrBlank(nvQuery, "fromwizard") Then
            If CBool(nvQuery("fromwizard")) Then
                bFromWizard = True
            End If
        End If
        'parameters
        'type     s for sms v for voice
        'gateway  guid of gateway to update

        'type
        If Not IsNullOrBlank(nvQuery, "type") Then
            sGatewayType = nvQuery("type")
        End If
        'gateway
        If Not IsNullOrBlank(nvQuery, "gateway") Then
            sGateway = nvQuery("gateway")
        End If

        Dim bAddgateway As Boolean
        ' Any non-empty addgateway value goes through CBool, so "True" adds and "False" edits;
        ' when the key is missing, bAddgateway stays at its default of False.
        If nvQuery("addgateway") IsNot Nothing Then
            If CBool(nvQuery("addgateway")) Then
                bAddgateway = True
            End If
        End If
        Dim Gateway As Handler
        ' An edit needs both the gateway guid and the type; an add can omit the guid, since the
        ' new gateway does not exist yet.
        If Not bAddgateway AndAlso (String.IsNullOrWhiteSpace(sGateway) OrElse String.IsNullOrWhiteSpace(sGatewayType)) Then
            sMessage = "Error: No gateway selected to update"
        Else

            mydebug.message("a", "goGatewayUpdate.Gateway = " & sGateway & " Type = " & sGatewayType, "")

            dratavan.Services.mydebug = New mydebug
            dratavan.Services.init()
            Dim GatewayAdmin As New gatewayadmin
            Handler.bConfig = True
            GatewayAdmin.ReadGatewayIni()
            ' Web SMS templates are scanned after loading the ini and before building the handler,
            ' the same order TestGateway uses.
            GatewayAdmin.ScanWebSmsTemplates()

            ' index -1 marks "not found"; enabled starts as True, which is the state a newly added
            ' gateway receives because no existing entry is looked up for an add.
            Dim index As Integer = -1
            Dim enabled As Boolean = True
            Dim guid As String = ""
            Dim bError As Boolean = False
            Gateway = Nothing
            Select Case sGatewayType.ToLower
                Case "s"
                    If Not bAddgateway Then
                        'find the right entry to Update
                        For x As Integer = 0 To GatewayAdmin.HandlerListSMS.Count - 1
                            If GatewayAdmin.HandlerListSMS(x).guid = sGateway Then
                                index = x
                                enabled = GatewayAdmin.HandlerListSMS(x).enabled
                                guid = GatewayAdmin.HandlerListSMS(x).guid
                            End If
                        Next
                        If index = -1 Then
                            sMessage = "Error: Could not find selected gateway to edit"
                            bError = True
                        End If
                    End If
                    mydebug.message("a", "goGatewayUpdate.Found gateway in handlerlistsms", "")
                    mydebug.message("a", "goGatewayUpdate.index is " & index, "")

                    'select the right gateway type to update
                    If bError = False AndAlso Not IsNullOrBlank(nvQuery, "smstype") Then
                        Gateway = CreateSMSGatewayFromParams(nvQuery, bError)
                    Else
                        If bError = True Then
                            'do nothing already have error message
                        Else
                            'error no gateway type
                            sMessage = "Error: No SMS type specified"
                        End If

                    End If
                    'now replace the old with the new
                    If Not bAddgateway Then
                        ' The new object takes the old entry's place, so the gateway's position in
                        ' the list is kept.
                        GatewayAdmin.HandlerListSMS.Item(index) = Gateway
                    Else
                        GatewayAdmin.HandlerListSMS.Add(Gateway)
                    End If

                Case "v"
                    If Not bAddgateway Then
                        'find the right entry to Update
                        For x As Integer = 0 To GatewayAdmin.HandlerListVoice.Count - 1
                            If GatewayAdmin.HandlerListVoice(x).guid = sGateway Then
                                index = x
                                enabled = GatewayAdmin.HandlerListVoice(x).enabled
                                guid = GatewayAdmin.HandlerListVoice(x).guid
                            End If
                        Next
                        If index = -1 Then
                            sMessage = "Error: Could not find selected gateway to edit"
                            bError = True
                        End If
                    End If

                    mydebug.message("a", "goGatewayUpdate.Found gateway in handlerlistvoice", "")
                    mydebug.message("a", "goGatewayUpdate.index is " & index, "")

                    ' A voice gateway needs no sub-type field because CreateVoiceGatewayFromParams
                    ' always builds the same kind of handler.
                    If bError = False Then
                        'select the right gateway type to update
                        Gateway = CreateVoiceGatewayFromParams(nvQuery, bError)
                    Else
                        If bError = True Then
                            'do nothing already have error message
                        End If
                    End If
                    'now replace the old with the new
                    If Not bAddgateway Then
                        GatewayAdmin.HandlerListVoice.Item(index) = Gateway
                    Else
                        GatewayAdmin.HandlerListVoice.Add(Gateway)
                    End If

                ' Type "p" builds nothing, and neither does an unknown type, so Gateway stays
                ' Nothing in both cases.
                Case "p"
                    'pushbullet is interactive so no configuation here
                    'This case is for future expansion

                Case Else

            End Select

            'restrict country and domain
            If Not IsNullOrBlank(nvQuery, "restrict-country") Then
                ' Restrictions are assigned only when supplied; a blank field leaves the new
                ' handler's own value rather than the old entry's.
                mydebug.message("a", "goGatewayUpdate.setting restrict-country", "")
                Gateway.countrycode = nvQuery("restrict-country")
            End If
            If Not IsNullOrBlank(nvQuery, "restrict-domain") Then
                mydebug.message("a", "goGatewayUpdate.setting restrict-domain", "")
                Gateway.domain = nvQuery("restrict-domain")
            End If

            'set enabled state -- not from request any more
            Gateway.enabled = enabled

            'if bError = True then don't write the file to disk (if no error writeGateway will be executed 
            If bError = True Or Gateway Is Nothing Then
                'set the guid of the failing gateway for display of the error message
                Gateway.guid = guid
                ' Hands the gateway built from the form to goGateways so the page can show the
                ' error against it, and exits so neither the ini write nor the redirect happens.
                goGateways(Gateway, False)
                Exit Sub
            End If

            'write the Gateway.ini

            'if adding a new gateway, give it a 'placeholder gateway id' which will be overwritten
            'during the WriteGateway process 
            If bAddgateway Then
                Gateway.guid = "temp_guid"
            End If
            ' A handler name is chosen just before the write; TestGateway makes the same call
            ' before testing.
            GatewayAdmin.ChooseHandlerName(Gateway)
            GatewayAdmin.WriteGatewayIni()

            If bAddgateway Then
                ' The message distinguishes an add from an edit for the page shown after the
                ' redirect.
                sMessage = "OK: Gateway Added"
            Else
                sMessage = "OK: Gateway Updated"
            End If
        End If

        Dim sLoc As String = ""
        ' The redirect names the gateway by the guid on the saved object when there is one,
        ' otherwise by the guid the request asked for, so the page can select it again.
        If bFromWizard = True Then
            'redirect
            sLoc = sAdminURL & "?action=wizard&section=gateways&gateway=" & If(Gateway Is Nothing, sGateway, Gateway.guid) & "&type=" & sGatewayType & "&senonce=" & sCookieNonce

            mydebug.message("a", "goGatewayUpdate.sending " & sLoc & " as redirect location", "")
            send_data("", sLoc)
            Exit Sub
        End If

        'redirect
        sLoc = sAdminURL & "?action=gateways&gateway=" & If(Gateway Is Nothing, sGateway, Gateway.guid) & "&type=" & sGatewayType & "&senonce=" & sCookieNonce

        mydebug.message("a", "goGatewayUpdate.sending " & sLoc & " as redirect location", "")
        send_data("", sLoc)



        Exit Sub
eh:
        If Err.Number Then
            mydebug.message("a", "goGatewayUpdate.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Builds an SMS handler from the form according to smstype, which is matched exactly as sent,
    ''' with no ToLower: websms, modem, mailsms and smpp. An unknown value returns Nothing without
    ''' setting bError. Validation failures set bError, which is never reset to False here, and
    ''' overwrite sMessage; the partly filled object is still returned so the caller can redisplay
    ''' it.
    ''' </summary>
    Public Function CreateSMSGatewayFromParams(nvQuery As System.Collections.Specialized.NameValueCollection, ByRef bError As Boolean) As Handler
        'create a sms Handler object (can be 1of4  type) and set base values for all types and specific values for each type
        'return the Handler object
        CreateSMSGatewayFromParams = Nothing
        Select Case nvQuery("smstype")
            Case "websms"
                'it's a web sms gateway
                Dim Gateway As Handler_Web
                mydebug.message("a", "CreateSMSGatewayFromParams.created gateway has type websms", "")
                Gateway = New Handler_Web

                ' The function result is assigned right after construction, and because it refers
                ' to the same object, every field set on Gateway afterwards is part of what is
                ' returned.
                CreateSMSGatewayFromParams = Gateway

                'gateway type
                Gateway.type = Handler.HandlerType.WEB

                'sms template file
                If Not IsNullOrBlank(nvQuery, "sms-template") Then
                    Gateway.sTemplateFile = nvQuery("sms-template")
                Else
                    sMessage = "Error: No SMS gateway specified"
                    bError = True
                End If
                'userid
                If nvQuery("userid") IsNot Nothing Then
                    mydebug.message("a", "CreateSMSGatewayFromParams.setting userid", "")
                    Gateway.sGatewayUserId = nvQuery("userid")
                End If
                'password
                If nvQuery("password") IsNot Nothing Then
                    mydebug.message("a", "CreateSMSGatewayFromParams.setting password", "")
                    Gateway.sGatewayPassword = nvQuery("password")
                    'check have both password and userid if either present
                    If Not String.IsNullOrWhiteSpace(Gateway.sGatewayPassword) Then
                        If String.IsNullOrWhiteSpace(Gateway.sGatewayUserId) Then
                            sMessage = "Error: No UserID specified"
                            bError = True
                        End If
                    Else
                        If Not String.IsNullOrWhiteSpace(Gateway.sGatewayUserId) Then
                            sMessage = "Error: No Password specified"
                            bError = True
                        Else
                            'both blank
                            CreateSMSGatewayFromParams.trial_licence = True
                        End If
                    End If
                End If
                'additional authentication
                If nvQuery("additionalauth") IsNot Nothing Then
                    mydebug.message("a", "CreateSMSGatewayFromParams.setting additionalauth", "")
                    Gateway.sGatewayAdditionalAuth = nvQuery("additionalauth")
                End If
                'use proxy
                If Not IsNullOrBlank(nvQuery, "useproxy") Then
                    mydebug.message("a", "CreateSMSGatewayFromParams.setting useproxy", "")
                    Gateway.useproxy = CBool(nvQuery("useproxy"))
                Else
                    Gateway.useproxy = False
                End If


            ' A modem handler is built whether or not connection-type is given; "serialusb"
            ' (compared in lower case) needs serialport, baudrate and flowcontrol, "tcpip" needs
            ' modem-hostname and modem-port, and any other value leaves the handler's type unset.
            Case "modem"
                Dim Gateway As Handler_Modem
                mydebug.message("a", "CreateSMSGatewayFromParams.updated gateway has type modem", "")

                'establish which modem type
                Dim sModemType As String = ""
                If Not IsNullOrBlank(nvQuery, "connection-type") Then
                    sModemType = nvQuery("connection-type")
                Else
                    'error no modem type
                    sMessage = "Error: No Connection Type specified"
                    bError = True

                End If

                Gateway = New Handler_Modem
                CreateSMSGatewayFromParams = Gateway

                'establish modem type and create
                Select Case sModemType.ToLower
                    Case "serialusb"

                        'gateway type
                        Gateway.type = Handler.HandlerType.MODEM

                        'comm port for serial/usb modem
                        If Not IsNullOrBlank(nvQuery, "serialport") Then
                            Gateway.sCommport = nvQuery("serialport")
                        Else
                            'error no port
                            sMessage = "Error: Serial Port not specified"
                            bError = True
                        End If

                        'baud rate for serial/usb modem
                        If Not IsNullOrBlank(nvQuery, "baudrate") Then
                            Gateway.sBaudrate = nvQuery("baudrate")
                        Else
                            'error no baud rate
                            sMessage = "Error: Baud Rate not specified"
                            bError = True
                        End If

                        'flow control for serial/usb modem
                        If Not IsNullOrBlank(nvQuery, "flowcontrol") Then
                            Gateway.sFlowControl = nvQuery("flowcontrol")
                        Else
                            'error no flow control
                            sMessage = "Error: Flow Control not specified"
                            bError = True

                        End If


                    Case "tcpip"
                        'gateway type
                        Gateway.type = Handler.HandlerType.MODEMIP

                        'host name for tcpip modem
                        If Not IsNullOrBlank(nvQuery, "modem-hostname") Then
                            Gateway.sModemHost = nvQuery("modem-hostname")
                        Else
                            'error no host name
                            sMessage = "Error: Modem Hostname not specified"
                            bError = True
                        End If

                        'host port for tcpip modem
                        If Not IsNullOrBlank(nvQuery, "modem-port") Then
                            ' CInt converts the port directly, so non-numeric text raises a
                            ' conversion error, which this function does not handle itself.
                            Gateway.iModemPort = CInt(nvQuery("modem-port"))
                        Else
                            'error no modem port
                            sMessage = "Error: Modem Port not specified"
                            bError = True
                        End If

                End Select

                'prefixplus from form, no value if unchecked
                If Not IsNullOrBlank(nvQuery, "prefixplus") Then
                    ' An unchecked prefixplus box sends nothing, which leaves bPlus False.
                    Gateway.bPlus = CBool(nvQuery("prefixplus"))
                Else
                    Gateway.bPlus = False
                End If

                'sendsimple from form no value if unchecked
                If Not IsNullOrBlank(nvQuery, "sendsimple") Then
                    ' The flag is inverted: a checked sendsimple box gives bPDU False, and an
                    ' unchecked box, which sends nothing, gives bPDU True.
                    Gateway.bPDU = Not CBool(nvQuery("sendsimple"))
                Else
                    Gateway.bPDU = True
                End If

                'simpin
                If nvQuery("simpin") IsNot Nothing Then
                    ' The PIN is stored whenever the field is submitted, even when it is empty.
                    Gateway.sPIN = nvQuery("simpin")
                End If

            ' An email-to-SMS handler requires an address format; the subject and body templates
            ' are optional and left unassigned when blank.
            Case "mailsms"
                Dim Gateway As Handler_Email
                Gateway = New Handler_Email
                CreateSMSGatewayFromParams = Gateway

                'gateway type
                Gateway.type = Handler.HandlerType.MAILSMS

                'set address format
                If Not IsNullOrBlank(nvQuery, "address-format") Then
                    Gateway.sAddressTemplate = nvQuery("address-format")
                Else
                    'error no address format
                    sMessage = "Error: Address Format not specified"
                    bError = True
                End If

                'set subject template
                If Not IsNullOrBlank(nvQuery, "subject-format") Then
                    Gateway.sSubjectTemplate = nvQuery("subject-format")
                End If

                'set body template
                If Not IsNullOrBlank(nvQuery, "body-format") Then
                    Gateway.sBodyTemplate = nvQuery("body-format")
                End If

            ' SMPP reuses the web handler class with type SMPP and reads smpp-prefixed fields;
            ' unlike websms, a blank user ID and password do not set trial_licence.
            Case "smpp"
                ' it's a smpp gateway
                Dim Gateway As Handler_Web
                Gateway = New Handler_Web
                CreateSMSGatewayFromParams = Gateway
                Gateway.type = Handler.HandlerType.SMPP
                If Not IsNullOrBlank(nvQuery, "smpp-template") Then
                    Gateway.sTemplateFile = nvQuery("smpp-template")
                Else
                    sMessage = "Error: No SMS gateway specified"
                    bError = True
                End If

                'smpp userid
                If nvQuery("smppuserid") IsNot Nothing Then
                    Gateway.sGatewayUserId = nvQuery("smppuserid")
                End If
                If nvQuery("smpppassword") IsNot Nothing Then
                    Gateway.sGatewayPassword = nvQuery("smpppassword")
                    'check have both password and userid if either present
                    If Not String.IsNullOrWhiteSpace(Gateway.sGatewayPassword) Then
                        If String.IsNullOrWhiteSpace(Gateway.sGatewayUserId) Then
                            sMessage = "Error: No UserID specified"
                            bError = True
                        End If
                    Else
                        If Not String.IsNullOrWhiteSpace(Gateway.sGatewayUserId) Then
                            sMessage = "Error: No Password specified"
                            bError = True
                        End If
                    End If
                End If

                If nvQuery("smppadditionalauth") IsNot Nothing Then
                    Gateway.sGatewayAdditionalAuth = nvQuery("smppadditionalauth")
                End If

                If Not IsNullOrBlank(nvQuery, "smppuseproxy") Then
                    Gateway.useproxy = CBool(nvQuery("smppuseproxy"))
                Else
                    Gateway.useproxy = False
                End If


        End Select

        Return CreateSMSGatewayFromParams
    End Function

    ''' <summary>
    ''' Builds the voice handler, always a web handler of type VOICE, from voice-prefixed fields,
    ''' using the same template requirement, user ID and password pairing, trial rule and proxy
    ''' checkbox as the websms case.
    ''' </summary>
    Public Function CreateVoiceGatewayFromParams(nvQuery As System.Collections.Specialized.NameValueCollection, ByRef bError As Boolean) As Handler
        'create a Voice Handler object (can only be 1 type) and set the values
        'return the Handler object
        CreateVoiceGatewayFromParams = Nothing
        mydebug.message("a", "CreateViceGatewayFromParams.started", "")

        Dim Gateway As Handler_Web
        Gateway = New Handler_Web

        CreateVoiceGatewayFromParams = Gateway
        'gateway type
        Gateway.type = Handler.HandlerType.VOICE
        'voice gateway file
        If Not IsNullOrBlank(nvQuery, "voice-template") Then
            Gateway.sTemplateFile = nvQuery("voice-template")
        Else
            sMessage = "Error: No Voice Gateway specified"
            bError = True
        End If

        'userid
        If nvQuery("voiceuserid") IsNot Nothing Then
            mydebug.message("a", "CreateVoiceGatewayFromParams.setting userid", "")
            Gateway.sGatewayUserId = nvQuery("voiceuserid")
        End If
        'password
        If nvQuery("voicepassword") IsNot Nothing Then
            mydebug.message("a", "CreateVoiceGatewayFromParams.setting password", "")
            Gateway.sGatewayPassword = nvQuery("voicepassword")
            'check have both if either present
            If Not String.IsNullOrWhiteSpace(Gateway.sGatewayPassword) Then
                If String.IsNullOrWhiteSpace(Gateway.sGatewayUserId) Then
                    sMessage = "Error: No UserID specified"
                    bError = True
                End If
            Else
                If Not String.IsNullOrWhiteSpace(Gateway.sGatewayUserId) Then
                    sMessage = "Error: No Password specified"
                    bError = True
                Else
                    'both blank
                    CreateVoiceGatewayFromParams.trial_licence = True
                End If
            End If
        End If
        'additional authentication
        If nvQuery("voiceadditionalauth") IsNot Nothing Then
            mydebug.message("a", "CreateVoiceGatewayFromParams.setting additionalauth", "")
            Gateway.sGatewayAdditionalAuth = nvQuery("voiceadditionalauth")
        End If

        'use proxy
        If Not IsNullOrBlank(nvQuery, "voiceuseproxy") Then
            mydebug.message("a", "CreateVoiceGatewayFromParams.setting useproxy", "")
            Gateway.useproxy = CBool(nvQuery("voiceuseproxy"))
        Else
            Gateway.useproxy = False
        End If


        Return CreateVoiceGatewayFromParams

    End Function

    ''' <summary>
    ''' Builds or finds one gateway, runs its configtest and answers the AJAX call with a JSON
    ''' object holding result and body. SMS and voice gateways are built from the current form
    ''' without being saved, while a push gateway is looked up by guid in HandlerListPush. Errors
    ''' found before the test are reported in the same JSON shape.
    ''' </summary>
    Private Sub TestGateway()
        'test a gateway
        'parameters
        'type s for sms v for voice p for pushbullet
        'sms and voice gateways are based on the metaform of the wizard 
        'push is based on a gateway guid for one of the push gateways
        On Error GoTo eh

        mydebug.message("a", "TestGateway.Started", "")

        Dim bError As Boolean = False
        Dim sTestType As String = ""
        Dim Gateway As Handler = Nothing
        Dim sJsonOut As String = ""

        If Not IsNullOrBlank(nvQuery, "type") Then
            sTestType = nvQuery("type")
        End If

        'write results to this file
        GatewayConfig.sDirtmp = AppEnvironment.sDirData & "\SMSGATEWAY_TMP"
        dratavan.Services.mydebug = New mydebug
        dratavan.Services.init()
        Dim GatewayAdmin As New gatewayadmin
        Handler.bConfig = True
        GatewayAdmin.ReadGatewayIni()

        Select Case sTestType
            Case "s"
                'SMS gateway
                GatewayAdmin.ScanWebSmsTemplates()
                Gateway = CreateSMSGatewayFromParams(nvQuery, bError)
            Case "v"
                'Voice gateway
                GatewayAdmin.ScanWebSmsTemplates()
                Gateway = CreateVoiceGatewayFromParams(nvQuery, bError)
            Case "p"
                'Push Bullet gateway
                Dim sGateway As String = ""    'guid
                ' Only push gateways already in the loaded ini can be tested; an unknown guid
                ' leaves Gateway as Nothing and is reported below.
                If Not IsNullOrBlank(nvQuery, "gateway") Then
                    'find the matching gateway
                    sGateway = nvQuery("gateway")
                    'it is in the pushlist
                    For Each candidate As Handler In GatewayAdmin.HandlerListPush
                        If candidate.guid = sGateway Then
                            'found it
                            Gateway = candidate
                            Exit For
                        End If

                    Next
                Else
                    sJsonOut = "{""result"":""Error: unexpected input"", ""body"":""No Gateway to test specified""}"
                    bError = True
                End If

            Case Else
        End Select
        ' This catches an unknown type, a push guid that was not found, and an unknown smstype,
        ' which returns Nothing without setting bError.
        If Gateway Is Nothing AndAlso bError = False Then
            sJsonOut = "{""result"":""Error: unexpected input"", ""body"":""No Gateway to test found""}"
            bError = True
        End If
        If bError = False Then
            mydebug.message("a", "TestGateway.bTrial = " & bTrial, "")
            ' The test uses the global trial flag and the index "TEST", and gets a handler name
            ' and the proxy settings from the loaded ini before configtest runs.
            Gateway.trial_licence = bTrial
            Gateway.index = "TEST"
            GatewayAdmin.ChooseHandlerName(Gateway)
            GatewayAdmin.envgw.AddProxySettings(Gateway)
            ' configtest leaves its outcome in GatewayConfig.logtest_result and logtest_body,
            ' which are passed through seURLEncode before being placed between the JSON quotes.
            Gateway.configtest()

            'format json string and append all messages
            sJsonOut = "{""result"":""" & seURLEncode(GatewayConfig.logtest_result) & """, ""body"":""" & seURLEncode(GatewayConfig.logtest_body) & """}"
        ElseIf String.IsNullOrEmpty(sJsonOut) Then
            ' Validation errors from the form builders leave sJsonOut empty, so their sMessage is
            ' sent here instead.
            sJsonOut = "{""result"":""Error: unexpected input"", ""body"":""" & seURLEncode(sMessage) & """}"
        End If

        ' No Exit Sub follows, so control falls into eh; with no error pending, the If is skipped
        ' and the Sub ends.
        send_ajax_data(sJsonOut)

eh:
        If Err.Number Then
            mydebug.message("a", "TestGateway.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Deletes gateways named in selectedgateways, a comma-separated list in which each guid
    ''' carries a list marker, for example "s-&lt;guid&gt;" for SMS and "v-&lt;guid&gt;" for voice,
    ''' then saves the ini and redirects.
    ''' </summary>
    Private Sub DeleteSelectedGateways()
        'parameters
        'selectedgateways - csv list of guids for selected gateways

        On Error GoTo eh
        mydebug.message("a", "DeleteSelectedGateways.Started", "")

        'get the list of selected gateways
        Dim lSelectedGateways As New List(Of String)
        If Not IsNullOrBlank(nvQuery, "selectedgateways") Then
            lSelectedGateways = nvQuery("selectedgateways").Split(",").ToList
        End If
        Dim bFromWizard As Boolean = False
        If Not IsNullOrBlank(nvQuery, "fromwizard") Then
            If CBool(nvQuery("fromwizard")) Then
                bFromWizard = True
            End If
        End If
        ' With an empty selection the ini is neither loaded nor written, and only the redirect
        ' happens.
        If lSelectedGateways.Count > 0 Then

            dratavan.Services.mydebug = New mydebug
            dratavan.Services.init()
            Dim GatewayAdmin As New gatewayadmin
            GatewayAdmin.ReadGatewayIni()

            'determine sms or voice deletes
            Dim smsDeletion As Boolean = False
            Dim voiceDeletion As Boolean = False
            ' Sets a flag for each kind of marker found in the selection and stops once both have
            ' been seen.
            For Each sGuid As String In lSelectedGateways
                If sGuid.Contains("s-") Then
                    smsDeletion = True
                ElseIf sGuid.Contains("v-") Then
                    voiceDeletion = True
                End If
                'premature exit
                If smsDeletion And voiceDeletion Then Exit For
            Next


            'delete any that are in the list from handlerListSMS
            For zcount As Integer = GatewayAdmin.HandlerListSMS.Count - 1 To 0 Step -1
                ' The loop walks backwards so that RemoveAt only shifts entries already visited;
                ' with A, B, C and A and C selected, index 2 and then index 0 are removed, leaving
                ' B.
                Dim gateway As Handler = GatewayAdmin.HandlerListSMS.Item(zcount)
                ' The marker is added before matching, so an SMS gateway and a voice gateway with
                ' the same guid are deleted independently of each other.
                If lSelectedGateways.Contains("s-" & gateway.guid) Then
                    'delete this gateway
                    mydebug.message("a", "DeleteSelectedGateways.Removing SMS gateway with GUID = " & gateway.guid, "")
                    GatewayAdmin.HandlerListSMS.RemoveAt(zcount)
                End If

            Next
            'delete any that are in the list from handlerListVoice
            For zcount As Integer = GatewayAdmin.HandlerListVoice.Count - 1 To 0 Step -1
                Dim gateway As Handler = GatewayAdmin.HandlerListVoice.Item(zcount)
                If lSelectedGateways.Contains("v-" & gateway.guid) Then
                    'delete this gateway
                    mydebug.message("a", "DeleteSelectedGateways.Removing Voice gateway with GUID = " & gateway.guid, "")
                    GatewayAdmin.HandlerListVoice.RemoveAt(zcount)
                End If

            Next

            'write the gateway ini
            GatewayAdmin.WriteGatewayIni()

        End If
        ' The wizard case returns to the wizard's gateways section, and the other case to the
        ' gateways page.
        If bFromWizard = True Then
            'refresh page
            Dim sLoc As String = sAdminURL & "?action=wizard&section=gateways&senonce=" & sCookieNonce
            mydebug.message("a", "DeleteSelectedGateways.sending " & sLoc & " as redirect location", "")
            send_data("", sLoc)
        Else
            'refresh page
            Dim sLoc As String = sAdminURL & "?action=gateways&senonce=" & sCookieNonce

            mydebug.message("a", "DeleteSelectedGateways.sending " & sLoc & " as redirect location", "")
            send_data("", sLoc)
            Exit Sub
        End If


eh:
        ' A runtime error in a deletion step is logged and execution resumes after it, so the
        ' remaining steps and the redirect still run.
        If Err.Number Then
            mydebug.message("a", "DeleteSelectedGateways.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
End Module
