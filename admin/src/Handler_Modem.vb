' Drives an SMS gateway through an AT-command modem, reached either over a serial port through the
' SerialNET library or over a plain TCP socket. Settings come in through do_readsetting and go out
' through do_writeconfig. do_init opens the link, probes the modem with AT, runs the SIM, signal
' and network checks in common_connect, then selects PDU or text mode. do_send waits for a lock
' file in the gateway temp directory and takes it, optionally reopens and rechecks the link, and
' then runs the AT+CMGF and AT+CMGS exchange, polling for OK, ">" or ERROR. All I/O passes through
' open, write, read and close, which branch on the handler type, and both entry points clear the
' lock before returning.
Imports SerialNET
Imports System.Net.Sockets
Imports System.IO

Friend Class Handler_Modem
    Inherits Handler

    ''' <summary>
    ''' Serial port object: Nothing until open_com creates it, and set back to Nothing by close, so
    ''' open_com can tell whether an earlier port must be shut first.
    ''' </summary>
    Dim port As SerialNET.Port = Nothing

    ''' <summary>
    ''' TCP link used when the type is MODEMIP; open_tcp sets it and close releases it and resets it
    ''' to Nothing.
    ''' </summary>
    Dim tcp As System.Net.Sockets.TcpClient
    Dim tcpstream As System.Net.Sockets.NetworkStream

    Friend sBaudrate As String = ""
    Friend sFlowControl As String = ""
    Friend sCommport As String = ""
    Friend sRetry As String
    Friend sRetryDelay As String
    Friend bPDU As Boolean
    ''' <summary>
    ''' Held in plain text in memory: do_readsetting decrypts the stored value and do_writeconfig
    ''' encrypts it again. An empty string means no PIN is configured.
    ''' </summary>
    Friend sPIN As String = ""
    Friend sModemHost As String
    Friend iModemPort As Integer
    Friend bTelnet As Boolean = False
    ''' <summary>
    ''' When set, text-mode sends add a leading "+" to destinations that lack one; PDU sends are not
    ''' affected.
    ''' </summary>
    Friend bPlus As Boolean = False

    ''' <summary>
    ''' Filled in do_init after a successful initialisation as 8 rows of 16 characters.
    ''' </summary>
    Dim strGSMTable As String = ""
    Dim strExtendedTable As String = ""

    '---- tmp directory stuff
    Dim smsgateway_tmp_dir As datadir

    '##################################################################################
    Protected Overloads Sub debug(ByRef s As String)
        ' Tags every line from this handler so modem traffic can be told apart from other handlers
        ' in the shared debug output.
        MyBase.debug("<MODEM>   " & s)
    End Sub
    '##################################################################################
    Protected Overrides Function do_readsetting(ByVal key As String, ByVal value As String) As Boolean
        ' A parse failure, e.g. "PDU" set to "yes" so Boolean.Parse throws, is logged by the
        ' handler below. Resume Next then continues past the failed assignment, so the field keeps
        ' its old value and the key still counts as handled.
        On Error GoTo ErrorHandler
        '################################################################################
        Select Case key
            Case "PDU"
                bPDU = Boolean.Parse(value)
            Case "PIN"
                sPIN = value
                ' Decryption runs only on a non-empty value, so an empty PIN setting stays empty
                ' and common_connect treats the SIM as having no PIN to enter.
                If sPIN.Length > 0 Then
                    sPIN = decrypt(value, Nothing)
                End If

            Case "Plus"
                bPlus = Boolean.Parse(value)

                'Modem
            Case "BaudRate"
                sBaudrate = value
            Case "FlowControl"
                sFlowControl = value
            Case "CommPort"
                sCommport = value


                'IP Modem
            Case "ModemHost"
                sModemHost = value
            Case "ModemPort"
                iModemPort = Integer.Parse(value)
            Case "Telnet"
                bTelnet = Boolean.Parse(value)

            ' Unrecognised keys return False; every key matched above returns True.
            Case Else
                'rubbish
                Return False
        End Select
        Return True

ErrorHandler:
        ' Err.Number is non-zero only when an error was raised, which is the only case that is
        ' logged and resumed.
        If Err.Number Then
            Dim s As String
            s = "---------- WARNING ERROR do_readsetting() " & Err.Description & CStr(Err.Number)
            debug(s)
            Resume Next
        End If
    End Function

    '##################################################################################
    Protected Overrides Function do_writeconfig(ByRef buffer As String, ByVal prefix As String) As Boolean
        On Error GoTo ErrorHandler

        'do com port bits first so they are together
        Dim skey As String
        Dim sval As String
        ' The serial keys are written only for the MODEM type. Every other type writes host and
        ' port instead, so a MODEMIP config never carries CommPort, BaudRate or FlowControl.
        If (Me.type = HandlerType.MODEM) Then
            skey = "CommPort" : writeline(buffer, prefix, skey, sCommport)
            skey = "BaudRate" : writeline(buffer, prefix, skey, sBaudrate)
            skey = "FlowControl" : writeline(buffer, prefix, skey, sFlowControl)

        Else
            skey = "ModemHost" : writeline(buffer, prefix, skey, sModemHost)
            skey = "ModemPort" : sval = iModemPort.ToString() : writeline(buffer, prefix, skey, sval)

        End If

            skey = "PDU" : sval = bPDU.ToString() : writeline(buffer, prefix, skey, sval)

        ' The PIN key is left out entirely when no PIN is set, which matches do_readsetting
        ' leaving sPIN empty when the key is absent.
        If sPIN.Length > 0 Then
            skey = "PIN" : sval = encrypt(sPIN, Nothing) : writeline(buffer, prefix, skey, sval)
        End If
        skey = "Plus" : sval = bPlus.ToString() : writeline(buffer, prefix, skey, sval)

        Return True

ErrorHandler:
        If Err.Number Then
            Dim s As String
            s = "---------- WARNING ERROR do_writeconfig() " & Err.Description & CStr(Err.Number)
            debug(s)
            Resume Next
        End If
    End Function

    Private Function lockfilename() As String
        ' The lock name includes this handler's desc, so handlers with different descriptions use
        ' separate lock files in the same temp directory.
        lockfilename = "LOCKED_" & desc
    End Function
    Private Function setlock(ByVal contents As String) As Boolean
        On Error GoTo ErrorHandler
        Dim filename As String = lockfilename()
        Dim s As String = "setlock: Creating " & filename & " file in " & smsgateway_tmp_dir.path
        debug(s)
        ' The contents only identify who took the lock; checklock treats the file's mere existence
        ' as the lock and reads the contents just for logging.
        smsgateway_tmp_dir.writefile(filename, contents)
' Normal flow also falls into this label. Err.Number is zero then, so it reaches Return True;
' setlock returns True even after a logged failure.
ErrorHandler:
        If Err.Number Then
            s = "setlock.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s)
            Resume Next
        End If
        Return True
    End Function
    Private Function clearlock() As Boolean
        On Error GoTo ErrorHandler
        Dim filename As String = lockfilename()
        Dim s As String = "clearlock: removing " & filename & " file in " & smsgateway_tmp_dir.path
        debug(s)
        ' Deleting the file is what releases the lock. clearlock, like setlock, returns True
        ' whether or not the delete succeeded.
        smsgateway_tmp_dir.delete(filename)
ErrorHandler:
        If Err.Number Then
            s = "clearlock.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s)
            Resume Next
        End If
        Return True
    End Function
    Private Function checklock() As Boolean
        On Error GoTo ErrorHandler
        Dim filename As String = lockfilename()
        Dim s As String
        ' The existence of the file is the whole test; do_send polls this to decide whether to
        ' wait.
        If smsgateway_tmp_dir.exists(filename) Then
            s = smsgateway_tmp_dir.getfile(filename, Nothing, "$")
            s = "checklock: lock file contents: " & s
            debug(s)
            Return True
        Else
            s = "checklock: " & filename & " not found"
            debug(s)
            Return False
        End If
ErrorHandler:
        If Err.Number Then
            s = "checklock.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s)
            Resume Next
        End If
    End Function

    '################################################################################
    Private Function open_com(ByRef sError As String) As Boolean

        Dim bRtn As Boolean = False

        Try
            debug("open_com: com port: " & sCommport)
            Dim sComport As String = sCommport
            ' The COM-prefixed name is used only for logging. The port number itself comes from
            ' parsing sCommport as an integer further down, so "3" opens port 3.
            If Not sCommport.StartsWith("COM") Then
                sComport = "COM" & sCommport
                debug("open_com: updated to: " & sComport)
            End If

            configtestlog("Port:" & sComport)

            debug("open_com: checking port...")
            ' Reopening disposes the previous port through close before a new Port object replaces
            ' it.
            If port IsNot Nothing Then
                debug("open_com: closing...")
                close()
            End If

            debug("open_com: creating serial port object...")
            Dim oLicense As New SerialNET.License
            oLicense.LicenseKey = "YOUR-SERIALNET-LICENSE-KEY"

            port = New SerialNET.Port
            port.ComPort = Integer.Parse(sCommport)
            port.BaudRate = CInt(sBaudrate)

            ' Parity and stop bits are fixed, with DTR and RTS raised; only baud rate and
            ' handshake come from settings.
            port.Parity = Parity.None
            port.StopBits = StopBits.One
            port.DTR = True
            port.RTS = True

            If (Not sFlowControl Is Nothing) Then
                debug("open_com: setting flow control:" & sFlowControl)
                ' The flow-control setting is matched without regard to case. Nothing, or any
                ' unrecognised value, falls back to no handshake.
                Select Case (sFlowControl.ToUpper())
                    Case "NONE" : port.Handshake = Handshake.None
                    Case "DTR" : port.Handshake = Handshake.RequestToSend
                    Case "RTS" : port.Handshake = Handshake.XOnXOff
                    Case Else : port.Handshake = Handshake.None
                End Select

            Else
                port.Handshake = Handshake.None
            End If

            If Port.Enabled = False Then
                debug("open_com: enabling...")
                port.Enabled = True
            Else
                debug("open_com: already enabled")
            End If
            ' Clears the port's buffers so the first read after opening sees only replies to new
            ' commands.
            port.Purge()


            debug("open_com: done")
            bRtn = True

        Catch e As Exception
            debug("open_com: Exception: " & e.Message)
            sError = e.Message
        End Try

        Return bRtn
    End Function

    '################################################################################
    Private Function open_tcp(ByRef sError As String) As Boolean
        Dim bRtn As Boolean = False

        Try
            If (bTelnet) Then
                debug("open_tcp: creating TelnetClient...")
                bRtn = False
            Else
                debug("open_tcp: creating TcpClient...")
                configtestlog("Connecting to host:" & sModemHost & " port: " & iModemPort.ToString())
                ' The TcpClient constructor connects at once. An unreachable host throws, and the
                ' catch returns False with the message in sError.
                tcp = New System.Net.Sockets.TcpClient(sModemHost, iModemPort)

                If (Not tcp Is Nothing) Then
                    debug("open_tcp: getting TcpStream...")
                    tcpstream = tcp.GetStream()
                    If (Not tcpstream Is Nothing) Then
                        ' Limits blocking stream reads to 5 seconds. read itself drains only bytes
                        ' that have already arrived.
                        tcpstream.ReadTimeout = 5000
                        bRtn = True
                    End If
                End If
            End If

        Catch e As Exception
            debug("open_tcp: Exception: " & e.Message)
            configtestlog("Erroring opening connecting: " & e.Message)
            sError = e.Message
        End Try

        Return bRtn
    End Function

    '################################################################################
    Private Function open(ByRef sError As String) As Boolean
        ' Cleared first so callers see an empty error text when the open succeeds.
        sError = ""
        On Error GoTo ErrorHandler

        Dim s As String
        Dim bReturn As Boolean = False

        ' Only MODEM and MODEMIP open anything; any other type leaves bReturn False.
        If (Me.type = HandlerType.MODEM) Then
            s = "open: Initializing Com port " & sCommport & ", baud " & sBaudrate
            debug(s)
            bReturn = open_com(sError)

        ElseIf (Me.type = HandlerType.MODEMIP) Then
            s = "open: Starting TCP connection to " & sModemHost & ":" & iModemPort.ToString()
            debug(s)
            bReturn = open_tcp(sError)

        End If

        s = "open: result " & bReturn.ToString()
        debug(s)
        Return bReturn


ErrorHandler:
        If Err.Number Then
            sError = Err.Description
            s = "open.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & sError
            debug(s)
            Resume Next
        End If
        Return bReturn
    End Function

    '################################################################################
    Private Sub write(ByVal s As String)

        On Error GoTo ErrorHandler
        Dim s2 As String

        Dim sLog As String = s
        ' Masks the PIN in both logs while the real command is still sent unchanged.
        If sLog.StartsWith("AT+CPIN=") Then sLog = "AT+CPIN=****"

        s2 = "write:" & sLog.Trim(Chr(13))
        debug(s2)

        configtestlog("sent:" & sLog.Trim(Chr(13)))

        If (Me.type = HandlerType.MODEM) Then
            ' The serial path writes the string as given. The TCP path encodes it as ASCII, where
            ' characters outside ASCII become "?".
            port.Write(s)
        ElseIf (Me.type = HandlerType.MODEMIP) Then
            If (bTelnet) Then

            Else
                Dim data() As Byte
                data = System.Text.Encoding.ASCII.GetBytes(s)
                tcpstream.Write(data, 0, data.Length)
            End If
        End If

        ' Each command is followed by half a second of waiting so the modem can answer before the
        ' next read; every write therefore costs at least 500 ms.
        Threading.Thread.Sleep(500)

ErrorHandler:
        If Err.Number Then
            s2 = "write.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s2)
            Resume Next
        End If
    End Sub

    Private Function read() As String

        On Error GoTo ErrorHandler

        Dim s As String = ""
        Dim s2 As String

        If (Me.type = HandlerType.MODEM) Then
            s = port.Read(0, 5000)

        ElseIf (Me.type = HandlerType.MODEMIP) Then
            If (bTelnet) Then

            Else
                Dim buff(0) As Byte
                Dim i As Integer
                ' Reads only what is already buffered and does not wait. If nothing has arrived
                ' yet the result is "", and the callers' sleeps and polling loops supply the
                ' waiting.
                While (tcpstream.DataAvailable)

                    i = tcpstream.ReadByte()
                    If (i = -1) Then
                        Exit While
                    End If

                    buff(0) = CByte(i)
                    ' Each byte is decoded on its own as ASCII and appended.
                    s = s & System.Text.Encoding.ASCII.GetString(buff)

                End While
            End If
        End If

        debug(("read: " & s))
        configtestlog(("recv:" & s))

' Normal flow also reaches this label. On an error, Resume Next carries on, so the text gathered
' so far is still returned.
ErrorHandler:
        If Err.Number Then
            s2 = "read.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s2)
            Resume Next
        End If
        Return s
    End Function

    Private Sub close()
        On Error GoTo ErrorHandler

        Dim s As String
        If (Me.type = HandlerType.MODEM) Then
            s = "close: Closing Com port..."
            debug(s)

            ' Disabling and disposing, then clearing the field, lets open_com create a fresh port
            ' next time.
            If port IsNot Nothing Then
                port.Enabled = False
                port.Dispose()
                port = Nothing
            End If


        ElseIf (Me.type = HandlerType.MODEMIP) Then
            If (bTelnet) Then

            Else
                s = "close: Closing TCP connection..."
                debug(s)

                ' Stream and client are closed separately and both reset to Nothing, so a repeated
                ' close does nothing.
                If (Not tcpstream Is Nothing) Then
                    tcpstream.Close()
                    tcpstream = Nothing
                End If
                If (Not tcp Is Nothing) Then
                    tcp.Close()
                    tcp = Nothing
                End If

            End If
        End If


ErrorHandler:
        If Err.Number Then
            s = "close.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s)
            Resume Next
        End If
    End Sub

    Private Function extract_error(ByRef s As String) As Integer
        ' Parses the number after "ERROR", e.g. "+CME ERROR: 10" gives ": 10", which is trimmed to
        ' "10" and returns 10. A bare "ERROR" leaves "", so TryParse fails and the result is -1,
        ' the same as when ERROR is absent.
        If Not s.Contains("ERROR") Then Return (-1)

        Dim i As Integer
        i = s.IndexOf("ERROR") + 5
        Dim s2 As String
        s2 = s.Substring(i).Trim()
        debug("extract_error: After ERROR: " & s2)
        ' Removes separators the modem may put between ERROR and the code, e.g. ":" or ",".
        s2 = s2.Trim(":,.- ".ToCharArray)
        Dim code As Integer
        If (Not Integer.TryParse(s2, code)) Then
            debug("extract_error: parse failed")
            Return (-1)
        End If

        Return code
    End Function

    ''' <summary>
    ''' Checks SIM, signal and network registration in that order and stops at the first problem. It
    ''' returns Nothing on success or the error text to show, so callers treat any non-Nothing
    ''' result as failure.
    ''' </summary>
    Private Function common_connect() As String

        Dim reply As String
        Dim sError As String
        Dim s As String

        sError = "Unknown"
        write("AT+CPIN?" & Chr(13))
        reply = read()

        s = "common_connect: Sim Pin Check: " & reply
        debug(s)
        ' InStr returns the 1-based position, so any match counts as true here and in the checks
        ' below.
        If InStr(reply, "SIM PIN") Then
            If (sPIN IsNot Nothing AndAlso sPIN.Length > 0) Then

                write("AT+CPIN=" & sPIN & Chr(13))
                reply = read()
                s = "common_connect: CPIN returned: " & reply
                debug(s)

                If reply.Contains("OK") Then
                    s = "common_connect: pin is good, waiting for 10 seconds for network to come up..."
                    debug(s)
                    configtestlog("PIN accepted, waiting for 10 seconds to allow modem to connect to network...")
                    ' After the PIN is accepted, a fixed 10 seconds passes before the signal check
                    ' so the modem can register on the network.
                    Threading.Thread.Sleep(10000)
                Else
                    s = "common_connect: ----- WARNING SIM IS LOCKED WITH A PIN -----------"
                    debug(s)
                    sError = "SMS Modem SIM is locked with a PIN. This gateway disabled to prevent SIM lock out: Run Advanced Config to enter correct PIN and re-enable this gateway. Modem returned:" & reply
                    ' Outside config mode a rejected PIN disables the handler, so later inits do
                    ' not keep sending a wrong PIN; in config mode the handler stays in its
                    ' current state.
                    If (bConfig = False) Then
                        state = HandlerState.DISABLED
                    End If
                    GoTo ErrorExit
                End If
            Else

                s = "common_connect: ----- WARNING SIM IS LOCKED WITH A PIN -----------"
                debug(s)
                sError = "SMS Modem SIM is locked with a PIN. This must be removed, or the PIN entered into the Advanced Config"
                GoTo ErrorExit
            End If
        End If

        ' Checked even when no PIN was asked for, so a PUK-locked SIM fails here.
        If InStr(reply, "PUK") Then
            s = "common_connect: ----- WARNING SIM IS LOCKED AND REQUIRES A PUK CODE -----------"
            debug(s)
            sError = "SMS Modem SIM is locked and requires a PUK code to unlock it"
            GoTo ErrorExit
        End If

        ' Any ERROR still in the last SIM reply, from either the PIN query or the PIN entry, means
        ' the SIM could not be reached.
        If InStr(reply, "ERROR") Then
            s = "common_connect: ----- WARNING UNABLE TO COMMUNICATE WITH THE MODEMS SIM CARD  -----------"
            debug(s)
            sError = "Unable to communicate with the SMS modems SIM card"
            GoTo ErrorExit
        End If

        write("AT+CSQ" & Chr(13))
        reply = read()
        s = "common_connect: Signal Strength: " & reply & vbCrLf
        debug(s)
        If Not reply.Contains(",") Then
            s = "common_connect: ----- unexpected: AT+CSQ response contains no ',' -----------"
            debug(s)
            sError = "Malformed CSQ response received (No ',' found)"
            GoTo ErrorExit
        End If

        ' Takes the two characters before the first comma. "+CSQ: 18,99" gives "18", and "+CSQ:
        ' 5,99" gives " 5", which still compares as 5 below.
        reply = Right(Left(reply, InStr(reply, ",") - 1), 2)
        s = "common_connect: Cleaned up Signal Strength (0>31) = " & reply & vbCrLf
        debug(s)
        ' The signal value runs 0 to 31, with 99 meaning unknown. "99" is above 31, so an unknown
        ' signal is rejected just as 0 is.
        If reply = 0 Or reply > 31 Then
            s = "common_connect: ----- WARNING SMS Modem has no signal -----------"
            debug(s)
            sError = "Warning: SMS Modem has no signal, check aerial"
            GoTo ErrorExit
        End If

        'AT+CREG? will either return 1,1+CREG: 0,1 if connected OK

        write("AT+CREG?" & Chr(13))
        reply = read()
        s = "common_connect: GSM Connected status: " & reply
        debug(s)
        ' Only a "0,0" reply (not registered and not searching) counts as a failure here.
        If InStr(reply, "0,0") Then
            s = "common_connect: ----- WARNING SMS modem failed to connect to the GSM network -----------"
            debug(s)
            sError = "SMS modem failed to connect to a GSM network provider. Check SIM account hasn't been disabled"
            GoTo ErrorExit
        End If

        ' Nothing signals success to do_init and do_send.
        common_connect = Nothing
        Exit Function

