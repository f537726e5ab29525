Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


''' <summary>
''' Answers one RADIUS Access-Request and sends an Access-Accept, Access-Reject or Access-Challenge.
''' The request arrives either as a UDP datagram, with the socket and sender set by the caller, or
''' as bytes delivered through a named pipe. The caller fills Data, the license flags and either
''' sThread/senderEndPoint or bPipeData/bytGUID, then calls radauth. radauth calls Parse to decode
''' the packet into instance fields, loads and decrypts the per-NAS configuration, and runs
''' trusted-group, network and LDAP group checks around the auth object's decision. getpasscode
''' recovers the PAP password from the shared secret and the request authenticator, and
''' getldapgroups and response turn the newline-separated lines in sAttLines into reply attributes.
''' All of these methods share the instance fields, so Parse must run before getpasscode and
''' response, and fields that are not reset carry over to later calls on the same instance.
''' </summary>
Class AuthClass
    ''' <summary>
    ''' Install directory handed to the LDAP helper by getldapgroups before each group lookup.
    ''' </summary>
    Friend sInstallDir As String
    Friend iRadiusPort As Integer
    ''' <summary>
    ''' Socket the request arrived on; when bPipeData is False, radauth sends the reply through this
    ''' socket.
    ''' </summary>
    Friend sThread As System.Net.Sockets.Socket

    ''' <summary>
    ''' Source address and port of the UDP request; the reply is sent back to exactly this endpoint,
    ''' and its address selects the NAS configuration file.
    ''' </summary>
    Friend senderEndPoint As IPEndPoint = senderinfo
    ''' <summary>
    ''' bDebug is copied into the debug logger; when bLicSecurAccess is False, radauth logs a
    ''' warning and exits without sending any reply.
    ''' </summary>
    Friend bDebug, bLicSecurAccess, bEnterpriseLicense As Boolean
    ''' <summary>
    ''' env supplies the data directory, the decryption key for NAS files, the string encoding used
    ''' for attributes and passwords, and the password-not-required switch that Parse checks.
    ''' </summary>
    Friend env As New env
    ''' <summary>
    ''' envm is shared with the license and auth objects and supplies the switch that lets the
    ''' NAS-IP-Address attribute replace the sender address.
    ''' </summary>
    Friend envm As New envm
    ''' <summary>
    ''' Raw request packet; the declared bound gives indices 0 to 4096, enough for the largest
    ''' length Parse accepts. Bytes 2 and 3 hold the packet length in network byte order.
    ''' </summary>
    Friend Data(4096) As Byte
    Friend bPipeData As Boolean = False
    ''' <summary>
    ''' Prefix written in front of a pipe reply; radauth copies its first 36 bytes, so it must hold
    ''' at least 36 elements when bPipeData is True.
    ''' </summary>
    Friend bytGUID() As Byte

    ''' <summary>
    ''' Local named pipe that receives pipe-mode replies.
    ''' </summary>
    Const serverPipeName As String = "\\.\pipe\ClientReceivePipe"
    ''' <summary>
    ''' Win32 CallNamedPipe connects to the pipe, writes the input buffer, reads up to
    ''' nOutBufferSize bytes into the output buffer and closes the handle, waiting up to nTimeOut
    ''' milliseconds for the pipe.
    ''' </summary>
    Public Declare Auto Function CallNamedPipe Lib "kernel32" (ByVal lpNamedPipeName As String, ByVal lpInBuffer() As Byte, ByVal nInBufferSize As Integer, ByVal lpOutBuffer() As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesRead As Integer, ByVal nTimeOut As Integer) As Boolean

    Private mydebug As New mydebug
    Private oCrypt As New scrypt
    Private log As New log
    Private aes As New AesCrypto
    Private license As New license(envm)
    Private seldap As New seldap
    ''' <summary>
    ''' Working list of text lines; on accept each line is "type,vendor-sub,format,value" and
    ''' response encodes it as one attribute. The group checks in radauth also reuse it as a scratch
    ''' list of group names.
    ''' </summary>
    Private sAttLines As String

    Private senderinfo As New IPEndPoint(IPAddress.Any, 0)
    Private iLocalNIC As Short
    Private hostEntry As IPHostEntry
    Private sUserID, sSessionKey As String
    ''' <summary>
    ''' Hidden User-Password value copied by Parse; getpasscode reads up to four 16-byte blocks
    ''' (bytes 0 to 63) from it.
    ''' </summary>
    Private BytPasswdHash(129) As Byte
    Private iPasswdLength As Short
    Private bytIdentifier As Byte
    ''' <summary>
    ''' Request Authenticator (packet bytes 4 to 19); only indices 0 to 15 are used. It keys the
    ''' password decoding and the Response Authenticator.
    ''' </summary>
    Private bytAuthenticator(16) As Byte
    ''' <summary>
    ''' Whole Proxy-State attribute including its type and length bytes, so response can echo it
    ''' unchanged.
    ''' </summary>
    Private BytProxyState(256) As Byte
    Private iProxyStateLength As Short
    Private sSharedSecret As String
    Private bStop As Boolean
    Private sDefaultDomain As String
    Private bOnlyAllowThisDomain As Boolean
    Private sTheseDomainsOnly As String = ""
    ''' <summary>
    ''' SSO setting from the NAS file; on accept, "True" returns the password, "Group"/"GroupNoNest"
    ''' return group lines and "UserDN" returns the user DN.
    ''' </summary>
    Private sPassback As String
    Private bGroupAsDN As Boolean
    Private sGroupToAuthenticate As String
    ''' <summary>
    ''' Prefix "type,vendor-sub,2," that radauth builds from PASSBACKATTRIBUTE; getldapgroups and
    ''' the passback code put it in front of each value so that response encodes the value as a
    ''' string attribute.
    ''' </summary>
    Private sPassbackAttribute, sPassbackAttributeAll As String
    Private sCallerID As String
    Private bGotCallerID As Boolean
    Private sTrustedNetworks As String
    Private sBlockedNetworks As String
    Private bNestedGroups As String
    Private sGroupToTrust As String = ""
    Private bTrustGroupNested As Boolean
    Private sMobile As String
    Private sDN, sDomainNumber, sUserData As String
    Private sLdapserver As String
    ''' <summary>
    ''' Set by Parse when the State attribute starts with "SE", which marks this request as an
    ''' answer to an earlier Access-Challenge.
    ''' </summary>
    Private bState As Boolean
    Private bNASIP As Boolean
    ''' <summary>
    ''' Session key taken from an "OK,SESSION," result; response returns it in the State attribute
    ''' of the challenge.
    ''' </summary>
    Private sNewSessionKey As String
    Private sProxyForward As String
    Private sReplyMessage As String
    ''' <summary>
    ''' Full text of the received State attribute, passed to the auth object whatever its prefix.
    ''' </summary>
    Private sPassState As String = ""
    Private sPassNASIP As String = ""
    Private bHideEntryBox As Boolean
    Private bGotPassdwHash As Boolean = False
    ''' <summary>
    ''' Raw bytes (type, length, value) of every attribute Parse does not decode, laid end to end.
    ''' When there are no such attributes it keeps its single initial zero byte, and radauth copies
    ''' it to the auth object.
    ''' </summary>
    Private bytRadiusAttOther(0) As Byte


    ''' <summary>
    ''' Handles one request from start to finish. It parses the packet, picks the NAS file by sender
    ''' IP, applies the NAS settings, does the license, trusted-group and blocked/trusted network
    ''' checks, authenticates, and applies the LDAP group restriction. It then builds and sends the
    ''' reply. Some failures (no NAS file, no shared secret, no license, SMS gateways down) exit
    ''' without any reply, so the NAS sees a timeout.
    ''' </summary>
    Friend Sub radauth()
        ' Every error jumps to the handler at the end, which logs it and resumes at the next
        ' statement, so the method keeps running with whatever values are already set.
        On Error GoTo WARNINGERROR
        mydebug.sDebugFile = "radius_service.txt"
        envm.getconfig("1")
        ' The auth object is built from envm after getconfig has loaded it; the NAS settings and
        ' request data are copied into it before Authenticate is called.
        Dim mycustomer As New auth(envm)
        log.CallingProcess = "Radius"
        mydebug.bDebug = bDebug

        mydebug.message("a", "radauth.thread started")
        Dim sSenderIP As String = ""
        Dim sSenderPort As String = ""
        Dim sglobalsocket As System.Net.Sockets.Socket = Nothing
        Dim sender As System.Net.IPEndPoint = Nothing
        ' For UDP this socket is created only to be closed at once; sThread replaces it, so the
        ' reply goes out on the socket the request arrived on.
        If bPipeData = False Then
            sender = New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
            sglobalsocket = New System.Net.Sockets.Socket(sender.Address.AddressFamily, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)

            sglobalsocket.Close()
            sglobalsocket = sThread
            mydebug.message("a", "radauth.Protocol Type received=" & sglobalsocket.ProtocolType.ToString)
        Else
            mydebug.message("a", "radauth.Protocol Type received= Pipe")
        End If
        ' The length field is big-endian; the two bytes are swapped before BitConverter reads them
        ' in little-endian order. For example, Data(2)=&H00 and Data(3)=&H2C give 44.
        Dim ByteArray(1) As Byte
        Dim iByteLength As Integer
        ByteArray(0) = Data(3)
        ByteArray(1) = Data(2)
        iByteLength = BitConverter.ToUInt16(ByteArray, 0)
        mydebug.message("a", "radauth.Bytes Received=" & iByteLength)
        If bPipeData = False Then
            sender = senderEndPoint
            sSenderIP = sender.Address.ToString
            sSenderPort = sender.Port.ToString
        Else
            sSenderIP = "127.0.0.1"
        End If
        mydebug.message("a", "radauth.Senders IP Address=" & sSenderIP)
        mydebug.message("a", "radauth.Senders Port=" & sSenderPort)

        Dim sHexData As String = ""
        If mydebug.bDebug = True Then
            Dim j As Integer
            For j = LBound(Data) To iByteLength
                sHexData = sHexData + Hex(Data(j)) & " "
            Next j
            mydebug.message("a", "radauth.Raw Data=" & sHexData)
        End If

        Dim sResult As String
        Dim bytReply As Byte()

        ' Parse returns Nothing when the packet is usable and otherwise a reason string. The
        ' header length read above is passed as the received byte count.
        sResult = Parse(Data, iByteLength)

        ' A rejected packet still gets an Access-Reject through NoAuth; the reason and the
        ' Calling-Station-Id are logged.
        If Not sResult Is Nothing Then
            mydebug.message("a", "radauth.Parse returned False, Ignoring this packet")
            log.Add(log.MessageType.Warning, "N/A", sResult & " NAS=" & sSenderIP & " RemoteID=" & sCallerID, log.AlertType.None)
            GoTo NoAuth
        End If

        mydebug.message("a", "radauth.UserID=" & sUserID)
        ' A blank user name is only logged; processing continues and the auth object decides.
        If sUserID = "" Then
            log.Add(log.MessageType.Warning, "N/A", "Radius data has a blank userid, this must be set to allow authentication " & sSenderIP & " RemoteID=" & sCallerID, log.AlertType.None)
        End If
        ' With this switch on, a NAS-IP-Address attribute replaces the UDP source address both for
        ' choosing the NAS file and in the log entries below.
        If envm.bRadiusUseNASIPAddessAttribute = True Then
            If bNASIP = True Then
                sSenderIP = sPassNASIP
                mydebug.message("a", "radauth.Senders IP Address set to Attribute 4 NAS IP Address " & sSenderIP)
            End If
        End If

        ' These locals hold per-NAS settings that are used only within this request; the other
        ' settings live in fields.
        Dim NASPropertyContents, NASPlanNumber As String
        Dim bNoPin, bGroupToAuthenticateNested As Boolean
        bNoPin = False
        Dim sPassbackPrepend, sPassbackSep, sPassbackFilter As String
        sPassbackPrepend = ""
        sPassbackSep = ""
        sPassbackFilter = ""

        Dim sr As StreamReader
        ' Each NAS has an encrypted file named after its IP address in the RADIUS\NAS folder; if
        ' it cannot be opened, the file named "default" is used, and if that also fails no reply
        ' is sent.
        mydebug.message("a", "radauth.Opening NAS file " & env.sDirData & "\RADIUS\NAS\" & sSenderIP)
        On Error Resume Next
        sr = New StreamReader(env.sDirData & "\RADIUS\NAS\" & sSenderIP)
        NASPropertyContents = sr.ReadToEnd
        sr.Close()
        ' Err.Number is still set from whichever of the three statements above failed, because
        ' Resume Next carried on past it.
        If Err.Number <> 0 Then		'open default NAS
            On Error GoTo WARNINGERROR
            ' Each On Error statement clears Err, so the check below reflects only the attempt to
            ' open the default file.
            On Error Resume Next
            sr = New StreamReader(env.sDirData & "\RADIUS\NAS\default")
            NASPropertyContents = sr.ReadToEnd
            sr.Close()
            If Err.Number <> 0 Then
                On Error GoTo WARNINGERROR
                mydebug.message("a", "radauth.Failed to open NAS config file")
                log.Add(log.MessageType.Warning, "N/A", "Unknown Network Access Server " & sSenderIP, log.AlertType.None)
                Exit Sub
            End If
        End If
        On Error GoTo WARNINGERROR
        ' The file contents are decrypted with env.sKey before they are split into lines.
        NASPropertyContents = oCrypt.Decrypt(NASPropertyContents, env.sKey)
        mydebug.message("a", "radauth.Decrypted NAS info, length=" & Len(NASPropertyContents))

        Dim NASProperties() As String = Split(NASPropertyContents, vbCrLf)
        ' The shared secret drives both password decoding and the reply authenticator, so without
        ' one nothing can be answered and the method exits.
        sSharedSecret = NASProperties(0)
        mydebug.message("a", "radauth.Shared secret length=" & Len(sSharedSecret))
        If sSharedSecret.Length = 0 Then
            mydebug.message("a", "radauth.No Shared Secret available")
            log.Add(log.MessageType.Warning, "N/A", "No Shared Secret Available For NAS " & sSenderIP, log.AlertType.None)
            Exit Sub
        End If

        ' A plan starting with "NOPIN" enables the trusted-group check and sets the auth object's
        ' PIN source to "NONE".
        NASPlanNumber = NASProperties(1)
        If Left(NASPlanNumber, 5) = "NOPIN" Then
            bNoPin = True
        End If
        sPassback = ""
        Dim sExistingAttributes As String = ""
        Dim i As Integer
        ' The loop stops one short of the last element, so the empty piece left after a trailing
        ' CrLf is not processed.
        For i = 2 To UBound(NASProperties) - 1 : mydebug.message("a", "radauth.Line(" & i & ")=" & NASProperties(i))
            ' Lines without "=" are appended to sAttLines as they are.
            If InStr(NASProperties(i), "=") = 0 Then
                sAttLines = sAttLines + NASProperties(i) & vbCrLf
            Else
                ' The key is the text before the first "="; Mid keeps everything after it, so
                ' values may themselves contain "=". Boolean settings are converted implicitly
                ' from text such as "True".
                Select Case Left(NASProperties(i), InStr(NASProperties(i), "=") - 1)
                    Case "DOMAIN" : sDefaultDomain = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "THISDOMAINONLY" : bOnlyAllowThisDomain = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "THESEDOMAINSONLY" : sTheseDomainsOnly = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "SSO" : sPassback = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "CUSTOMMESSAGE" : mycustomer.sCustomer = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "PASSBACKATTRIBUTE" : sPassbackAttribute = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "GROUPASDN" : bGroupAsDN = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "GROUPTOAUTHENTICATE" : sGroupToAuthenticate = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "USE2STEPAUTH" : mycustomer.bUseTwoStepAuthentication = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "TRUSTEDNETWORK" : sTrustedNetworks = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "BLOCKEDNETWORK" : sBlockedNetworks = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "GROUPTOAUTHENTICATENESTED" : bGroupToAuthenticateNested = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "GROUPTOTRUST" : sGroupToTrust = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "TRUSTGROUPNESTED" : bTrustGroupNested = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    ' Each ATTRIBUTE line adds one reply attribute line; on accept these become
                    ' the start of sAttLines, and response encodes them.
                    Case "ATTRIBUTE" : sExistingAttributes = sExistingAttributes & Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1) & vbCrLf
                    Case "PASSBACKPREFIX" : sPassbackPrepend = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "PASSBACKSEP" : sPassbackSep = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                    Case "PASSBACKFILTER" : sPassbackFilter = Mid(NASProperties(i), InStr(NASProperties(i), "=") + 1)
                End Select
            End If
        Next i
        mydebug.message("a", "radauth.Domain=" & sDefaultDomain)
        mydebug.message("a", "radauth.Only Allow This Domain=" & bOnlyAllowThisDomain)
        mydebug.message("a", "radauth.TheseDomainsOnly=" & sTheseDomainsOnly)
        mydebug.message("a", "radauth.Passback=" & sPassback)
        mydebug.message("a", "radauth.Custom Message=" & mycustomer.sCustomer)
        mydebug.message("a", "radauth.PassbackAttribute=" & sPassbackAttribute)
        mydebug.message("a", "radauth.GroupAsDN=" & bGroupAsDN)
        mydebug.message("a", "radauth.GroupToAuthenticate=" & sGroupToAuthenticate)
        mydebug.message("a", "radauth.Existing Attributes=" & sExistingAttributes)
        mydebug.message("a", "radauth.Use2StepAuthentication=" & mycustomer.bUseTwoStepAuthentication)
        mydebug.message("a", "radauth.Trusted Networks=" & sTrustedNetworks)
        mydebug.message("a", "radauth.Blocked Networks=" & sBlockedNetworks)
        mydebug.message("a", "radauth.GroupToAuthenticateNested=" & bGroupToAuthenticateNested)
        mydebug.message("a", "radauth.GroupToTrust=" & sGroupToTrust)
        mydebug.message("a", "radauth.TrustGroupNested=" & bTrustGroupNested)
        mydebug.message("a", "radauth.PassbackPrefix=" & sPassbackPrepend)
        mydebug.message("a", "radauth.PassbackSep=" & sPassbackSep)
        mydebug.message("a", "radauth.PassbackFilter=" & sPassbackFilter)
        If bOnlyAllowThisDomain = True Then
            If InStr(sUserID, "\") = 0 And InStr(sUserID, "@") = 0 Then
                sUserID = sUserID & "@" & sDefaultDomain
            End If
        End If

        ' The license check comes after parsing and the NAS lookup, and on failure the NAS gets no
        ' reply at all.
        If bLicSecurAccess = False Then
            mydebug.message("a", "radauth.SecurAccess is not included in this licensed")
            log.Add(log.MessageType.Warning, "N/A", "SecurAccess is not included in this licensed", log.AlertType.None)
            Exit Sub
        End If

        mycustomer.bDebug = mydebug.bDebug
        mycustomer.log_CallingProcess = log.CallingProcess
        ' When the State attribute carried an "SE" session key, the auth object is told this
        ' request answers a challenge.
        mycustomer.bRealTimePostChallenge = bState
        mycustomer.sPassState = sPassState
        mycustomer.sSessionKey = sSessionKey
        mycustomer.sUserID = sUserID
        mycustomer.sRemoteIPAddress = sSenderIP
        mycustomer.sRemoteID = sCallerID

        mycustomer.bOnlyAllowThisDomain = bOnlyAllowThisDomain
        mycustomer.sTheseDomainsOnly = sTheseDomainsOnly
        mycustomer.sDefaultDomain = sDefaultDomain
        ' The auth object gets its own copy of the undecoded attribute bytes, sized to match and
        ' then filled by CopyTo.
        ReDim mycustomer.bytRadiusAttOther(bytRadiusAttOther.Length - 1)
        bytRadiusAttOther.CopyTo(mycustomer.bytRadiusAttOther, 0)

        'skip authentication if the user is in a group setup for authentication bypass
        Dim bIsInTrustedGroup As Boolean = False

        ' The trusted-group bypass runs only for NOPIN plans with GROUPTOTRUST set. It needs the
        ' auth object initialised to resolve the user's domain, and any "ERR" domain result
        ' rejects the request.
        If sGroupToTrust <> "" AndAlso bNoPin = True Then
            If mycustomer.Initialize() = False Then
                GoTo NoAuth
            End If
            sDomainNumber = mycustomer.getusersdomain(sUserID, mycustomer.sDefaultDomainNumber)
            If Left(sDomainNumber, 3) = "ERR" Then
                log.Add(log.MessageType.AccessDeniad, sUserID, sDomainNumber & " RemoteID=" & sCallerID, log.AlertType.None)
                GoTo NoAuth
            End If
            ' The LDAP helper is pointed at the user's domain and looks the user up; its sDN then
            ' holds the user's DN, which is passed to getldapgroups.
            seldap.remoteldap(sDomainNumber)
            seldap.sUserID = sUserID
            seldap.getldapuser()
            mydebug.message("a", "radauth.need to check if user is in the trusted group " & sGroupToTrust)
            ' Both are cleared so getldapgroups writes bare group DNs, one per line, with no
            ' attribute prefix; with bGroupAsDN True the lines stay as DNs for comparison with the
            ' trusted group's DN.
            sAttLines = ""
            sPassbackAttributeAll = ""
            getldapgroups(seldap.sDN, sDomainNumber, True, bTrustGroupNested, "", "", "")
            seldap.sGroup = sGroupToTrust
            seldap.sDN = ""
            ' sDN is cleared first so that a failed group lookup leaves a value without a comma,
            ' which the test below treats as not found.
            seldap.getgroupdn()
            If InStr(seldap.sDN, ",") = 0 Then
                mydebug.message("a", "radauth.failed to find DN of group " & sGroupToTrust)
            Else
                Dim sGroupDN As String = seldap.sDN
                mydebug.message("a", "radauth.DN of Group To Trust=" & sGroupDN)
                ' Each user group DN is compared with the trusted group's DN by exact string
                ' equality, so case or spacing differences count as no match.
                Dim sUsergroups() As String = Split(sAttLines, vbCrLf)
                Dim sGroup As String = ""
                For Each sGroup In sUsergroups
                    If InStr(sGroup, ",") > 0 Then
                        mydebug.message("a", "radauth.check if " & sGroup & " matches " & sGroupDN)
                        If sGroup = sGroupDN Then
                            mydebug.message("a", "radauth.user is a member of the trusted group skipping authentication")
                            log.Add(log.MessageType.PasscodeOK, sUserID, "User is a Memeber of Trusted Group " & sGroupToTrust & " Bypassing Authentication RemoteID=" & sCallerID, log.AlertType.None)
                            bIsInTrustedGroup = True
                            Exit For
                        End If
                    End If
                Next sGroup
                If bIsInTrustedGroup = False Then
                    mydebug.message("a", "radauth.user is not in a trusted group authenticating")
                End If
            End If
        Else
            mydebug.message("a", "radauth.no trusted group set skipping trusted group checking")
        End If


        'skip authentication if the network is flaged as trusted or if it's been blocked
        If bGotCallerID = True Then
            ' Network checks apply only when a Calling-Station-Id was received. Blocked patterns
            ' are tested first, so a caller ID matching both lists is rejected.
            If sBlockedNetworks <> "" Then
                If stringmatch(sBlockedNetworks, sCallerID) = True Then
                    mydebug.message("a", "radauth.this is a blocked network sending access denied")
                    log.Add(log.MessageType.AccessDeniad, sUserID, "Blocked Network Detected Blocking This Request RemoteID=" & sCallerID, log.AlertType.None)
                    GoTo NoAuth
                End If
            End If
            ' A match here sets the same bypass flag as the trusted group, so Authenticate is
            ' skipped.
            If sTrustedNetworks <> "" Then
                If stringmatch(sTrustedNetworks, sCallerID) = True Then
                    mydebug.message("a", "radauth.this is a trusted network skipping authentication")
                    log.Add(log.MessageType.PasscodeOK, sUserID, "Trusted Network Detected Bypassing Authentication RemoteID=" & sCallerID, log.AlertType.None)
                    bIsInTrustedGroup = True
                End If
            End If
        Else
            mydebug.message("a", "radauth.no CallerID received skipping trusted and blocked network checking")
        End If

        'perform radius specific checking
        Dim sProvidedPasscode As String = getpasscode()
        ' getpasscode uses the shared secret loaded from the NAS file above, so it has to run
        ' after that load.
        mycustomer.sPasscode = sProvidedPasscode : If bNoPin = True Then mycustomer.sPinSource = "NONE"

        Dim sResponce As String = ""

        ' A trusted user or network skips Authenticate and is treated as "OK,AUTHOK".
        If bIsInTrustedGroup = True Then
            sResponce = "OK,AUTHOK"
        Else
            sResponce = mycustomer.Authenticate()					'Perfom Authentication
        End If
        ' This repeats the override after Authenticate, so a bypass always ends as accepted at
        ' this point.
        If bIsInTrustedGroup = True Then
            sResponce = "OK,AUTHOK"
        End If

        ' The user DN and domain from authentication are kept in fields because response reads
        ' them for the LDAP-valued attribute formats.
        sDN = mycustomer.UserDn
        sDomainNumber = mycustomer.sDomainNumber
        ' When the auth object reports no LDAP passcodes, the GROUPTOAUTHENTICATE restriction is
        ' dropped.
        If mycustomer.sLdapPasscodes = "" Then sGroupToAuthenticate = ""

        ' This group restriction runs before the authentication result is looked at, so it rejects
        ' a non-member even after a trusted bypass.
        If sGroupToAuthenticate <> "" Then
            sAttLines = ""
            ' Groups are collected by CN name into a cleared sAttLines; sPassbackAttributeAll is
            ' not set yet, so in a fresh instance the lines are bare names.
            getldapgroups(mycustomer.UserDn, mycustomer.sDomainNumber, False, bGroupToAuthenticateNested, "", "", "")
            mydebug.message("a", "radauth.this user is a member of the following LDAP groups:" & vbCrLf & sAttLines)
            ' Wrapping both sides in CrLf forces a whole-line match: "VPN" matches a line "VPN"
            ' but not "VPN-Admins".
            If InStr(vbCrLf & sAttLines, vbCrLf & sGroupToAuthenticate & vbCrLf) > 0 Then
                mydebug.message("a", "radauth.user is a member of " & sGroupToAuthenticate)
                GoTo groupOK : End If
            mydebug.message("a", "radauth.user is not a member of the LDAP group " & sGroupToAuthenticate)
            log.Add(log.MessageType.AccessDeniad, mycustomer.sUserID, "User is not a member of the LDAP group " & sGroupToAuthenticate, log.AlertType.None)
            GoTo NoAuth : End If
groupOK:
        ' A value containing "-" is a vendor-sub pair, so it becomes a Vendor-Specific string
        ' line: "9-1" gives "26,9-1,2,", while "25" gives "25,,2,".
        If InStr(sPassbackAttribute, "-") > 0 Then
            sPassbackAttributeAll = "26," & sPassbackAttribute & ",2,"
        Else
            sPassbackAttributeAll = sPassbackAttribute & ",,2,"
        End If
        mydebug.message("a", "radauth.sPassbackAttributeAll=" & sPassbackAttributeAll)

        ' Group lines left by the checks above are dropped here; the reply starts again from the
        ' NAS file's ATTRIBUTE lines.
        sAttLines = sExistingAttributes

        If Left(sResponce, 9) = "OK,AUTHOK" Then
            ' Only an "OK,AUTHOK" result leads to Access-Accept with passback attributes appended
            ' to sAttLines.
            If sPassback = "True" Then				'Passback the passcode
                Dim sPasscodewithouttime As String = ""
                ' On a challenge answer, the password saved in the shared store during the first
                ' round is used; store lines have the form "user=password".
                If bState = True Then
                    Dim passArray() As String = Split(radius.sPasswordStore, vbCrLf)
                    Dim sPassitem As String
                    For Each sPassitem In passArray
                        If Left(sPassitem, sUserID.Length + 1) = sUserID & "=" Then
                            sPasscodewithouttime = Mid(sPassitem, InStr(sPassitem, "=") + 1)
                            mydebug.message("a", "radauth.found password")
                            Exit For
                        End If
                    Next sPassitem
                Else
                    ' Otherwise the last six characters of the supplied passcode are cut off:
                    ' "secret123456" passes back "secret".
                    sPasscodewithouttime = Left(sProvidedPasscode, Len(sProvidedPasscode) - 6)
                End If
                mydebug.message("a", "radauth.Passing back the password in attribute 25")
                sAttLines = sAttLines + sPassbackAttributeAll & sPasscodewithouttime & vbCrLf
                mydebug.message("a", "radauth.Existing Attributes Updated To " & sAttLines)

            ElseIf sPassback = "Group" Or sPassback = "GroupNoNest" Then	'passing back groups for group policy
                mydebug.message("a", "radauth,Passing back groups")
                ' The SSO value decides nesting; the group lines use the passback prefix,
                ' separator and filter from the NAS file.
                If sPassback = "GroupNoNest" Then
                    bNestedGroups = False
                Else
                    bNestedGroups = True
                End If
                mydebug.message("a", "radauth.Nested Groups=" & bNestedGroups)
                getldapgroups(mycustomer.UserDn, mycustomer.sDomainNumber, bGroupAsDN, bNestedGroups, sPassbackPrepend, sPassbackSep, sPassbackFilter)

            ElseIf sPassback = "UserDN" Then
                ' The user's DN is returned as one string attribute using the configured passback
                ' attribute.
                mydebug.message("a", "radauth,Passing back userDN")
                sAttLines = sAttLines & sPassbackAttributeAll & mycustomer.UserDn & vbCrLf
                mydebug.message("a", "radauth.Existing Attributes Updated To " & sAttLines)
            End If
            mydebug.message("a", "radauth.Sending Access-Accept")
            ' Code 2 is Access-Accept; response encodes every line in sAttLines.
            bytReply = response(2)
            GoTo Responcegiven
        End If
        ' A session result starts a second step: a challenge carrying the auth object's reply
        ' message, with its hide flag. When SSO is "True", the supplied password is saved so that
        ' the accept round can pass it back.
        If Left(sResponce, 10) = "OK,SESSION" Then		'two step
            sReplyMessage = mycustomer.sReplyMessage
            bHideEntryBox = mycustomer.bHideEntryBox
            If sPassback = "True" Then    'add session key to the password
                Dim sPasswordSessionKey As String = sProvidedPasscode
                ' An existing "user=" entry is overwritten in place; otherwise a new entry is
                ' appended, ending in CrLf.
                If InStr(radius.sPasswordStore, sUserID & "=") > 0 Then
                    Dim NewPasswordStore() As String = Split(radius.sPasswordStore, vbCrLf)
                    For i = 0 To UBound(NewPasswordStore)
                        If Left(NewPasswordStore(i), InStr(NewPasswordStore(i), "=") - 1) = sUserID Then
                            NewPasswordStore(i) = sUserID & "=" & sPasswordSessionKey
                            mydebug.message("a", "radauth.password updated in password store")
                            Exit For
                        End If
                    Next i
                    radius.sPasswordStore = Join(NewPasswordStore, vbCrLf)
                Else
                    radius.sPasswordStore = radius.sPasswordStore & sUserID & "=" & sPasswordSessionKey & vbCrLf
                    mydebug.message("a", "radauth.appending password to Password Store for " & sUserID)
                End If
            End If
            ' The key starts after the 11 characters of "OK,SESSION,": "OK,SESSION,SE42" gives
            ' "SE42", which comes back in State and makes Parse set bState.
            sNewSessionKey = Mid(sResponce, 12)
            mydebug.message("a", "radauth.Sending Access-Challenge")
            ' Code 11 is Access-Challenge.
            bytReply = response(11)
            GoTo Responcegiven
        End If
        ' No reply is sent when both SMS gateways are down, so the NAS times out on this server.
        If Left(sResponce, 30) = "ERR,Both SMS Gateways Are Down" Then
            mydebug.message("a", "radauth.Both SMS Gateways are down ignoring this packet to allow failover")
            Exit Sub
        End If

' Every other result, and every jump to NoAuth, ends in code 3, Access-Reject, with only
' Proxy-State attributes.
NoAuth:
        mydebug.message("a", "radauth.Sending Access-Reject")
        bytReply = response(3)
Responcegiven:
        Dim sHexData1 As String = ""
        Dim j1 As Integer
        For j1 = LBound(bytReply) To UBound(bytReply)
            sHexData1 = sHexData1 + Hex(bytReply(j1)) & " "
        Next j1
        mydebug.message("a", "radauth.Data To send=" & sHexData1)

        ' UDP replies go to the exact source endpoint; pipe replies are wrapped and written to the
        ' local pipe.
        If bPipeData = False Then
            mydebug.message("a", "radauth.sending reply to " & sender.Address.ToString & ":" & sender.Port.ToString)
            sglobalsocket.SendTo(bytReply, sender)
        Else
            ' The pipe message is the 36 prefix bytes followed by the reply: a 20-byte reply gives
            ' a 56-byte message.
            Dim bytData As Byte() = New Byte((bytReply.Length + 35)) {}
            Dim iCounter As Integer = 0
            Do
                bytData(iCounter) = bytGUID(iCounter)
                iCounter = iCounter + 1
            Loop While iCounter <= 35
            For iCounter2 As Integer = 0 To (bytReply.Length - 1)
                bytData(iCounter2 + 36) = bytReply(iCounter2)
            Next iCounter2

            Dim iNumOfRead As Integer
            Dim buffer(10000) As Byte
            ' The answer read back from the pipe is not examined.
            CallNamedPipe(serverPipeName, bytData, bytData.Length, buffer, buffer.Length, iNumOfRead, 30000)
        End If
        mydebug.message("a", "radauth.--------------------- all done, exitting thread -----------------------" & vbCrLf)
        mycustomer = Nothing
        Exit Sub
' Handler shared by the whole method: it logs the error text and resumes at the next statement.
WARNINGERROR:
        If Err.Number <> 0 Then
            mydebug.message("a", "radauth.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    Private Function stringmatch(ByVal sStringList As String, ByVal sStringToCheck As String) As Boolean
        On Error GoTo WARNINGERROR
        'if found in the group then return true else return false
        mydebug.message("a", "stringmatch.sStringToCheck=" & sStringToCheck)
        mydebug.message("a", "stringmatch.sStringList=" & sStringList)
        If sStringToCheck = "" Then mydebug.message("a", "stringmatch.sStringToCheck is not set returnig False") : Return False

        If sStringList = "" Then mydebug.message("a", "stringmatch.sStringList is not set returnig False") : Return False
        Dim sAllowedItems() As String
        ' A list without spaces is one pattern; Split would produce the same single-element array.
        If InStr(sStringList, " ") > 0 Then
            sAllowedItems = Split(sStringList, " ")
        Else
            ReDim sAllowedItems(0)
            sAllowedItems(0) = sStringList
        End If
        For Each sAllowedItem As String In sAllowedItems
            mydebug.message("a", "stringmatch.checking " & sAllowedItem)
            ' Like is case-sensitive here only if the file sets Option Compare Binary, the VB
            ' default, and the whole value must fit the pattern.
            If sStringToCheck Like sAllowedItem Then
                mydebug.message("a", "stringmatch.like match found, returning True")
                Return True
            End If
        Next
        mydebug.message("a", "stringmatch.no match found returning False")
        Return False
WARNINGERROR:
        If Err.Number <> 0 Then
            mydebug.message("a", "stringmatch.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Appends the user's groups to sAttLines, each in front of sPassbackAttributeAll and the
    ''' prefix. Without a separator each group is its own line; with a separator all groups go on
    ''' one line, each followed by the separator. For example, "25,,2," with prefix "G:", separator
    ''' ";" and groups A and B gives "25,,2,G:A;B;".
    ''' </summary>
    Private Sub getldapgroups(ByVal sDN As String, ByVal sDomainNumber As String, ByVal bGroupAsDN As Boolean, ByVal bNested As Boolean, ByVal sPassbackPrepend As String, ByVal sPassbackSep As String, ByVal sPassbackFilter As String)
        On Error GoTo WARNINGERROR
        'return all of the groups that the user is a member of and ad them to sAttLines
        seldap.sInstallDir = sInstallDir
        ' The LDAP helper keeps the DN and domain between calls, so both are set before any
        ' lookup.
        seldap.sDN = sDN
        seldap.remoteldap(sDomainNumber)
        mydebug.message("a", "getldapgroups,seldap.remoteldap called")
        mydebug.message("a", "getldapgroups.Existing sAttLines " & sAttLines)
        mydebug.message("a", "getldapgroups.bNested=" & bNested)
        ' Direct membership is read from the group attribute of the user entry; nested membership
        ' is left to the LDAP helper's getgroupmembers.
        If bNested = False Then
            seldap.sLDAPSingleValue = ""
            ' sLDAPSingleValue is cleared first so that an empty value afterwards means the
            ' attribute came back multi-valued in LDAPValue.
            Dim Result = seldap.getonepropertybinary(sDN, seldap.sLdapGroupAttribute)

            If Result = "OK" Then
                Dim UserGroup As String = ""
                Dim sAddedGroups As String = vbCrLf
                If seldap.sLDAPSingleValue = "" Then		'the field can be multivalued
                    ' In separator mode, one line header is written up front and the groups are
                    ' appended after it. If no groups are found the line ends up as the prefix
                    ' alone, with no CrLf.
                    If sPassbackSep <> "" Then sAttLines = sAttLines & sPassbackAttributeAll & sPassbackPrepend
                    For Each UserGroup In seldap.LDAPValue
                        If UserGroup <> "" Then
                            mydebug.message("a", "getldapgroups.found group dn=" & UserGroup)
                            ' Without bGroupAsDN, each group DN is replaced by the CN read from
                            ' the group entry.
                            If bGroupAsDN = False Then
                                Dim sGroup As String = seldap.getoneproperty(UserGroup, "CN")
                                mydebug.message("a", "getldapgroups.group=" & sGroup)
                                UserGroup = sGroup
                            End If
                            ' sAddedGroups, wrapped in CrLf, drops repeats within this call; it
                            ' does not look at lines already in sAttLines.
                            If InStr(sAddedGroups, vbCrLf & UserGroup & vbCrLf) > 0 Then
                                mydebug.message("a", "getldapgroups.ignoring this group as it's already in the list")
                            Else
                                sAddedGroups = sAddedGroups & UserGroup & vbCrLf
                                If sPassbackSep = "" Then
                                    sAttLines = sAttLines & sPassbackAttributeAll & sPassbackPrepend & UserGroup & vbCrLf
                                Else
                                    sAttLines = sAttLines + UserGroup & sPassbackSep
                                End If
                            End If
                        End If
                    Next
                Else 'the field is single valued
                    ' A single-valued attribute always produces one full line, even in separator
                    ' mode.
                    UserGroup = seldap.sLDAPSingleValue
                    If bGroupAsDN = False Then
                        Dim sGroup As String = seldap.getoneproperty(UserGroup, "CN")
                        mydebug.message("a", "getldapgroups.group=" & sGroup)
                        UserGroup = sGroup
                    End If
                    sAttLines = sAttLines & sPassbackAttributeAll & sPassbackPrepend & UserGroup & vbCrLf
                End If
            Else
                mydebug.message("a", "getldapgroups.seldap.getoneproperty returned error " & Result)
            End If
        Else 'nested groups
            ' The passback filter is handed to the LDAP helper, which applies it during member
            ' lookup; nested results are not checked for duplicates.
            seldap.sFilter = sPassbackFilter
            Dim sgetMembers As String = seldap.getgroupmembers()
            If sgetMembers = "OK" Then
                Dim sgroup As String = ""
                If sPassbackSep <> "" Then sAttLines = sAttLines & sPassbackAttributeAll & sPassbackPrepend

                ' bGroupAsDN picks between the DN list and the name list that the helper fills.
                If bGroupAsDN = True Then
                    For Each sgroup In seldap.sGroupMembersDN
                        If sPassbackSep = "" Then
                            sAttLines = sAttLines & sPassbackAttributeAll & sPassbackPrepend & sgroup & vbCrLf
                        Else
                            sAttLines = sAttLines + sgroup & sPassbackSep
                        End If
                    Next
                Else
                    For Each sgroup In seldap.sGroupMembers
                        If sPassbackSep = "" Then
                            sAttLines = sAttLines & sPassbackAttributeAll & sPassbackPrepend & sgroup & vbCrLf
                        Else
                            sAttLines = sAttLines + sgroup & sPassbackSep
                        End If
                    Next
                End If		'Bgroupasdn
            End If
        End If 'boolnested
        mydebug.message("a", "getldapgroups.sAttLines Updated to " & sAttLines)
        Exit Sub
WARNINGERROR:
        If Err.Number <> 0 Then
            mydebug.message("a", "getldapgroups.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    Private Sub checksforsubgroup(ByVal sGroup As String, ByVal bGroupAsDN As Boolean)
        On Error GoTo WARNINGERROR
        mydebug.message("a", "checksforsubgroup.checking for any sub groups in group " & sGroup)
        Dim GroupArray As Object
        Dim Result = seldap.getonepropertybinary(sGroup, seldap.sLdapGroupAttribute)
        GroupArray = seldap.LDAPValue
        For Each GroupMember As String In GroupArray
            Dim sGrouptocheck As String = GroupMember		'make a copy
            mydebug.message("a", "checksforsubgroup.checking member " & GroupMember & " to see if it's a group (objectclass=group)")
            Dim objclass As Object
            Result = seldap.getonepropertybinary(GroupMember, "objectclass")
            objclass = seldap.LDAPValue
            For Each objClassItem As String In objclass
                If objClassItem = "group" Then
                    If bGroupAsDN = False Then
                        Dim sGroupvalue As String = seldap.getoneproperty(GroupMember, "CN")
                        mydebug.message("a", "checksforsubgroup.group CN=" & sGroupvalue)
                        GroupMember = sGroupvalue
                    End If
                    mydebug.message("a", "checksforsubgroup.sub group found, checking if it's already in the group list")
                    If InStr(sAttLines, GroupMember) > 0 Then
                        mydebug.message("a", "checksforsubgroup.ignoring this group as it's already in the list")
                        Exit For
                    Else
                        mydebug.message("a", "checksforsubgroup.new group found adding to list and checking it")
                        sAttLines = sAttLines & sPassbackAttributeAll & GroupMember & vbCrLf
                        checksforsubgroup(sGrouptocheck, bGroupAsDN)
                        Exit For
                    End If
                End If
            Next
        Next
        Exit Sub
WARNINGERROR:
        If Err.Number <> 0 Then
            mydebug.message("a", "checksforsubgroup.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Decodes an Access-Request into the instance fields: user name, hidden password,
    ''' Calling-Station-Id, Proxy-State, State and NAS-IP-Address. Other attributes are collected
    ''' raw. Returns Nothing when a user name is present together with a password (or passwords are
    ''' not required), and otherwise a reason string for the log.
    ''' </summary>
    Private Function Parse(ByVal Data() As Byte, ByVal BytesReceived As Int32) As String
        On Error GoTo WARNINGERROR
        Dim gotuser As Boolean = False
        Dim BytCode As Byte
        ' Per-packet password and Proxy-State flags are reset here so that getpasscode and
        ' response cannot reuse them from an earlier request.
        bGotPassdwHash = False
        iProxyStateLength = 0
        BytCode = Data(0)
        mydebug.message("a", "Parse.Code=" & BytCode)
        ' Code 1 is Access-Request; every other code is refused before any field is touched.
        If BytCode <> 1 Then
            mydebug.message("a", "Parse.This is NOT a request for Authentication!")
            Return "Not an authentication request"
        End If

        bytIdentifier = Data(1)
        mydebug.message("a", "Parse.Hex_Identifier=" & Hex(bytIdentifier))

        ' Bytes 2 and 3 are the big-endian length, read as in radauth.
        Dim ByteArray(1) As Byte
        Dim iByteLength As Integer
        ByteArray(0) = Data(3)
        ByteArray(1) = Data(2)
        iByteLength = BitConverter.ToUInt16(ByteArray, 0)
        mydebug.message("a", "Parse.Length=" & iByteLength)

        ' Header length is 20, so a valid packet is 21 to 4096 bytes, and the header length must
        ' equal the received count.
        If iByteLength <= 20 Or iByteLength > 4096 Or iByteLength <> BytesReceived Then
            mydebug.message("a", "Parse.The Length of Data is Incorrect")
            Return "Malformed packet (Length field invalid)"
        End If

        '----------------------- AUTHENTICATOR -------------------------
        Dim sHexData As String = ""
        ' Copies packet bytes 4 to 19 into the 16-byte authenticator.
        Dim BytCounter As Int32 = 4
        Do
            bytAuthenticator(BytCounter - 4) = Data(BytCounter)
            sHexData = sHexData & Hex(bytAuthenticator(BytCounter - 4)) & " "
            BytCounter = BytCounter + 1
        Loop While BytCounter <= 19
        mydebug.message("a", "Parse.Hex_Authenticator=" & sHexData)
        '----------------------- AUTHENTICATOR -------------------------

        Dim AttributeNumber(50), AttributeLength(50) As Int32
        Dim AttributeCount As Int32 = 0
        Dim CurrentAttributeLength As Int32 = 0
        Dim iOtherAttributeStartPos As Int32 = 0

        ' Walks the attributes as type, length and value, where the length includes its own two
        ' header bytes. For example, 01 07 61 6C 69 63 65 is User-Name "alice".
        While BytCounter < iByteLength
            AttributeNumber(AttributeCount) = Data(BytCounter)
            mydebug.message("a", "Parse.Attribute Number=" & AttributeNumber(AttributeCount))

            AttributeLength(AttributeCount) = Data(BytCounter + 1)
            mydebug.message("a", "Parse.Attribute Length=" & AttributeLength(AttributeCount))
            ' A length below 2 would stop the loop from advancing (or move it backwards), so the
            ' packet is refused instead.
            If AttributeLength(AttributeCount) < 2 Then
                mydebug.message("a", "Parse.The Length of Attribute Data is Incorrect")
                Return "Malformed packet (Attribute length field invalid)"
            End If

            If AttributeNumber(AttributeCount) = 1 Then     'user-name
                mydebug.message("a", "Parse.Attribute User-Name(1) Found")
                sUserID = ""
                sHexData = ""
                ' Holds only the value bytes: length minus 2 elements, since the upper bound is
                ' length minus 3.
                Dim attributeData(AttributeLength(AttributeCount) - 3) As Byte
                For CurrentAttributeLength = 2 To AttributeLength(AttributeCount) - 1
                    attributeData(CurrentAttributeLength - 2) = Data(BytCounter + CurrentAttributeLength)
                    sHexData = sHexData & Hex(Data(BytCounter + CurrentAttributeLength)) & " "
                Next
                mydebug.message("a", "Parse.Hex Of Received UserID=" & sHexData)
                ' Text attributes are decoded with the encoding named in
                ' env.sRadiusStringEncoding, so non-ASCII names depend on that setting.
                Dim StringEncodingUsed As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sRadiusStringEncoding)
                sUserID = New String(StringEncodingUsed.GetChars(attributeData))

                mydebug.message("a", "Parse.UserID=" & sUserID)
                gotuser = True
            ElseIf AttributeNumber(AttributeCount) = 2 Then     'user-password
                mydebug.message("a", "Parse.Attribute User-Password(2) Found")

                sHexData = ""
                For CurrentAttributeLength = 2 To AttributeLength(AttributeCount) - 1
                    ' The hidden password is copied as received; getpasscode decodes it later.
                    BytPasswdHash(CurrentAttributeLength - 2) = Data(BytCounter + CurrentAttributeLength)

                    sHexData = sHexData & Hex(BytPasswdHash(CurrentAttributeLength - 2)) & " "
                Next
                mydebug.message("a", "Parse.Hex Of Received Passwd Hash=" & sHexData)
                bGotPassdwHash = True
                ' The value length is kept so getpasscode knows how many 16-byte blocks to decode:
                ' 16 means one block, 48 means three.
                iPasswdLength = AttributeLength(AttributeCount) - 2
            ElseIf AttributeNumber(AttributeCount) = 31 Then     'CallerID
                mydebug.message("a", "Parse.Attribute  Calling-Station-ID(31) Found")
                sCallerID = ""
                sHexData = ""
                Dim attributeData(AttributeLength(AttributeCount) - 3) As Byte
                For CurrentAttributeLength = 2 To AttributeLength(AttributeCount) - 1
                    attributeData(CurrentAttributeLength - 2) = Data(BytCounter + CurrentAttributeLength)
                    sHexData = sHexData & Hex(Data(BytCounter + CurrentAttributeLength)) & " "
                Next
                mydebug.message("a", "Parse.Hex Of Received Calling-Station-ID=" & sHexData)
                Dim StringEncodingUsed As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sRadiusStringEncoding)
                sCallerID = New String(StringEncodingUsed.GetChars(attributeData))

                mydebug.message("a", "Parse.sCallerID=" & sCallerID)
                bGotCallerID = True
            ElseIf AttributeNumber(AttributeCount) = 33 Then    'ProxyState
                mydebug.message("a", "Parse.Attribute Proxy State Found")
                sHexData = ""
                ' The full attribute, including its type and length bytes, is stored so that
                ' response can append it to the reply verbatim.
                iProxyStateLength = AttributeLength(AttributeCount)
                For CurrentAttributeLength = 0 To AttributeLength(AttributeCount) - 1
                    BytProxyState(CurrentAttributeLength) = Data(BytCounter + CurrentAttributeLength)
                    sHexData = sHexData & Hex(Data(BytCounter + CurrentAttributeLength)) & " "
                Next
                mydebug.message("a", "Parse.Hex Of Proxy State=" & sHexData)
            ElseIf AttributeNumber(AttributeCount) = 24 Then 'state attribute
                mydebug.message("a", "Parse.Attribute State Found")
                ' Each byte becomes one character via Chr.
                Dim sState As String = ""
                For CurrentAttributeLength = 2 To AttributeLength(AttributeCount) - 1
                    sState = sState & Chr(Data(BytCounter + CurrentAttributeLength))
                Next
                mydebug.message("a", "Parse.sState=" & sState)
                ' Only a State starting with "SE" marks a challenge answer and provides the
                ' session key; sPassState gets the text in every case.
                If Left(sState, 2) = "SE" Then
                    bState = True
                    sSessionKey = sState
                End If
                sPassState = sState
            ElseIf AttributeNumber(AttributeCount) = 4 Then 'NAS-IP-Address
                mydebug.message("a", "Parse.Attribute  NAS IP Found")
                sPassNASIP = ""
                sHexData = ""
                Dim attributeData(AttributeLength(AttributeCount) - 3) As Byte
                For CurrentAttributeLength = 2 To AttributeLength(AttributeCount) - 1
                    attributeData(CurrentAttributeLength - 2) = Data(BytCounter + CurrentAttributeLength)
                    sHexData = sHexData & Hex(Data(BytCounter + CurrentAttributeLength)) & " "
                Next
                mydebug.message("a", "Parse.Hex Of Received NAS IP=" & sHexData)
                Dim StringEncodingUsed As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sRadiusStringEncoding)
                sPassNASIP = New System.Net.IPAddress(attributeData).ToString()

                mydebug.message("a", "Parse.sPassNASIP=" & sPassNASIP)
                bNASIP = True
            Else        'Other attributes
                mydebug.message("a", "Parse.Other Attribute Found")
                ' iOtherAttributeStartPos is the running end of the collected bytes: a first
                ' attribute of length 6 fills 0 to 5, and a following one of length 3 fills 6 to
                ' 8.
                Dim iNewArraySize As Int32 = iOtherAttributeStartPos + AttributeLength(AttributeCount)
                mydebug.message("a", "Parse.Resizing bytRadiusAttOther to " & iNewArraySize)
                sHexData = ""
                ' ReDim Preserve keeps earlier attributes while the array grows; the first resize
                ' overwrites the initial zero byte.
                ReDim Preserve bytRadiusAttOther(iNewArraySize - 1)
                For CurrentAttributeLength = 0 To AttributeLength(AttributeCount) - 1
                    bytRadiusAttOther(iOtherAttributeStartPos + CurrentAttributeLength) = Data(BytCounter + CurrentAttributeLength)
                    If CurrentAttributeLength > 1 Then
                        sHexData = sHexData & Hex(Data(BytCounter + CurrentAttributeLength)) & " "
                    End If
                Next
                mydebug.message("a", "Parse.Hex Of Attribute Value=" & sHexData)
                iOtherAttributeStartPos = iNewArraySize
            End If
            ' Moves to the next attribute by the full attribute length.
            BytCounter = BytCounter + AttributeLength(AttributeCount)
        End While

        If bDebug = True Then
            sHexData = ""
            For CurrentAttributeLength = 0 To bytRadiusAttOther.Length - 1
                sHexData = sHexData & Hex(bytRadiusAttOther(CurrentAttributeLength)) & " "
            Next
            mydebug.message("a", "Parse.Hex Of Other Attribute Data=" & sHexData)
        End If


        ' A user name is always required; a password is also required unless the environment
        ' allows requests without one.
        If gotuser = True Then
            If bGotPassdwHash = True OrElse env.bRadiusPasswordNotRequired Then
                Return Nothing
            End If
        End If
        Return "Radius data has no userid or password: You must use PAP only in your VPN settings"

WARNINGERROR:
        If Err.Number <> 0 Then
            mydebug.message("a", "Parse.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Recovers the PAP password: block 1 is the first hidden block XOR MD5(secret + request
    ''' authenticator), and each later block is its hidden block XOR MD5(secret + previous hidden
    ''' block). At most four blocks (64 bytes) are decoded, and zero padding is dropped. With no
    ''' password attribute it returns "".
    ''' </summary>
    Private Function getpasscode() As String
        On Error GoTo WWARNINGERROR
        If bGotPassdwHash = False Then
            mydebug.message("a", "getpasscode.no password attribute found, returning a blank password")
            Return ""
        End If

        ' One MD5 provider is reused for every block and cleared at the end.
        Dim MD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        ' The secret length in characters sets the split point in the hash input; the secret's
        ' bytes are taken from its UTF-8 form.
        Dim LenSharedsecret As Integer = Len(sSharedSecret)
        Dim PassForm(LenSharedsecret) As Byte
        Dim EncryptionEngine As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sRadiusStringEncoding)
        PassForm = System.Text.Encoding.UTF8.GetBytes(sSharedSecret)
        Dim passform1(LenSharedsecret + 15) As Byte
        Dim i As Int16
        ' Builds secret followed by the request authenticator as the input for the first block's
        ' hash.
        For i = 0 To LenSharedsecret + 15

            If i < LenSharedsecret Then
                passform1(i) = PassForm(i)
            Else
                passform1(i) = bytAuthenticator(i - LenSharedsecret)
            End If
        Next

        Dim sHashedData() As Byte = MD5.ComputeHash(passform1)

        Dim A(15), passwdlessthan16(-1), B(15), passwordmerged2(-1), C(15), passwordmerged3(-1), D(15), passwordmerged4(-1) As Byte

        ' A byte that decodes to zero is not stored, so the array grows only up to the last
        ' non-zero byte. For the password "abc", the bytes 61 62 63 plus 13 zeros give a
        ' three-byte array.
        For i = 0 To 15
            A(i) = sHashedData(i) Xor BytPasswdHash(i)
            If A(i) > 0 Then
                ReDim Preserve passwdlessthan16(i)
                passwdlessthan16(i) = A(i)
            End If
        Next


        Dim passwordmerged As String
        passwordmerged = New String(EncryptionEngine.GetChars(passwdlessthan16))
        mydebug.message("a", "getpasscode.First 16 bytes of Pin/Passcode length=" & Len(passwordmerged))
        mydebug.message("a", "getpasscode.PasswdHash Length=" & iPasswdLength)
        ' Counts how many blocks carry data, which decides how the blocks are joined below; it
        ' stays 1 for a single-block password.
        Dim iPassOffSet As Int32 = 1

        ' Later blocks are decoded only when the hidden value is longer than one block.
        If iPasswdLength > 16 Then
            Dim k As Int16
            ' The hash input for block 2 is the secret plus the first hidden block, not the
            ' authenticator.
            For k = 0 To LenSharedsecret + 15 'combine shared secret and previous password block
                If k < LenSharedsecret Then
                    passform1(k) = PassForm(k)
                Else
                    passform1(k) = BytPasswdHash(k - LenSharedsecret)
                End If
            Next

            sHashedData = MD5.ComputeHash(passform1)

            Dim bXORDataExists As Boolean = False
            For i = 0 To 15
                B(i) = sHashedData(i) Xor BytPasswdHash(i + 16)
                If B(i) > 0 Then
                    bXORDataExists = True
                    ReDim Preserve passwordmerged2(i)
                    passwordmerged2(i) = B(i)
                End If
            Next

            Dim Chars() As Char = EncryptionEngine.GetChars(passwordmerged2)
            mydebug.message("a", "getpasscode.Second 16 bytes of Pin/Passcode length=" & Chars.Length)

            ' Block 3 uses hidden bytes 16 to 31 as its chain value; its offset is taken only when
            ' block 3 decodes to data.
            If iPasswdLength > 32 Then
                For k = 0 To LenSharedsecret + 15 'combine shared secret and previous password block
                    If k < LenSharedsecret Then
                        passform1(k) = PassForm(k)
                    Else
                        passform1(k) = BytPasswdHash(k - LenSharedsecret + 16)
                    End If
                Next

                sHashedData = MD5.ComputeHash(passform1)

                Dim bXORDataExists3 As Boolean = False
                For i = 0 To 15
                    C(i) = sHashedData(i) Xor BytPasswdHash(i + 32)
                    If C(i) > 0 Then
                        bXORDataExists3 = True
                        ReDim Preserve passwordmerged3(i)
                        passwordmerged3(i) = C(i)
                    End If
                Next

                Dim Chars2() As Char = EncryptionEngine.GetChars(passwordmerged3)
                mydebug.message("a", "getpasscode.Third 16 bytes of Pin/Passcode length=" & Chars2.Length)
                If bXORDataExists3 = True Then iPassOffSet = 3
            Else
                If bXORDataExists = True Then iPassOffSet = 2
            End If


            ' Block 4 chains on hidden bytes 32 to 47 in the same way.
            If iPasswdLength > 48 Then
                For k = 0 To LenSharedsecret + 15 'combine shared secret and previous password block
                    If k < LenSharedsecret Then
                        passform1(k) = PassForm(k)
                    Else
                        passform1(k) = BytPasswdHash(k - LenSharedsecret + 32)
                    End If
                Next

                sHashedData = MD5.ComputeHash(passform1)

                Dim bXORDataExists4 As Boolean = False
                For i = 0 To 15
                    D(i) = sHashedData(i) Xor BytPasswdHash(i + 48)
                    If D(i) > 0 Then
                        bXORDataExists4 = True
                        ReDim Preserve passwordmerged4(i)
                        passwordmerged4(i) = D(i)
                    End If
                Next

                Dim Chars3() As Char = EncryptionEngine.GetChars(passwordmerged4)
                mydebug.message("a", "getpasscode.Fourth 16 bytes of Pin/Passcode length=" & Chars3.Length)
                If bXORDataExists4 = True Then iPassOffSet = 4
            End If
        End If


        '------------------------Join Passwords Together----------------------------
        Dim BytMerged() As Byte
        ' The joined byte array puts each earlier block at a 16-byte boundary, adds the last
        ' block's data and decodes the whole array with the configured encoding. Offset 1 keeps
        ' the first-block string built above.
        Select Case iPassOffSet
            Case 2
                ' Two blocks: 16 bytes plus the data length of block 2.
                ReDim BytMerged((16 + passwordmerged2.Length - 1))
                mydebug.message("a", "getpasscode.appending first password to bytmerged")
                passwdlessthan16.CopyTo(BytMerged, 0)		 'first 16 bytes
                mydebug.message("a", "getpasscode.appending second password to bytmerged")
                passwordmerged2.CopyTo(BytMerged, 16) 'second 16 bytes
                mydebug.message("a", "getpasscode.converting bytmerged to string using " & EncryptionEngine.ToString)
                passwordmerged = New [String](EncryptionEngine.GetChars(BytMerged))
                mydebug.message("a", "getpasscode.32 bytes of Pin/Passcode length=" & Len(passwordmerged))
            Case 3
                ReDim BytMerged((32 + passwordmerged3.Length - 1))
                mydebug.message("a", "getpasscode.appending first password to bytmerged")
                passwdlessthan16.CopyTo(BytMerged, 0)		 'first 16 bytes
                mydebug.message("a", "getpasscode.appending second password to bytmerged")
                passwordmerged2.CopyTo(BytMerged, 16) 'second 16 bytes
                mydebug.message("a", "getpasscode.appending third password to bytmerged")
                passwordmerged3.CopyTo(BytMerged, 32) 'third 16 bytes
                mydebug.message("a", "getpasscode.converting bytmerged to string using " & EncryptionEngine.ToString)
                passwordmerged = New [String](EncryptionEngine.GetChars(BytMerged))
                mydebug.message("a", "getpasscode.48 bytes of Pin/Passcode length=" & Len(passwordmerged))
            Case 4
                ReDim BytMerged((48 + passwordmerged4.Length - 1))
                mydebug.message("a", "getpasscode.appending first password to bytmerged")
                passwdlessthan16.CopyTo(BytMerged, 0)		 'first 16 bytes
                mydebug.message("a", "getpasscode.appending second password to bytmerged")
                passwordmerged2.CopyTo(BytMerged, 16) 'second 16 bytes
                mydebug.message("a", "getpasscode.appending third password to bytmerged")
                passwordmerged3.CopyTo(BytMerged, 32) 'third 16 bytes
                mydebug.message("a", "getpasscode.appending fourth password to bytmerged")
                passwordmerged4.CopyTo(BytMerged, 48) 'fourth 16 bytes
                mydebug.message("a", "getpasscode.converting bytmerged to string using " & EncryptionEngine.ToString)
                passwordmerged = New [String](EncryptionEngine.GetChars(BytMerged))
                mydebug.message("a", "getpasscode.64 bytes of Pin/Passcode length=" & Len(passwordmerged))
        End Select

        'clear the hashing engine
        MD5.Clear()

        ' The decoded password, including any time digits, goes to the auth object; radauth cuts
        ' off the last six characters for passback.
        getpasscode = passwordmerged
        mydebug.message("a", "getpasscode.Returning passcode of length " & Len(getpasscode))
        Exit Function
WWARNINGERROR:
        If Err.Number <> 0 Then
            mydebug.message("a", "getpasscode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Builds the reply packet for code 2 (Accept), 3 (Reject) or 11 (Challenge). It encodes
    ''' attributes into BytData, appends any Proxy-State, writes the header, then computes the
    ''' Response Authenticator as MD5 of code, identifier, length, request authenticator, attributes
    ''' and shared secret.
    ''' </summary>
    Private Function response(ByVal iCode As Int32) As Byte()
        On Error GoTo WARNINGERROR
        ' Scratch buffer for the attributes only; the header is added when the final array is
        ' built.
        Dim BytData(4096) As Byte
        Dim BytDataPos As Int32 = 0
        Dim si As String
        Dim sAttributeData As String = ""
        ' Each non-empty line is "type,vendor-sub,format,value"; field 2 picks the encoding.
        Dim AttributeItem() As String = Split(sAttLines, vbCrLf)
        Dim CurrentAttNumber As Int16
        If iCode = 2 Then 'Access-Accept
            For CurrentAttNumber = 0 To UBound(AttributeItem)
                If Len(AttributeItem(CurrentAttNumber)) > 0 Then
                    ' Stops adding lines once the buffer is nearly full, so later writes stay
                    ' inside BytData.
                    If BytDataPos > 4042 Then
                        log.Add(log.MessageType.Warning, sUserID, "Radius return data is too large truncating try shortening the number of groups returned by this user", log.AlertType.None)
                        Exit For
                    End If 'toobig
                    mydebug.message("a", "response.----------- processing attribute line " & AttributeItem(CurrentAttNumber) & " ------------")
                    sAttributeData = ""
                    Dim sAttributeValue() As String = Split(AttributeItem(CurrentAttNumber), ",")
                    'Attribute type is at 2
                    mydebug.message("a", "response.attribute type=" & sAttributeValue(2))
                    Select Case sAttributeValue(2)
                        Case "1"        'send a constant
                            ' Type 26 is Vendor-Specific: 26, total length, the 4-byte vendor ID
                            ' in big-endian order (GetBytes is little-endian, so it is written in
                            ' reverse), sub-type, sub-length, then the value. For example,
                            ' "26,100-3,1,5" gives 1A 0C 00 00 00 64 03 06 00 00 00 05.
                            If sAttributeValue(0) = 26 Then   'this is a 32bit attribute with a vendorID
                                mydebug.message("a", "response.This is a 32bit Number with VenderID")
                                Dim iVID As Int32 = Left(sAttributeValue(1), InStr(sAttributeValue(1), "-") - 1)
                                mydebug.message("a", "response.iVID=" & iVID)
                                Dim bytVendorID(3) As Byte
                                bytVendorID = BitConverter.GetBytes(iVID)
                                Dim iSubID As Int16 = Mid(sAttributeValue(1), InStr(sAttributeValue(1), "-") + 1)
                                mydebug.message("a", "response.iVenderNum=" & iSubID)
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                BytData(BytDataPos + 1) = 12
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                BytData(BytDataPos + 2) = bytVendorID(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                BytData(BytDataPos + 3) = bytVendorID(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                BytData(BytDataPos + 4) = bytVendorID(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                BytData(BytDataPos + 5) = bytVendorID(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                BytData(BytDataPos + 6) = iSubID
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 6)) & " "
                                BytData(BytDataPos + 7) = 6
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 7)) & " "
                                BytData(BytDataPos + 8) = 0
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 8)) & " "
                                BytData(BytDataPos + 9) = 0
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 9)) & " "
                                BytData(BytDataPos + 10) = 0
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 10)) & " "
                                ' Only the low byte is set from the line's value, so constants
                                ' must fit in 0 to 255.
                                BytData(BytDataPos + 11) = sAttributeValue(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 11)) & " "
                                BytDataPos = BytDataPos + 12
                            Else
                                mydebug.message("a", "response.This is a 32bit Number without a VenderID")
                                ' A plain integer attribute is type, length 6, then three zero
                                ' bytes and the value byte: "76,,1,0" gives 4C 06 00 00 00 00.
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                BytData(BytDataPos + 1) = 6
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                BytData(BytDataPos + 2) = 0
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                BytData(BytDataPos + 3) = 0
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                BytData(BytDataPos + 4) = 0
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                BytData(BytDataPos + 5) = sAttributeValue(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                BytDataPos = BytDataPos + 6
                            End If
                        Case "2"        'Send a string attribute with vendorID
                            ' The value is everything after the third comma: the first Mid drops
                            ' the type, and the second skips the vendor field plus the one-digit
                            ' format and its comma. For "25,,2,a,b" this gives "a,b", keeping the
                            ' commas.
                            Dim AttributeStringValue As String = Mid(AttributeItem(CurrentAttNumber), InStr(AttributeItem(CurrentAttNumber), ",") + 1)
                            AttributeStringValue = Mid(AttributeStringValue, InStr(AttributeStringValue, ",") + 3)
                            mydebug.message("a", "response.attribute string value=" & AttributeStringValue)
                            Dim sArrayData As Byte()
                            ReDim sArrayData(AttributeStringValue.Length)
                            sArrayData = System.Text.UTF8Encoding.UTF8.GetBytes(AttributeStringValue)
                            ' A Vendor-Specific attribute adds 8 header bytes and a plain one adds
                            ' 2, and the total must fit a one-byte length, so too-long values are
                            ' skipped and logged.
                            If (sAttributeValue(0) = 26 AndAlso sArrayData.Length + 8 > 255) OrElse sArrayData.Length + 2 > 255 Then
                                log.Add(log.MessageType.Warning, sUserID, "Radius attribute value is too long for a single attribute, skipping it", log.AlertType.None)
                                Continue For
                            End If
                            ' Stops adding attributes before this one would pass the buffer's
                            ' limit.
                            If BytDataPos + UBound(sArrayData) + 9 > 4054 Then
                                log.Add(log.MessageType.Warning, sUserID, "Radius return data is too large truncating try shortening the number of groups returned by this user", log.AlertType.None)
                                Exit For
                            End If
                            If sAttributeValue(0) = 26 Then 'this is a 32bit attribute with a vendorID
                                mydebug.message("a", "response.attribut string value requires vendorID adding")
                                Dim iVID As Int32 = Left(sAttributeValue(1), InStr(sAttributeValue(1), "-") - 1)
                                Dim bytVendorID(3) As Byte
                                bytVendorID = BitConverter.GetBytes(iVID)
                                Dim iSubID As Int16 = Mid(sAttributeValue(1), InStr(sAttributeValue(1), "-") + 1)
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                ' The outer length is the value byte count plus 8, and the vendor
                                ' sub-length is the count plus 2.
                                BytData(BytDataPos + 1) = UBound(sArrayData) + 9
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                BytData(BytDataPos + 2) = bytVendorID(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                BytData(BytDataPos + 3) = bytVendorID(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                BytData(BytDataPos + 4) = bytVendorID(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                BytData(BytDataPos + 5) = bytVendorID(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                BytData(BytDataPos + 6) = iSubID
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 6)) & " "
                                BytData(BytDataPos + 7) = UBound(sArrayData) + 3
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 7)) & " "
                                Dim iDataCounter As Int16

                                For iDataCounter = 0 To sArrayData.Length - 1
                                    BytData(BytDataPos + iDataCounter + 8) = sArrayData(iDataCounter)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + iDataCounter + 8)) & " "
                                Next iDataCounter
                                BytDataPos = BytDataPos + UBound(sArrayData) + 9
                            Else
                                mydebug.message("a", "response.attribut string value doesn't require vendorID")
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                ' A plain string attribute is type, value length plus 2, then the
                                ' UTF-8 bytes.
                                BytData(BytDataPos + 1) = UBound(sArrayData) + 3
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "

                                Dim iDataCounter As Int16
                                For iDataCounter = 0 To sArrayData.Length - 1
                                    BytData(BytDataPos + iDataCounter + 2) = sArrayData(iDataCounter)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + iDataCounter + 2)) & " "
                                Next iDataCounter
                                BytDataPos = BytDataPos + UBound(sArrayData) + 3
                            End If
                        Case "3"        'send an IP Address with VendorID
                            ' Each of the four dotted parts becomes one byte through implicit
                            ' conversion; anything other than four parts is skipped.
                            Dim ipvalue() As String = Split(sAttributeValue(3), ".")
                            If UBound(ipvalue) <> 3 Then
                                mydebug.message("a", "response.invalid IP Address data, doesn't have 3 dots")
                                log.Add(log.MessageType.Warning, "N/A", "Attribute " & _
                                 sAttributeValue(0) & " has an invalid IP address format must contain 3 dots", log.AlertType.None)
                                Continue For
                            Else
                                If sAttributeValue(0) = 26 Then 'this is a 32bit attribute with a vendorID
                                    mydebug.message("a", "response.attribute requires an IP Address value with VendorID added")
                                    Dim iVID As Int32 = Left(sAttributeValue(1), InStr(sAttributeValue(1), "-") - 1)
                                    Dim bytVendorID(3) As Byte
                                    bytVendorID = BitConverter.GetBytes(iVID)
                                    Dim iSubID As Int16 = Mid(sAttributeValue(1), InStr(sAttributeValue(1), "-") + 1)
                                    BytData(BytDataPos) = sAttributeValue(0)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                    BytData(BytDataPos + 1) = 12
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                    BytData(BytDataPos + 2) = bytVendorID(3)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                    BytData(BytDataPos + 3) = bytVendorID(2)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                    BytData(BytDataPos + 4) = bytVendorID(1)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                    BytData(BytDataPos + 5) = bytVendorID(0)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                    BytData(BytDataPos + 6) = iSubID
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 6)) & " "
                                    BytData(BytDataPos + 7) = 6
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 7)) & " "
                                    BytData(BytDataPos + 8) = ipvalue(0)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 8)) & " "
                                    BytData(BytDataPos + 9) = ipvalue(1)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 9)) & " "
                                    BytData(BytDataPos + 10) = ipvalue(2)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 10)) & " "
                                    BytData(BytDataPos + 11) = ipvalue(3)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 11)) & " "
                                    BytDataPos = BytDataPos + 12
                                Else
                                    mydebug.message("a", "response.attribute requires an IP Address value without VendorID")
                                    BytData(BytDataPos) = sAttributeValue(0)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                    BytData(BytDataPos + 1) = 6
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                    BytData(BytDataPos + 2) = ipvalue(0)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                    BytData(BytDataPos + 3) = ipvalue(1)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                    BytData(BytDataPos + 4) = ipvalue(2)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                    BytData(BytDataPos + 5) = ipvalue(3)
                                    sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                    BytDataPos = BytDataPos + 6
                                End If
                            End If
                        ' Formats 4 to 6 treat the text after the third comma as an LDAP attribute
                        ' name and read it from the user's entry (sDN in sDomainNumber) as set in
                        ' radauth. An "ERR," result or an empty value skips the attribute.
                        Case "4"			'LDAP attribute that requires vendorID
                            Dim LDAPattributeName As String = Mid(AttributeItem(CurrentAttNumber), InStr(AttributeItem(CurrentAttNumber), ",") + 1)
                            LDAPattributeName = Mid(LDAPattributeName, InStr(LDAPattributeName, ",") + 3)
                            mydebug.message("a", "response.LDAP attribute name=" & LDAPattributeName)
                            Dim sAttributeStringValue As String
                            'Lookup LDAPattributeName;return a string value
                            seldap.remoteldap(sDomainNumber)
                            ' The lookup runs against the authenticated user's DN, so these
                            ' formats depend on radauth having stored sDN before calling response.
                            sAttributeStringValue = seldap.getoneproperty(sDN, LDAPattributeName)
                            mydebug.message("a", "response.attribute string value=" & sAttributeStringValue)
                            If Left(sAttributeStringValue, 4) = "ERR," Then
                                log.Add(log.MessageType.Warning, "N/A", "Failed to lookup LDAP Attribute " & LDAPattributeName & sAttributeStringValue, log.AlertType.None)
                                Exit Select
                            End If
                            If sAttributeStringValue = "" Then
                                Exit Select
                            End If
                            Dim sArrayData As Byte()
                            ReDim sArrayData(sAttributeStringValue.Length)
                            sArrayData = System.Text.UTF8Encoding.UTF8.GetBytes(sAttributeStringValue)
                            ' Uses the same size guard as format 2, though there is no 255-byte
                            ' check on the value here.
                            If BytDataPos + UBound(sArrayData) + 9 > 4054 Then
                                log.Add(log.MessageType.Warning, sUserID, "Radius return data is too large truncating try shortening the number of groups returned by this user", log.AlertType.None)
                                Exit For
                            End If
                            If sAttributeValue(0) = 26 Then	'this is a 32bit attribute with a vendorID
                                mydebug.message("a", "response.attribute string value requires vendorID adding")
                                Dim iVID As Int32 = Left(sAttributeValue(1), InStr(sAttributeValue(1), "-") - 1)
                                Dim bytVendorID(3) As Byte
                                bytVendorID = BitConverter.GetBytes(iVID)
                                Dim iSubID As Int16 = Mid(sAttributeValue(1), InStr(sAttributeValue(1), "-") + 1)
                                BytData(BytDataPos) = sAttributeValue(0)
                                BytData(BytDataPos + 1) = UBound(sArrayData) + 9
                                BytData(BytDataPos + 2) = bytVendorID(3)
                                BytData(BytDataPos + 3) = bytVendorID(2)
                                BytData(BytDataPos + 4) = bytVendorID(1)
                                BytData(BytDataPos + 5) = bytVendorID(0)
                                BytData(BytDataPos + 6) = iSubID
                                BytData(BytDataPos + 7) = UBound(sArrayData) + 3
                                Dim iDataCounter As Int16
                                For iDataCounter = 0 To sArrayData.Length - 1
                                    BytData(BytDataPos + iDataCounter + 8) = sArrayData(iDataCounter)
                                Next iDataCounter

                                sAttributeData = BitConverter.ToString(BytData, BytDataPos, sArrayData.Length + 8)
                                BytDataPos = BytDataPos + UBound(sArrayData) + 9
                            Else
                                mydebug.message("a", "response.attribute string value doesn't require vendorID")
                                BytData(BytDataPos) = sAttributeValue(0)
                                BytData(BytDataPos + 1) = UBound(sArrayData) + 3
                                Dim iDataCounter As Int16
                                For iDataCounter = 0 To sArrayData.Length - 1
                                    BytData(BytDataPos + iDataCounter + 2) = sArrayData(iDataCounter)
                                Next iDataCounter
                                sAttributeData = BitConverter.ToString(BytData, BytDataPos, sArrayData.Length + 2)
                                BytDataPos = BytDataPos + UBound(sArrayData) + 3
                            End If
                        Case "5"		'LDAP attribute that is an IP address
                            Dim LDAPattributeName As String = Mid(AttributeItem(CurrentAttNumber), InStr(AttributeItem(CurrentAttNumber), ",") + 1)
                            LDAPattributeName = Mid(LDAPattributeName, InStr(LDAPattributeName, ",") + 3)
                            mydebug.message("a", "response.LDAP attribute name=" & LDAPattributeName)
                            Dim sAttributeStringValue As String
                            seldap.remoteldap(sDomainNumber)
                            sAttributeStringValue = seldap.getoneproperty(sDN, LDAPattributeName)
                            mydebug.message("a", "response.attribute string value=" & sAttributeStringValue)
                            If Left(sAttributeStringValue, 4) = "ERR," Then
                                log.Add(log.MessageType.Warning, "N/A", "Failed to lookup LDAP Attribute " & LDAPattributeName & sAttributeStringValue, log.AlertType.None)
                                Exit Select
                            End If
                            If sAttributeStringValue = "" Then
                                Exit Select
                            End If
                            ' Same encoding as format 3, but the dotted address comes from LDAP.
                            Dim ipvalue() As String = Split(sAttributeStringValue, ".")
                            If UBound(ipvalue) <> 3 Then
                                mydebug.message("a", "response.invalid IP Address data, doesn't have 3 dots")
                                log.Add(log.MessageType.Warning, "N/A", "Attribute " & _
                                 sAttributeValue(0) & " has an invalid IP address format must contain 3 dots", log.AlertType.None)
                                Continue For
                            End If
                            If sAttributeValue(0) = 26 Then 'this is a 32bit attribute with a vendorID
                                mydebug.message("a", "response.attribute requires an IP Address value with VendorID added")
                                Dim iVID As Int32 = Left(sAttributeValue(1), InStr(sAttributeValue(1), "-") - 1)
                                Dim bytVendorID(3) As Byte
                                bytVendorID = BitConverter.GetBytes(iVID)
                                Dim iSubID As Int16 = Mid(sAttributeValue(1), InStr(sAttributeValue(1), "-") + 1)
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                BytData(BytDataPos + 1) = 12
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                BytData(BytDataPos + 2) = bytVendorID(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                BytData(BytDataPos + 3) = bytVendorID(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                BytData(BytDataPos + 4) = bytVendorID(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                BytData(BytDataPos + 5) = bytVendorID(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                BytData(BytDataPos + 6) = iSubID
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 6)) & " "
                                BytData(BytDataPos + 7) = 6
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 7)) & " "
                                BytData(BytDataPos + 8) = ipvalue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 8)) & " "
                                BytData(BytDataPos + 9) = ipvalue(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 9)) & " "
                                BytData(BytDataPos + 10) = ipvalue(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 10)) & " "
                                BytData(BytDataPos + 11) = ipvalue(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 11)) & " "
                                BytDataPos = BytDataPos + 12
                            Else
                                mydebug.message("a", "response.attribute requires an IP Address value without VendorID")
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                BytData(BytDataPos + 1) = 6
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                BytData(BytDataPos + 2) = ipvalue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                BytData(BytDataPos + 3) = ipvalue(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                BytData(BytDataPos + 4) = ipvalue(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                BytData(BytDataPos + 5) = ipvalue(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                BytDataPos = BytDataPos + 6
                            End If
                        ' The LDAP value is converted to a 32-bit integer, and its little-endian
                        ' bytes are written in reverse so the number goes out big-endian: 258
                        ' gives 00 00 01 02.
                        Case "6"		'LDAP attribute that is a number
                            Dim LDAPattributeName As String = Mid(AttributeItem(CurrentAttNumber), InStr(AttributeItem(CurrentAttNumber), ",") + 1)
                            LDAPattributeName = Mid(LDAPattributeName, InStr(LDAPattributeName, ",") + 3)
                            mydebug.message("a", "response.LDAP attribute name=" & LDAPattributeName)
                            Dim sAttributeStringValue As String
                            'Lookup LDAPattributeName;return a string value
                            seldap.remoteldap(sDomainNumber)
                            sAttributeStringValue = seldap.getoneproperty(sDN, LDAPattributeName)
                            mydebug.message("a", "response.attribute string value=" & sAttributeStringValue)
                            If Left(sAttributeStringValue, 4) = "ERR," Then
                                log.Add(log.MessageType.Warning, "N/A", "Failed to lookup LDAP Attribute " & LDAPattributeName & sAttributeStringValue, log.AlertType.None)
                                Exit Select
                            End If
                            If sAttributeStringValue = "" Then
                                Exit Select
                            End If
                            Dim iAttributeValue As Int32 = sAttributeStringValue
                            Dim bytarray(3) As Byte
                            bytarray = BitConverter.GetBytes(iAttributeValue)
                            If sAttributeValue(0) = 26 Then	'this is a 32bit attribute with a vendorID
                                mydebug.message("a", "response.This is a 32bit Number with VenderID")
                                Dim iVID As Int32 = Left(sAttributeValue(1), InStr(sAttributeValue(1), "-") - 1)
                                mydebug.message("a", "response.iVID=" & iVID)
                                Dim bytVendorID(3) As Byte
                                bytVendorID = BitConverter.GetBytes(iVID)
                                Dim iSubID As Int16 = Mid(sAttributeValue(1), InStr(sAttributeValue(1), "-") + 1)
                                mydebug.message("a", "response.iVenderNum=" & iSubID)
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                BytData(BytDataPos + 1) = 12
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                BytData(BytDataPos + 2) = bytVendorID(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                BytData(BytDataPos + 3) = bytVendorID(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                BytData(BytDataPos + 4) = bytVendorID(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                BytData(BytDataPos + 5) = bytVendorID(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                BytData(BytDataPos + 6) = iSubID
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 6)) & " "
                                BytData(BytDataPos + 7) = 6
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 7)) & " "
                                BytData(BytDataPos + 8) = bytarray(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 8)) & " "
                                BytData(BytDataPos + 9) = bytarray(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 9)) & " "
                                BytData(BytDataPos + 10) = bytarray(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 10)) & " "
                                BytData(BytDataPos + 11) = bytarray(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 11)) & " "
                                BytDataPos = BytDataPos + 12
                            Else
                                mydebug.message("a", "response.This is a 32bit Number without a VenderID")
                                BytData(BytDataPos) = sAttributeValue(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                                BytData(BytDataPos + 1) = 6
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                                BytData(BytDataPos + 2) = bytarray(3)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                                BytData(BytDataPos + 3) = bytarray(2)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                                BytData(BytDataPos + 4) = bytarray(1)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                                BytData(BytDataPos + 5) = bytarray(0)
                                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                                BytDataPos = BytDataPos + 6
                            End If
                        Case Else        'Other Attribute Format
                            mydebug.message("a", "response.!!!!!! Unknown attribute format type !!!!!!!!")
                    End Select
                    mydebug.message("a", "response.Hex This Attribute=" & sAttributeData)
                End If

            Next CurrentAttNumber
        ElseIf iCode = 11 Then		'Access-Challenge
            '------------------------------ STATE TO RETURN -----------------------------------------
            mydebug.message("a", "response.attribute string value=" & sReplyMessage)
            ' The challenge carries Reply-Message (type 18) with the UTF-8 prompt text; "Enter
            ' code" is 10 bytes and so gets length 12.
            Dim sArrayData As Byte()
            ReDim sArrayData(sReplyMessage.Length)
            sArrayData = System.Text.UTF8Encoding.UTF8.GetBytes(sReplyMessage)
            BytData(BytDataPos) = 18
            sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
            BytData(BytDataPos + 1) = UBound(sArrayData) + 3
            sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
            Dim iDataCounter As Int16
            For iDataCounter = 0 To UBound(sArrayData)
                BytData(BytDataPos + iDataCounter + 2) = sArrayData(iDataCounter)
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + iDataCounter + 2)) & " "
            Next iDataCounter
            BytDataPos = BytDataPos + UBound(sArrayData) + 3
            mydebug.message("a", "response.Hex This Attribute=" & sAttributeData)

            '----------------------- SESSION KEY -------------------------------------------------------
            Dim sStateToReturn As String = sNewSessionKey
            ' State (type 24) returns the session key, and Parse sees it again on the next
            ' request.
            mydebug.message("a", "response.attribute string value=" & sStateToReturn)

            ReDim sArrayData(sStateToReturn.Length)
            sArrayData = System.Text.UTF8Encoding.UTF8.GetBytes(sStateToReturn)
            BytData(BytDataPos) = 24
            sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
            BytData(BytDataPos + 1) = UBound(sArrayData) + 3
            sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
            For iDataCounter = 0 To UBound(sArrayData)
                BytData(BytDataPos + iDataCounter + 2) = sArrayData(iDataCounter)
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + iDataCounter + 2)) & " "
            Next iDataCounter
            BytDataPos = BytDataPos + UBound(sArrayData) + 3
            mydebug.message("a", "response.Hex This Attribute=" & sAttributeData)

            '----------------------- HIDE ENTRY BOX ------------------------------------------------
            mydebug.message("a", "response.bHideEntryBox=" & bHideEntryBox)
            ' When the auth object asks for a hidden entry box, a type 76 attribute with value 0
            ' is added.
            If bHideEntryBox = True Then
                Dim sAttributeValue() As String = Split("76,,1,0", ",")
                BytData(BytDataPos) = sAttributeValue(0)
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                BytData(BytDataPos + 1) = 6
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 1)) & " "
                BytData(BytDataPos + 2) = 0
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 2)) & " "
                BytData(BytDataPos + 3) = 0
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 3)) & " "
                BytData(BytDataPos + 4) = 0
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 4)) & " "
                BytData(BytDataPos + 5) = sAttributeValue(3)
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos + 5)) & " "
                BytDataPos = BytDataPos + 6
                mydebug.message("a", "response.Hex This Attribute=" & sAttributeData)
            End If
        End If
        'now add the proxystate 
        'RFC2865, page 33 & 34
        If iProxyStateLength > 0 Then
            ' Every Proxy-State received is echoed at the end of the attributes, whatever the
            ' reply code.
            Dim iProxyCounter As Int16
            sAttributeData = ""
            For iProxyCounter = 0 To iProxyStateLength - 1
                BytData(BytDataPos) = BytProxyState(iProxyCounter)
                sAttributeData = sAttributeData & Hex(BytData(BytDataPos)) & " "
                BytDataPos = BytDataPos + 1
            Next iProxyCounter
            mydebug.message("a", "response.Hex ProxyState Attribute=" & sAttributeData)
        End If

        ' Total length is the 20-byte header plus the attribute bytes: 38 attribute bytes give 58.
        Dim BytNewLength As Int32 = BytDataPos + 20				'Find the new return packet Length
        mydebug.message("a", "response.Lenght of new return packet=" & BytNewLength)

        Dim BytP(BytNewLength - 1) As Byte
        BytP(0) = iCode

        BytP(1) = bytIdentifier

        ' Writes the length big-endian; 300 gives 01 2C. The branch for values under 256 produces
        ' the same bytes.
        If BytNewLength < 256 Then
            BytP(2) = 0
            BytP(3) = BytNewLength
        Else
            BytP(2) = (BytNewLength \ 256)
            BytP(3) = (BytNewLength Mod 256)
        End If
        ' The shared secret is appended to the hash input in its UTF-8 form.
        Dim LenSharedsecret As Int32 = Len(sSharedSecret)
        Dim PassForm(LenSharedsecret) As Byte
        Dim Md5Provider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        PassForm = System.Text.Encoding.UTF8.GetBytes(sSharedSecret)
        ' Hash input: code, identifier and length from the new header, the 16 request
        ' authenticator bytes in place of the reply authenticator, the attributes, then the
        ' secret.
        Dim bytToHash(19 + BytDataPos + LenSharedsecret) As Byte
        Dim i As Int32
        For i = 0 To 19 + BytDataPos + LenSharedsecret		'We are working from byte zero here
            If i < 4 Then
                bytToHash(i) = BytP(i)
            ElseIf i < 20 Then
                bytToHash(i) = bytAuthenticator(i - 4)
            ElseIf i < 20 + BytDataPos Then
                bytToHash(i) = BytData(i - 20)
            Else
                bytToHash(i) = PassForm(i - (20 + BytDataPos))
            End If
        Next i

        ' The MD5 digest becomes the Response Authenticator that the NAS checks with the same
        ' secret.
        Dim bytHash() As Byte = Md5Provider.ComputeHash(bytToHash)

        si = ""
        For i = 0 To UBound(bytHash)
            si = si + Hex(bytHash(i)) & " "
        Next i
        mydebug.message("a", "response.Hex Hashed Data =" & si)


        Md5Provider.Clear()

        ' Packet bytes 4 to 19 receive the digest in place of the request authenticator.
        For i = 4 To 19
            BytP(i) = bytHash(i - 4)
        Next i
        si = ""
        ' Attributes follow the 20-byte header.
        For i = 20 To 19 + BytDataPos
            BytP(i) = BytData(i - 20)
            si = si + Hex(BytData(i - 20)) & " "
        Next i
        mydebug.message("a", "response.Hex Attribute Data =" & si)

        Return BytP

WARNINGERROR:
        If Err.Number <> 0 Then
            mydebug.message("a", "response.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    Private Function getfile(ByRef sFile As String) As String
        Dim sr As StreamReader = New StreamReader(sFile)
        mydebug.message("a", "getfile.opening file " & sFile)
        Dim sText As String = sr.ReadToEnd
        sr.Close()
        Return sText
    End Function

End Class