ErrorExit:
        common_connect = sError

    End Function

    '################################################################################
    Protected Overrides Function do_init() As String
        On Error GoTo ErrorHandler

        Dim reply As String
        Dim s As String
        Dim sResult As String = "ERR Unknown"

        debug("do_init: begin")

        'get tmp dir
        smsgateway_tmp_dir = datadir.GetDataDir("SMSGATEWAY_TMP")

        'need to load setting for init as they might have changed
        Dim eg As GatewayConfig = Nothing
        ' Settings are reloaded here so an init picks up config changes made since the last one.
        readconfig(eg)

        '------------------------------------------------
        setlock("LOCKED BY INIT")

        debug("do_init: Initializing stream...")
        ' On every path, after the lock was taken, the lock is cleared at CleanUp, whether the
        ' open and the checks succeed or fail.
        If (Not open(sResult)) Then
            s = "do_init: Failed: " & sResult
            debug(s)
        Else
            ' Ctrl-Z followed by CR LF ends any message-entry prompt left open by an interrupted
            ' AT+CMGS, so the AT probes that follow are read as commands.
            write((Chr(26) & Chr(13) & Chr(10)))

            debug("do_init: Initialising the SMS Modem...")

            debug("do_init: Sending AT...")
            ' Up to three AT probes are made. The second runs only if the first read returns
            ' Nothing, and a later probe runs whenever a reply lacks OK.
            write("AT" & Chr(13))
            reply = read()
            If reply Is Nothing Then
                debug("do_init: Modem Timed Out, Retrying")
                write("AT" & Chr(13))
                reply = read()
                If reply Is Nothing Then
                    debug("do_init: Modem Timed Out Again!")
                    sResult = "Modem Not Responding!"
                    GoTo ErrorExit
                Else
                    s = "do_init: Modem returned " & reply
                    debug(s)

                    If InStr(reply, "OK") Then
                        debug("do_init: Modem timed out but is now responding OK")
                    Else
                        write("AT" & Chr(13))
                        reply = read()
                        If reply Is Nothing OrElse InStr(reply, "OK") = 0 Then
                            debug("do_init: Modem Failed To Return An OK, Exiting")
                            ' The failure hint matches the link type: IP settings for MODEMIP,
                            ' baud rate otherwise.
                            If Me.type = HandlerType.MODEMIP Then
                                sResult = "Modem Failed To Return An OK, check ip/port are correct."
                            Else
                                sResult = "Modem Failed To Return An OK, check baud rate setting are correct."
                            End If
                            GoTo ErrorExit
                        End If
                    End If
                End If
            Else
                s = "Init.Modem returned " & reply
                debug(s)

                If InStr(reply, "OK") Then
                    debug("do_init: Modem responding OK")
                Else
                    write("AT" & Chr(13))
                    reply = read()
                    If reply Is Nothing OrElse InStr(reply, "OK") = 0 Then
                        debug("do_init: Modem Failed To Return An OK")
                        If Me.type = HandlerType.MODEMIP Then
                            sResult = "Modem Failed To Return An OK, check ip/port are correct."
                        Else
                            sResult = "Modem Failed To Return An OK, check baud rate setting are correct."
                        End If
                        GoTo ErrorExit
                    End If
                End If
            End If

            ' Echo is switched off so replies no longer repeat the command. AT+CMEE=1 makes the
            ' modem report numbered errors that extract_error can parse.
            write("ATE0" & Chr(13))
            reply = read()

            write("AT+CMEE=1" & Chr(13))
            reply = read()

            'query the modem name
            write("ATI" & Chr(13))
            reply = read()
            s = "do_init: Modem Name: " & reply
            debug(s)

            '---- sim pin and network connected now
            sResult = common_connect()
            ' Any text from common_connect is an error message and becomes the init result.
            If sResult IsNot Nothing Then GoTo ErrorExit

            'set pdu or text
            If bPDU = True Then
                debug("do_init: Selecting PDU mode")
                write("AT+CMGF=0" & Chr(13))
            Else
                debug("do_init: Selecting Text mode")
                write("AT+CMGF=1" & Chr(13))
            End If
            reply = read()
            s = "do_init: Modem returned " & reply & vbCrLf
            debug(s)

            ' A mode-select reply without OK ends the init with a failure.
            If reply.Contains("OK") = False Then
                debug("do_init: This Modem dosn't support Sending SMS Messages (AT+CMGF)!")
                sResult = "This Modem dosn't support Sending SMS Messages, change for one that supports the hayes command AT+CMGF"
                GoTo ErrorExit
            End If

            'ok we are in
            sResult = "OK"
            ' The attempt counter is reset only after a fully successful init.
            init_attempts = 0
            If (bConfig) Then
                writelog(AuditLog.MessageType.Success, "System", "Modem Initialised OK", True)
            End If

            '------------
            strGSMTable = strGSMTable & "@£$¥èéùìòÇ`Øø`Åå"
            ' Each line appends 16 characters, so the table gets 128 positions in 8 rows;
            ' backticks fill the positions that have no character here.
            strGSMTable = strGSMTable & "Δ_ΦΓΛΩΠΨΣΘΞ`ÆæßÉ"
            strGSMTable = strGSMTable & " !""#¤%&'()*=,-./"
            strGSMTable = strGSMTable & "0123456789:;<=>?"
            strGSMTable = strGSMTable & "¡ABCDEFGHIJKLMNO"
            strGSMTable = strGSMTable & "PQRSTUVWXYZÄÖÑÜ`"
            strGSMTable = strGSMTable & "¿abcdefghijklmno"
            strGSMTable = strGSMTable & "pqrstuvwxyzäöñüà"

            ' Built the same way as strGSMTable, 8 rows of 16, with backticks in every position
            ' except the few listed characters.
            strExtendedTable = strExtendedTable & "````````````````"
            strExtendedTable = strExtendedTable & "````^```````````"
            strExtendedTable = strExtendedTable & "````````{}`````\\"
            strExtendedTable = strExtendedTable & "````````````[~]`"
            strExtendedTable = strExtendedTable & "|```````````````"
            strExtendedTable = strExtendedTable & "````````````````"
            strExtendedTable = strExtendedTable & "`````€``````````"
            strExtendedTable = strExtendedTable & "````````````````"

            '-----
            If (bConfig) Then
                ' Config mode and the disconnect option both close the link after init. Otherwise
                ' it stays open for do_send to reuse without reconnecting.
                debug("do_init: config mode: closing connection...")
                close()
            ElseIf (AppEnvironment.bComPortDisconnect) Then
                debug("do_init: bComPortDisconnect true: closing connection...")
                close()
            Else
                debug("do_init: bComPortDisconnect false: retaining connection")

            End If
            ' Jumps past ErrorExit so a successful init is neither logged as fatal nor closed.
            GoTo CleanUp
        End If

ErrorExit:
        debug("do_init: Init failed")
        ' The failure is logged twice: once as fatal, and once as a success entry carrying the
        ' result with the UPDATERESULT: prefix.
        writelog(AuditLog.MessageType.Fatal, "System", sResult, True)
        writelog(AuditLog.MessageType.Success, "", "UPDATERESULT:" & sResult, True)
        ' A failed init always closes the link, whatever the disconnect setting.
        close()
CleanUp:
        '-----------------------------------------------
        debug("do_init: clearing lock")
        clearlock()

        debug("do_init: end")
        Return sResult


' Errors raised anywhere above are logged and execution resumes at the next statement, so sResult
' may stay "ERR Unknown" if no step set it.
ErrorHandler:
        If Err.Number Then
            s = "do_init.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s)
            Resume Next
        End If
    End Function


    Protected Overrides Function do_send(ByVal request As GatewayConfig.Request) As String

        On Error GoTo ErrorHandler

        Dim sResult As String = "UNKNOWN"
        Dim s As String

        Dim reply As String
        Dim iLen As Integer

        ' A one-second pause before every send, ahead of the lock wait.
        Threading.Thread.CurrentThread.Sleep(1000)

        '=======================================
        'test version - use locks
        Dim loops As Integer = 0
        ' Polls every 500 ms. loops passes 60 on the 61st pass, about 30 seconds in, and then the
        ' old lock is deleted and taken over.
        While (checklock())
            debug("do_send: waiting for lock...")
            Threading.Thread.CurrentThread.Sleep(500)
            loops = loops + 1
            If loops > 60 Then
                debug("do_send: lock not relinquished in 60 seconds")
                clearlock()
                Exit While
            End If
        End While

        ' The lock records the sending thread's id, which checklock writes to the debug log for
        ' anyone waiting.
        setlock("LOCKED BY THREAD " & Threading.Thread.CurrentThread.ManagedThreadId.ToString())

        'only init if this is needed, or we have no connection, leave alone otherwise
        If (AppEnvironment.bComPortDisconnect) Then
            ' With disconnect enabled each send reopens the link and repeats the echo,
            ' error-format and SIM checks. The AT probe and the mode choice are not repeated here;
            ' the mode is set just below.
            debug("do_send: bComPortDisconnect true: reconnecting...")
            debug("do_send: Initializing stream...")

            If Not open(sResult) Then
                s = "do_send: Failed: " & sResult
                debug(s)
                writelog(AuditLog.MessageType.Warning, request.sUserID, "No response from modem: " & sResult, True)
                ' "INIT" is returned for modem failures, and ErrorExit closes the link before
                ' returning it.
                sResult = "INIT"
                GoTo ErrorExit
            End If

            write("ATE0" & Chr(13))
            reply = read()

            write("AT+CMEE=1" & Chr(13))
            reply = read()

            'sim checks...
            sResult = common_connect()
            If sResult IsNot Nothing Then GoTo ErrorExit
        Else
            debug("do_send: bComPortDisconnect false")
        End If

        ' PDU mode is used only when the handler is set for PDU and the request is not simple;
        ' simple requests always go as text.
        If (bPDU = True) And (request.bSimple = False) Then
            write("AT+CMGF=0" & Chr(13))
        Else
            write("AT+CMGF=1" & Chr(13))
        End If

        reply = read()
        s = "do_send: modem returned: " & reply & vbCrLf
        debug(s)

        Dim ph As Integer = 0
        ' Polls up to 10 more times, 1 second apart, appending each read. InStr positions are
        ' non-negative, so the integer Or is non-zero exactly when either word was found.
        While ph < 10
            If InStr(reply, "OK") Or InStr(reply, "ERROR") Then
                debug("do_send: modem Returned " & reply)
                Exit While
            End If
            debug("do_send: Waiting For Modem To Respond")

            ph = ph + 1
            reply = (reply & read())
            Threading.Thread.CurrentThread.Sleep(1000)
        End While

        ' ph reaching 10 means no OK or ERROR arrived within the ten extra reads.
        If (Not (ph < 10)) Then
            'timed out
            debug("do_send: modem timeout")
            writelog(AuditLog.MessageType.Warning, request.sUserID, "No response from modem" &
                     IIf((reply.Length > 0), ": " & reply, ""), True)
            sResult = "INIT"
            GoTo ErrorExit
        End If

        'lets analyse this now
        If InStr(reply, "OK") Then

            ' An ERROR reply, or any reply without OK, takes the branch below and closes the link.
            debug("do_send: Modem returned OK")
        Else
            debug("do_send: Modem failed to return OK after selecting PDU mode, Re-initialising modem")
            close()
            writelog(AuditLog.MessageType.Warning, request.sUserID, "Modem failed to return OK after selecting PDU mode, Re-initialising Modem", True)
            sResult = "INIT"
            GoTo ErrorExit
        End If

        '------------------

        Dim sPDU As String = ""
        Dim slen As String

        If (bPDU = True) And Not request.bSimple Then 'Send pdu
            Dim pdu As New PduBuilder
            pdu.bRealTimeCodes = request.bRealTimeCodes
            sPDU = pdu.create(request.sDestination, request.sMessage)
            s = "do_send: PDU=" + sPDU
            debug(s)

            ' The PDU is hex, two characters per octet, and one octet is left out of the count.
            ' For example 46 characters give 23 octets and a length of 22.
            slen = ((sPDU.Length / 2) - 1)
            s = "do_send: PDU Length=" & slen
            debug(s)

            write("AT+CMGS=" & slen & Chr(13))
            iLen = Len("AT+CMGS=" & slen & Chr(13))
        Else 'Send text
            Dim sDestination As String = request.sDestination

            'Do we need to turn this to plus format
            If (bPlus) Then
                ' Adds "+" only when it is missing, so "+44..." is left unchanged.
                If (sDestination.StartsWith("+") = False) Then
                    sDestination = ("+" & sDestination)
                End If
            End If

            ' Text mode passes the destination number quoted in the command.
            write("AT+CMGS=" & Chr(34) & sDestination & Chr(34) & Chr(13))
            iLen = Len("AT+CMGS=" & Chr(34) & sDestination & Chr(34) & Chr(13))
        End If
        Threading.Thread.CurrentThread.Sleep(500)

        reply = read()

        ph = 0
        While ph < 10
            ' Waits for the ">" prompt that asks for the message body, or for ERROR, under the
            ' same 10-read limit.
            If InStr(reply, ">") Or InStr(reply, "ERROR") Then
                debug("do_send: Modem Returned " & reply)
                Exit While
            End If
            debug("do_send: Waiting For Modem To Respond")
            ph = ph + 1
            reply = reply & read()
            Threading.Thread.CurrentThread.Sleep(1000)
        End While

        If (Not (ph < 10)) Then
            'timed out
            debug("do_send: modem timeout")
            writelog(AuditLog.MessageType.Warning, request.sUserID, "No response from modem" &
                     IIf((reply.Length > 0), ": " & reply, ""), True)
            sResult = "INIT"
            GoTo ErrorExit
        End If

        'look for error
        If reply.Contains("ERROR") Then
            ' ERROR is checked before ">" so the modem's error code, if any, gets logged.
            log_modem_error(reply, request.sUserID)
            sResult = "INIT"
            GoTo ErrorExit
        End If

        ' InStr gives 0 when ">" is missing, and 0 equals False, so this branch runs only when no
        ' prompt came.
        If (InStr(reply, ">") = False) Then
            debug("do_send: Modem failed to return > after sending the first part of the message, Re-initialising modem")
            writelog(AuditLog.MessageType.Warning, request.sUserID, "Modem failed to return > after sending the first part of the message, Re-initialising Modem", True)
            sResult = "INIT"
            GoTo ErrorExit
        End If

        If (bPDU = True) And (request.bSimple = False) Then 'Send pdu
            debug("do_send: Sending PDU")
            ' Ctrl-Z ends the body and tells the modem to send. The PDU path also adds CR LF,
            ' while text ends at Ctrl-Z.
            write(sPDU & Chr(26) & Chr(13) & Chr(10))
        Else 'Send text
            s = "do_send: Sending Message " & request.sMessage
            debug(s)
            write(request.sMessage & Chr(26))
        End If
        ' Allows 1.5 seconds before the first read, then the same polling for the final OK or
        ' ERROR.
        Threading.Thread.CurrentThread.Sleep(1500)

        reply = read()

        ph = 0
        While ph < 10
            If InStr(reply, "OK") Or InStr(reply, "ERROR") Then
                debug("do_send: Modem Returned " & reply)
                Exit While
            End If
            debug("do_send: Waiting For Modem To Respond")
            ph = ph + 1
            reply = reply & read()
            Threading.Thread.CurrentThread.Sleep(1000)
        End While


        If (Not ph < 10) Then
            'timed out
            debug("do_send: modem timeout")
            writelog(AuditLog.MessageType.Warning, request.sUserID, "No response from modem" &
                     IIf((reply.Length > 0), ": " & reply, ""), True)
            sResult = "INIT"
            GoTo ErrorExit
        End If

        ' An ERROR in the final reply means the message was not accepted, and its code or text is
        ' logged.
        If (reply.Contains("ERROR")) Then
            log_modem_error(reply, request.sUserID)
            sResult = "INIT"
            GoTo ErrorExit
        End If


        '===================================
        If AppEnvironment.bComPortDisconnect Then
            ' After a successful send the link closes only when disconnect is enabled, which
            ' matches do_init.
            debug("do_send:     bComPortDisconnect true: closing connection...")
            close()

        Else
            debug("do_send:     bComPortDisconnect false: retaining connection")
        End If


        Threading.Thread.CurrentThread.Sleep(500)
        ' The lock is released just before reporting success.
        clearlock()
        Return "OK"


ErrorExit:
    ' The link closes when disconnect is enabled, or when the result is "INIT", so that the next
    ' init starts from a fresh connection.
    If (AppEnvironment.bComPortDisconnect) Then
        debug("do_send:     bComPortDisconnect true: closing connection...")
            close()
        ElseIf sResult = "INIT" Then
            debug("do_send:     bComPortDisconnect false: falling back to INIT, so closing connection...")
            close()
        Else
            debug("do_send:     bComPortDisconnect false: retaining connection")

        End If

    ' The lock is released on every failure path as well.
    clearlock()
    Return sResult

' Errors are logged and execution resumes at the next statement, so a failed step does not stop
' the send sequence.
ErrorHandler:
        If Err.Number Then
            s = "do_send.---------- WARNING ERROR [" & Err.Number.ToString() & "] " & Err.Description
            debug(s)
            Resume Next
        End If
    End Function

    'NB response from write->read is like this:
    '+CMGS: 2
    'OK
    Protected Overrides Function do_test(ByVal request As GatewayConfig.Request) As Boolean
        ' Email, voice-call and push requests are refused; every other request is treated as an
        ' SMS this handler can send.
        If request.bEmail Then
            debug("test: NO (Reason: it's an email)")
            Return False
        ElseIf request.bVoiceCall Then
            debug("test: NO (Reason: it's a voicecall)")
            Return False
        ElseIf request.bPush Then
            debug("test: NO (Reason: It's a push)")
            Return False
        Else
            debug("test: YES")
            Return True
        End If
    End Function

    '#########################################################################################################
    Protected Overrides Sub do_cleanup()
        ' Cleanup only closes the link for the current type; the lock file is not touched.
        close()
    End Sub
    '#####################################################################################################
    Protected Overrides Sub on_enabled()
    End Sub
    '#####################################################################################################
    Protected Overrides Sub on_disabled()
    End Sub

    Private Sub log_modem_error(ByRef s As String, ByRef sUserId As String)

        ' "+CMS ERROR: 500" logs code 500. Without a number, the text after ERROR is logged, and a
        ' bare "ERROR" gives the generic message.
        Dim code As Integer = extract_error(s)
        If (code >= 0) Then
            writelog(AuditLog.MessageType.Warning, sUserId, "Modem returned error code " & code.ToString(), True)
        Else
            Dim sError As String = ""
            If (s.Contains("ERROR")) Then
                ' Only whitespace is trimmed here, so separators such as ":" stay in the logged
                ' text.
                sError = s.Substring(s.IndexOf("ERROR") + 5)
                sError = sError.Trim()
            End If

            If (sError.Length > 0) Then
                writelog(AuditLog.MessageType.Warning, sUserId, "Modem returned an error:" & sError, True)
            Else
                writelog(AuditLog.MessageType.Warning, sUserId, "Modem returned an error (No more information available", True)
            End If
        End If

    End Sub

End Class
