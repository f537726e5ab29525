' Authenticates a user ID and password against a RADIUS server over UDP. Send resolves the server
' address and calls create to build an Access-Request. It sends the request, polls for a reply
' until the timeout, and checks the reply's length, identifier and response authenticator. It then
' maps the reply code to an "OK,..." or "ERR,..." string. create and Send share bytAuthenticator
' and bytSessionID, so create must run before the reply is checked, and each new request on the
' instance overwrites both; Parse stores the attributes of a challenge reply in instance fields.
Imports System.Net
Imports System.Net.Sockets
Public Class seradius
    Inherits seauthclientbase
    Private Shared mydebug As New mydebug
    ''' <summary>
    ''' Request authenticator: 16 random nonzero bytes that create writes and places at bytes 4-19
    ''' of the request. Send reuses them to recompute the response authenticator the server should
    ''' have produced.
    ''' </summary>
    Dim bytAuthenticator(15) As Byte
    ''' <summary>
    ''' One-byte packet identifier chosen in create and compared against byte 1 of the reply; that
    ''' comparison is how a reply is matched to this request.
    ''' </summary>
    Dim bytSessionID(0) As Byte
    Public sSharedSecret As String
    ''' <summary>
    ''' Encoding name given to Text.Encoding.GetEncoding for the user name, password, secret, State
    ''' and text attributes; it decides how many bytes each character takes and so every attribute
    ''' length.
    ''' </summary>
    Public sEncoding As String = "UTF-8"
    ''' <summary>
    ''' Sent as Calling-Station-Id (type 31) only when it is not empty.
    ''' </summary>
    Public sCallingStationID As String
    ''' <summary>
    ''' Returns "ERR,..." when resolution, sending, waiting or reply validation fails. Otherwise it
    ''' returns "OK,Access Accepted", "OK,Access Challange" or "OK,Access Denied", so callers must
    ''' read past the OK prefix to learn the verdict.
    ''' </summary>
    Public Overrides Function Send(ByVal sUserID As String, ByVal sPassword As String) As String
        ' A runtime error jumps to L2, which logs it and resumes at the next statement, so one
        ' failing step does not end the method by itself.
        On Error GoTo L2
        mydebug.bDebug = bDebug
        mydebug.sDebugFile = sDebugFile
        Dim bytes As Integer
        Dim udpSocket As Socket
        Dim timeout As Date
        Dim ipPeer As IPEndPoint
        Dim bytData() As Byte
        Dim receive As Byte()
        Dim i As Integer
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(sEncoding)
        mydebug.message("a", "seradius.send.sServerAddress=" & sServerAddress)
        mydebug.message("a", "seradius.send.iPort=" & iPort)
        mydebug.message("a", "seradius.send.sSharedSecret=", sSharedSecret)
        mydebug.message("a", "seradius.send.iTimeout=" & iTimeout)
        mydebug.message("a", "seradius.send.sEncoding=" & sEncoding)
        Dim server As IPAddress
        ' IPAddress.Parse raises for a host name; the error is caught here and handled by falling
        ' back to a DNS lookup.
        On Error Resume Next
        server = IPAddress.Parse(sServerAddress)
        If Err.Number <> 0 Then
            On Error Resume Next
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(sServerAddress)
            If Err.Number <> 0 Then
                On Error GoTo L2
                Dim sError As String = Err.Description
                mydebug.message("a", "seradius.send.DNS lookup error " & sError)
                Return "ERR,DNS Lookup failed with " & sError
            End If
            ' Takes the first resolved address that is not IPv6 link-local and stops at it, so the
            ' order of the DNS answer decides which server is used.
            For i = 0 To System.Net.Dns.GetHostEntry(sServerAddress).AddressList.Length - 1
                If System.Net.Dns.GetHostEntry(sServerAddress).AddressList(i).IsIPv6LinkLocal = False Then
                    server = hostEntry.AddressList(i)
                    Exit For
                End If
            Next
        End If
        On Error GoTo L2
        ' The socket's address family follows the chosen address, so the same code talks to IPv4
        ' and IPv6 servers.
        udpSocket = New Socket(server.AddressFamily,
        SocketType.Dgram, ProtocolType.Udp)
        ' create must run before the reply checks below because it sets bytAuthenticator and
        ' bytSessionID, which those checks read.
        bytData = create(sUserID, sPassword)
        ipPeer = New IPEndPoint(server, iPort)
        bytes = udpSocket.SendTo(bytData, 0, bytData.Length, SocketFlags.None, ipPeer)
        If bytes > 0 Then
            ' iTimeout is in seconds; for example, 5 sets a deadline 5000 ms from now, checked
            ' every 100 ms.
            timeout = Now.AddMilliseconds(iTimeout * 1000)
            ' Polls Available instead of calling a blocking receive, so the wait always ends by
            ' the deadline even if nothing arrives.
            While udpSocket.Available = 0 AndAlso Now < timeout
                Threading.Thread.Sleep(100)
            End While
            If udpSocket.Available = 0 Then
                mydebug.message("a", "seradius.send.error connection timed out")
                udpSocket.Close()
                Return "ERR,Connection Timed Out"
            End If
            ' Sizes the buffer to the bytes reported waiting, so the reply is read in one
            ' ReceiveFrom call.
            ReDim receive(udpSocket.Available - 1)
            ' ReceiveFrom overwrites ipPeer with the endpoint the datagram came from.
            bytes = udpSocket.ReceiveFrom(receive, 0, udpSocket.Available, 0, ipPeer)
        Else
            mydebug.message("a", "seradius.send.error trying to send data to " & sServerAddress)
            udpSocket.Close()
            Return "ERR,Failed to send data to " & sServerAddress
        End If
        udpSocket.Close()
        Dim out As String = ""
        For i = 0 To receive.Length - 1
            out = out & Hex(receive(i)) & " "
        Next
        mydebug.message("a", "seradius.send.received data=" & out)
        If receive.Length < 2 Then
            mydebug.message("a", "seradius.send.packet received is 0 bytes")
            Send = "ERR,No data received from server"
            Exit Function
        End If
        ' 20 bytes is the fixed header: code, identifier, two length bytes and the 16-byte
        ' authenticator. Anything shorter cannot be checked.
        If receive.Length < 20 Then
            mydebug.message("a", "seradius.send.packet received is too short, should be at lest 20 bytes. got " & receive.Length)
            Send = "ERR,Packet received is too short, should be at least 20 bytes, got " & receive.Length
            Exit Function
        End If
        ' 4096 bytes is the largest packet RADIUS allows.
        If receive.Length > 4096 Then
            mydebug.message("a", "seradius.send.packet received is too long, maximum length is 4096 bytes")
            Send = "ERR,Packet received is too long, maximum length is 4096 bytes"
            Exit Function
        End If
        ' A reply carrying a different identifier is rejected before any hashing is done.
        If receive(1) <> bytSessionID(0) Then
            mydebug.message("a", "seradius.send.session ID does not match")
            Send = "ERR,Session ID does not match"
            Exit Function
        End If
        Dim iSharedSecretLen As Integer = Len(sSharedSecret)
        Dim bytSharedSecret(iSharedSecretLen) As Byte
        Dim bytHashedSharedSecret As Byte()
        Dim MD5Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider()
        ' GetBytes replaces the array declared above, so its length is the encoded byte count and
        ' not the character count.
        bytSharedSecret = e.GetBytes(sSharedSecret)
        Dim bytBufferMD5 As Byte()
        ' Until the ReDim Preserve below, bytBufferMD5 and receive are the same array. ReDim
        ' Preserve gives bytBufferMD5 its own longer copy, so overwriting bytes 4-19 later leaves
        ' the received authenticator in receive intact.
        bytBufferMD5 = receive
        'add shared secret to end of response
        ReDim Preserve bytBufferMD5(bytBufferMD5.Length + (bytSharedSecret.Length - 1))
        ' The expected response authenticator is MD5 over the reply with its authenticator
        ' replaced by the request authenticator, followed by the secret. For a 20-byte reply and a
        ' 6-byte secret, 26 bytes are hashed.
        For i = 4 To 19
            bytBufferMD5(i) = bytAuthenticator(i - 4)
        Next
        For i = 0 To bytSharedSecret.Length - 1
            bytBufferMD5(receive.Length + i) = bytSharedSecret(i)
        Next
        out = ""
        For i = 0 To bytBufferMD5.Length - 1
            out = out & Hex(bytBufferMD5(i)) & " "
        Next
        mydebug.message("a", "seradius.send.Hex of Received data with sent authenticator and secret=", out)
        bytHashedSharedSecret = MD5Hasher.ComputeHash(bytBufferMD5)
        out = ""
        For i = 0 To bytHashedSharedSecret.Length - 1
            out = out & Hex(bytHashedSharedSecret(i)) & " "
        Next
        mydebug.message("a", "seradius.send.Hex Hashed Data =" & out)
        MD5Hasher.Clear()
        ' The computed hash must equal bytes 4-19 of the reply; a mismatch means the secrets
        ' differ or the reply was changed on the way.
        If Not ResponseAuthenticatorMatches(bytHashedSharedSecret, receive) Then
            mydebug.message("a", "seradius.send.Error response authenticator does not match the one sent")
            Return "ERR, Shared Secret Does Not Match The Server"
        End If
        ' Code 2 is Access-Accept and 11 is Access-Challenge. Every other code, Access-Reject (3)
        ' included, is reported as denied.
        If receive(0) = 2 Then
            mydebug.message("a", "seradius.send.returning OK,Access Accepted")
            Send = "OK,Access Accepted"
            Exit Function
        ElseIf receive(0) = 11 Then
            ' Parse stores the challenge's Reply-Message, State and prompt flag so the caller can
            ' show the message and send the State back.
            Parse(receive, receive.Length)
            Send = "OK,Access Challange"
            Exit Function
        Else
            mydebug.message("a", "seradius.send.returning OK,Access Denied")
            Send = "OK,Access Denied"
            Exit Function
        End If
' Reached only through On Error GoTo L2, because every normal path returns or exits first; after
' logging, Resume Next continues after the failing statement.
L2:
        If Err.Number <> 0 Then
            mydebug.message("a", "seradius.send.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Compares the 16 computed bytes with bytes 4-19 of the reply. Nothing or too-short arrays,
    ''' and any exception, yield False instead of raising.
    ''' </summary>
    Private Shared Function ResponseAuthenticatorMatches(ByVal bytExpected() As Byte, ByVal bytReceived() As Byte) As Boolean
        Try
            If bytExpected Is Nothing OrElse bytReceived Is Nothing Then Return False
            If bytExpected.Length < 16 OrElse bytReceived.Length < 20 Then Return False
            For n As Integer = 0 To 15
                If bytExpected(n) <> bytReceived(n + 4) Then Return False
            Next
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the 16 bytes of the encoded password starting at iStart, padded with zero bytes.
    ''' </summary>
    Private Shared Function PasswordBlock(ByVal bytAll() As Byte, ByVal iStart As Integer) As Byte()
        Dim bytBlock(15) As Byte
        For n As Integer = 0 To 15
            ' Indices past the end of the password stay zero, so a block beyond the end is all
            ' padding. For example, a 20-byte password with iStart 16 gives 4 password bytes and
            ' 12 zeros.
            If iStart + n < bytAll.Length Then bytBlock(n) = bytAll(iStart + n)
        Next
        Return bytBlock
    End Function
    ''' <summary>
    ''' Walks the reply's attributes from byte 20 up to the length given in the header, and uses
    ''' each attribute's own length byte to step to the next one.
    ''' </summary>
    Private Sub Parse(ByVal Data() As Byte, ByVal BytesReceived As Integer)
        ' A malformed attribute raises an error that L0 logs, and then the loop resumes at the
        ' next statement.
        On Error GoTo L0
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim iTotalLength As Integer
        Dim iAttNumber(4096) As Integer
        Dim iAttLength(4096) As Integer
        Dim sTempString As String
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(sEncoding)
        '(n-input byte data)
        iTotalLength = CInt(Data(2)) * 256 + Data(3)
        mydebug.message("a", "seradius.Parse.Total Data Length=" & iTotalLength)
        ' A length of 20 or less means the reply is only the header and has no attributes.
        If iTotalLength < 21 Then
            mydebug.message("a", "seradius.Parse.No addtional attributes found (length is 20 or smaller)")
            Exit Sub
        End If
        j = 0
        k = 0
        i = 20
        ' Each attribute is a type byte and a length byte that counts both header bytes, followed
        ' by length-2 value bytes.
        While i < iTotalLength
            'get attribute
            iAttNumber(j) = Data(i)
            mydebug.message("a", "seradius.Parse.Attribute Number=" & iAttNumber(j))
            'get next field as length
            iAttLength(j) = Data(i + 1)
            mydebug.message("a", "seradius.Parse.Attribute Length=" & iAttLength(j))
            ' Reply-Message (18): the value is decoded with sEncoding into sReplyMessage for the
            ' caller to display.
            If iAttNumber(j) = 18 Then
                mydebug.message("a", "seradius.Parse.Attribute Reply-Message(18) Found")
                sReplyMessage = ""
                sTempString = ""
                ' The value holds length-2 bytes, hence the upper bound length-3; for example,
                ' length 7 gives a 5-byte array.
                Dim NewByteArray(iAttLength(j) - 3) As Byte
                For k = 2 To iAttLength(j) - 1
                    NewByteArray(k - 2) = Data(i + k)
                    sTempString = sTempString & Hex(Data(i + k)) & " "
                Next
                mydebug.message("a", "seradius.Parse.Hex Of Received Reply-Message=" & sTempString)
                sReplyMessage = New String(e.GetChars(NewByteArray))
                mydebug.message("a", "seradius.Parse.Reply-Message=" & sReplyMessage)
            ElseIf iAttNumber(j) = 24 Then
                mydebug.message("a", "seradius.Parse.Attribute State Found")
                sState = ""
                sTempString = ""
                Dim NewByteArray(iAttLength(j) - 3) As Byte
                For k = 2 To iAttLength(j) - 1
                    NewByteArray(k - 2) = Data(i + k)
                    sTempString = sTempString & Hex(Data(i + k)) & " "
                Next
                mydebug.message("a", "seradius.Parse.Hex Of Received State=" & sTempString)
                sState = New String(e.GetChars(NewByteArray))
                mydebug.message("a", "seradius.Parse.State=" & sState)
            ElseIf iAttNumber(j) = 76 Then
                mydebug.message("a", "seradius.Parse.Attribute Prompt Found")
                sTempString = ""
                Dim NewByteArray(iAttLength(j) - 3) As Byte
                For k = 2 To iAttLength(j) - 1
                    NewByteArray(k - 2) = Data(i + k)
                    sTempString = sTempString & Hex(Data(i + k))
                Next
                mydebug.message("a", "seradius.Parse.Hex Of Received Prompt Number=" & sTempString)
                ' Hex drops leading zeros, so a 4-byte value of 0 reads as "0000" and sets
                ' bHideEntryBox, while a value of 1 reads "0001" and clears it.
                If sTempString = "0000" Then
                    bHideEntryBox = True
                Else
                    bHideEntryBox = False
                End If
            Else
                mydebug.message("a", "seradius.Parse.Attribute Found")
                sTempString = ""
                For k = 2 To iAttLength(j) - 1
                    sTempString = sTempString & Hex(Data(i + k)) & " "
                Next
                mydebug.message("a", "seradius.Parse.Hex Of Attribute Value=" & sTempString)
            End If
            ' A length of zero would never advance i; forcing it to 1 keeps the walk moving.
            If iAttLength(j) = 0 Then
                iAttLength(j) = 1
            End If
            i = i + iAttLength(j)
        End While
        Exit Sub
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "seradius.Parse.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Builds the Access-Request. It fills bytAuthenticator, then lays out User-Name, optional
    ''' State, Calling-Station-Id and the local address attribute, and then User-Password, in
    ''' bytAttribute. Last it copies the header, those attributes and bytRadiusAttOther into a
    ''' packet of exact size.
    ''' </summary>
    Private Function create(ByVal sUserID As String, ByVal sPassword As String) As Byte()
        ' Errors go to L0, which logs them and resumes, so the packet is still returned after a
        ' failed step.
        On Error GoTo L0
        Dim i As Integer
        Dim sOut As String = ""
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(sEncoding)
        ' Scratch buffer for the attributes; intAttributesCountInBuffer is the next write position
        ' and, at the end, the number of bytes used.
        Dim bytAttribute(4096) As Byte
        Dim intAttributesCountInBuffer As Integer = 0
        ' A fresh random nonzero authenticator is made for every request and kept in the field for
        ' Send's reply check.
        System.Security.Cryptography.RandomNumberGenerator.Create().GetNonZeroBytes(bytAuthenticator)
        For i = 0 To 15
            sOut = sOut & Hex(bytAuthenticator(i)) & " "
        Next
        mydebug.message("a", "seradius.create.authenticator=" & sOut)
        ' Build Access Request from scratch
        '***************************************************************
        'add attribute 1 - User-Name
        mydebug.message("a", "seradius.create.userid string value=" & sUserID)
        ' The next line replaces this array with the encoded bytes, so the size declared here does
        ' not affect the packet.
        Dim bytUserID(sUserID.Length) As Byte
        bytUserID = e.GetBytes(sUserID)
        bytAttribute(intAttributesCountInBuffer) = 1
        sOut = Hex(bytAttribute(intAttributesCountInBuffer)) & " "
        ' Attribute length is 2 header bytes plus the value, which is UBound+3. For example,
        ' "alice" in UTF-8 is 5 bytes, UBound 4, length 7.
        bytAttribute(intAttributesCountInBuffer + 1) = UBound(bytUserID) + 3
        sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + 1)) & " "
        For i = 0 To CShort(UBound(bytUserID))
            bytAttribute(intAttributesCountInBuffer + i + 2) = bytUserID(i)
            sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 2)) & " "
        Next
        ' Advances the write position by the full attribute length so the next attribute follows
        ' directly.
        intAttributesCountInBuffer = intAttributesCountInBuffer + UBound(bytUserID) + 3
        mydebug.message("a", "seradius.create.Hex User-Name Attribute=" & sOut)
        'add attribute 24 - State
        If sPassState <> "" Then
            mydebug.message("a", "seradius.create.state string value=" & sPassState)
            Dim bytState(sPassState.Length) As Byte
            bytState = e.GetBytes(sPassState)
            bytAttribute(intAttributesCountInBuffer) = 24
            sOut = Hex(bytAttribute(intAttributesCountInBuffer)) & " "
            bytAttribute(intAttributesCountInBuffer + 1) = UBound(bytState) + 3
            sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + 1)) & " "
            For i = 0 To CShort(UBound(bytState))
                bytAttribute(intAttributesCountInBuffer + i + 2) = bytState(i)
                sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 2)) & " "
            Next
            intAttributesCountInBuffer = intAttributesCountInBuffer + UBound(bytState) + 3
            mydebug.message("a", "seradius.create.Hex State Attribute=" & sOut)
        End If
        'end of add attribute 24 - State
        'add attribute 31 - Calling-Station-Id
        If sCallingStationID <> "" Then
            mydebug.message("a", "seradius.create.Calling-Station-Id string value=" & sCallingStationID)
            Dim bytCallingStationID(sCallingStationID.Length) As Byte
            bytCallingStationID = e.GetBytes(sCallingStationID)
            bytAttribute(intAttributesCountInBuffer) = 31
            sOut = Hex(bytAttribute(intAttributesCountInBuffer)) & " "
            bytAttribute(intAttributesCountInBuffer + 1) = UBound(bytCallingStationID) + 3
            sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + 1)) & " "
            For i = 0 To CShort(UBound(bytCallingStationID))
                bytAttribute(intAttributesCountInBuffer + i + 2) = bytCallingStationID(i)
                sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 2)) & " "
            Next
            intAttributesCountInBuffer = intAttributesCountInBuffer + UBound(bytCallingStationID) + 3
            mydebug.message("a", "seradius.create.Hex Calling-Station-Id Attribute=" & sOut)
        End If
        'end of add attribute 31 - Calling-Station-Id
        'add attribute 4 - IP Address Attribute
        If bytRadiusAttOther.Length > 1 Then
            mydebug.message("a", "seradius.create.skipping IP Address Attribute as RadiusAttOther has data")
        Else
            Dim ipAdd() As Byte
            ' Uses the first address of the local host; an IPv4 address gives 4 value bytes and an
            ' attribute length of 6.
            ipAdd = Dns.Resolve(Dns.GetHostName).AddressList(0).GetAddressBytes
            If ipAdd IsNot Nothing Then
                mydebug.message("a", "seradius.create.IP Address Attribute")
                bytAttribute(intAttributesCountInBuffer) = 4
                sOut = Hex(bytAttribute(intAttributesCountInBuffer)) & " "
                bytAttribute(intAttributesCountInBuffer + 1) = UBound(ipAdd) + 3
                sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + 1)) & " "
                For i = 0 To CShort(UBound(ipAdd))
                    bytAttribute(intAttributesCountInBuffer + i + 2) = ipAdd(i)
                    sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 2)) & " "
                Next
                intAttributesCountInBuffer = intAttributesCountInBuffer + UBound(ipAdd) + 3
                mydebug.message("a", "seradius.create.Hex IP Address Attribute=" & sOut)
            End If
        End If
        'end of add attribute 4 - IP Address Attribute
        '***************************************************************
        mydebug.message("a", "seradius.create.password string value=", sPassword)
        'MD5 hash of SharedSecret & authenticator buffer  
        Dim iSharedSecretLen As Integer = e.GetByteCount(sSharedSecret)
        Dim bytSharedSecret(iSharedSecretLen) As Byte
        Dim bytHashedSharedSecret(15) As Byte
        Dim MD5Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider()
        bytSharedSecret = e.GetBytes(sSharedSecret)
        ' Holds the secret bytes followed by the 16 authenticator bytes. The upper bound
        ' secretLen+15 gives a length of secretLen+16.
        Dim bytBufferMD5(iSharedSecretLen + 15) As Byte
        Dim intBufferMD5Current As Integer = 0
        'loading buffer with shared secret
        For i = 0 To iSharedSecretLen + 15
            If i < iSharedSecretLen Then
                bytBufferMD5(i) = bytSharedSecret(i)
            Else
                bytBufferMD5(i) = bytAuthenticator(i - iSharedSecretLen)
            End If
        Next
        sOut = ""
        For i = 0 To UBound(bytBufferMD5)
            sOut = sOut & Hex(bytBufferMD5(i)) & " "
        Next
        mydebug.message("a", "seradius.create.Hex SharedSecret & Authenticator=", sOut)
        ' First mask b1 = MD5(secret + request authenticator).
        bytHashedSharedSecret = MD5Hasher.ComputeHash(bytBufferMD5)
        'end MD5 hash of SharedSecret & RequestAuthenticator buffer
        sOut = ""
        For i = 0 To UBound(bytHashedSharedSecret)
            sOut = sOut & Hex(bytHashedSharedSecret(i)) & " "
        Next
        mydebug.message("a", "seradius.create.Hex Hashed Data =" & sOut)
        Dim sPassword1 As String = ""
        Dim sPassword2 As String = ""
        Dim sPassword3 As String = ""
        Dim sPassword4 As String = ""
        Dim iHowManyPasswords As Integer = 1
        ' Blocks are counted from the encoded bytes; sPassword1 to sPassword4 only feed the log,
        ' and the bytes sent come from PasswordBlock. For example, a 20-byte password makes 2
        ' blocks.
        Dim bytPasswordAll() As Byte = e.GetBytes(sPassword)
        ' The encoded password is split into 16-byte blocks, at most four. Bytes past the 64th
        ' are not sent.
        If bytPasswordAll.Length > 16 Then
            iHowManyPasswords = 2
            sPassword1 = Left(sPassword, 16)
            sPassword2 = Mid(sPassword, 17, 16)
            If bytPasswordAll.Length > 32 Then
                sPassword3 = Mid(sPassword, 33, 16)
                iHowManyPasswords = 3
            End If
            If bytPasswordAll.Length > 48 Then
                sPassword4 = Mid(sPassword, 49, 16)
                iHowManyPasswords = 4
            End If
        Else
            sPassword1 = sPassword
        End If
        mydebug.message("a", "seradius.create.password1=", sPassword1)
        mydebug.message("a", "seradius.create.password2=", sPassword2)
        mydebug.message("a", "seradius.create.password3=", sPassword3)
        mydebug.message("a", "seradius.create.password4=", sPassword4)
        'lets convert the passwords to byte arrays (be carful not to enter more than 16 chars as it only is a 16 byte array)
        Dim bytPassword1() As Byte = PasswordBlock(bytPasswordAll, 0)
        ReDim Preserve bytPassword1(15)
        Dim bytPassword2() As Byte = PasswordBlock(bytPasswordAll, 16)
        ReDim Preserve bytPassword2(15)
        Dim bytPassword3() As Byte = PasswordBlock(bytPasswordAll, 32)
        ReDim Preserve bytPassword3(15)
        Dim bytPassword4() As Byte = PasswordBlock(bytPasswordAll, 48)
        ReDim Preserve bytPassword4(15)
        ' Debug dumps show the first 151 bytes of bytAttribute at each stage and run only when
        ' debugging is on.
        If mydebug.bDebug = True Then
            sOut = ""
            For i = 0 To 150
                sOut = sOut & Hex(bytAttribute(i)) & " "
            Next
            mydebug.message("a", "bytAttribute without password=" & sOut)
        End If
        ' User-Password (type 2) goes after the other controlled attributes, at the current write
        ' position.
        bytAttribute(intAttributesCountInBuffer) = 2
        sOut = Hex(bytAttribute(intAttributesCountInBuffer)) & " "
        Dim intUserPasswordLength As Integer
        ' Length is 2 plus 16 per block: 18, 34, 50 or 66 bytes for 1 to 4 blocks.
        Select Case iHowManyPasswords
            Case 1
                intUserPasswordLength = UBound(bytPassword1) + 3
            Case 2
                intUserPasswordLength = UBound(bytPassword1) + UBound(bytPassword2) + 4
            Case 3
                intUserPasswordLength = UBound(bytPassword1) + UBound(bytPassword2) + UBound(bytPassword3) + 5
            Case 4
                intUserPasswordLength = UBound(bytPassword1) + UBound(bytPassword2) + UBound(bytPassword3) + UBound(bytPassword4) + 6
        End Select
        bytAttribute(intAttributesCountInBuffer + 1) = intUserPasswordLength
        sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + 1)) & " "
        '(create hashed data & password data)---------------
        'utilize hashed data to encrypt password
        Dim bytAppPassword(15) As Byte
        ' c1 = b1 XOR p1 is written at value offset 2; bytAppPassword keeps c1 because the next
        ' mask is derived from it.
        For i = 0 To 15
            bytAppPassword(i) = bytHashedSharedSecret(i) Xor bytPassword1(i)
            bytAttribute(intAttributesCountInBuffer + i + 2) = bytHashedSharedSecret(i) Xor bytPassword1(i)
            sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 2)) & " "
        Next
        mydebug.message("a", "seradius.create.Hex SharedSecret & First Password XOR=" & sOut)
        '----------------------------------------------------- 
        If mydebug.bDebug = True Then
            sOut = ""
            For i = 0 To 150
                sOut = sOut & Hex(bytAttribute(i)) & " "
            Next
            mydebug.message("a", "bytAttribute with password 1= " & sOut)
        End If
        Dim bytAppPassword2(15) As Byte
        ' Each further block is masked with MD5(secret + previous ciphertext block), so the blocks
        ' must be produced in order.
        If iHowManyPasswords >= 2 Then
            'Next Password = MD5(Shared Secret + previous password) XOR Password
            'MD5 hash of SharedSecret & previous password
            Dim bytBufferMD52(iSharedSecretLen + 15) As Byte
            'loading buffer with shared secret
            For i = 0 To iSharedSecretLen + 15
                If i < iSharedSecretLen Then
                    bytBufferMD52(i) = bytSharedSecret(i)
                Else
                    bytBufferMD52(i) = bytAppPassword(i - iSharedSecretLen)
                End If
            Next
            For i = 0 To UBound(bytBufferMD52)
                sOut = sOut & Hex(bytBufferMD52(i)) & " "
            Next
            mydebug.message("a", "seradius.create.Hex SharedSecret & Second Password XOR=", sOut)
            Dim bytHashedSharedSecret2(15) As Byte
            bytHashedSharedSecret2 = MD5Hasher.ComputeHash(bytBufferMD52)
            sOut = ""
            For i = 0 To UBound(bytHashedSharedSecret2)
                sOut = sOut & Hex(bytHashedSharedSecret2(i)) & " "
            Next
            mydebug.message("a", "seradius.create.Hex Hashed Data =" & sOut)
            For i = 0 To 15
                bytAppPassword2(i) = bytHashedSharedSecret2(i) Xor bytPassword2(i)
                ' Block 2's value starts 16 bytes after block 1, at offset 18 from the attribute's
                ' type byte.
                bytAttribute(intAttributesCountInBuffer + i + 18) = bytHashedSharedSecret2(i) Xor bytPassword2(i)
                sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 18)) & " "
            Next
        End If
        If mydebug.bDebug = True Then
            sOut = ""
            For i = 0 To 150
                sOut = sOut & Hex(bytAttribute(i)) & " "
            Next
            mydebug.message("a", "bytAttribute with password 1 and 2=" & sOut)
        End If
        Dim bytAppPassword3(15) As Byte
        If iHowManyPasswords >= 3 Then
            'Next Password = MD5(Shared Secret + previous password) XOR Password
            'MD5 hash of SharedSecret & previous password
            Dim bytBufferMD53(iSharedSecretLen + 15) As Byte
            'loading buffer with shared secret
            For i = 0 To iSharedSecretLen + 15
                If i < iSharedSecretLen Then
                    bytBufferMD53(i) = bytSharedSecret(i)
                Else
                    bytBufferMD53(i) = bytAppPassword2(i - iSharedSecretLen)
                End If
            Next
            For i = 0 To UBound(bytBufferMD53)
                sOut = sOut & Hex(bytBufferMD53(i)) & " "
            Next
            mydebug.message("a", "seradius.create.Hex SharedSecret & Third Password XOR=", sOut)
            Dim bytHashedSharedSecret3(15) As Byte
            bytHashedSharedSecret3 = MD5Hasher.ComputeHash(bytBufferMD53)
            sOut = ""
            For i = 0 To UBound(bytHashedSharedSecret3)
                sOut = sOut & Hex(bytHashedSharedSecret3(i)) & " "
            Next
            mydebug.message("a", "seradius.create.Hex Hashed Data =" & sOut)
            For i = 0 To 15
                bytAppPassword3(i) = bytHashedSharedSecret3(i) Xor bytPassword3(i)
                ' Block 3 goes at offset 34 and is masked with a hash of the secret and c2.
                bytAttribute(intAttributesCountInBuffer + i + 34) = bytHashedSharedSecret3(i) Xor bytPassword3(i)
                sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 34)) & " "
            Next
        End If
        If mydebug.bDebug = True Then
            sOut = ""
            For i = 0 To 150
                sOut = sOut & Hex(bytAttribute(i)) & " "
            Next
            mydebug.message("a", "bytAttribute with password 1 2 and 3=" & sOut)
        End If
        If iHowManyPasswords >= 4 Then
            'Next Password = MD5(Shared Secret + previous password) XOR Password
            'MD5 hash of SharedSecret & previous password
            Dim bytBufferMD54(iSharedSecretLen + 15) As Byte
            'loading buffer with shared secret
            For i = 0 To iSharedSecretLen + 15
                If i < iSharedSecretLen Then
                    bytBufferMD54(i) = bytSharedSecret(i)
                Else
                    bytBufferMD54(i) = bytAppPassword3(i - iSharedSecretLen)
                End If
            Next
            For i = 0 To UBound(bytBufferMD54)
                sOut = sOut & Hex(bytBufferMD54(i)) & " "
            Next
            mydebug.message("a", "seradius.create.Hex SharedSecret & Fourth Password XOR=", sOut)
            Dim bytHashedSharedSecret4(15) As Byte
            bytHashedSharedSecret4 = MD5Hasher.ComputeHash(bytBufferMD54)
            sOut = ""
            For i = 0 To UBound(bytHashedSharedSecret4)
                sOut = sOut & Hex(bytHashedSharedSecret4(i)) & " "
            Next
            mydebug.message("a", "seradius.create.Hex Hashed Data =" & sOut)
            For i = 0 To 15
                ' Block 4 goes at offset 50 and is masked with a hash of the secret and c3; no
                ' later block depends on it.
                bytAttribute(intAttributesCountInBuffer + i + 50) = bytHashedSharedSecret4(i) Xor bytPassword4(i)
                sOut = sOut & Hex(bytAttribute(intAttributesCountInBuffer + i + 50)) & " "
            Next
        End If
        If mydebug.bDebug = True Then
            sOut = ""
            For i = 0 To 150
                sOut = sOut & Hex(bytAttribute(i)) & " "
            Next
            mydebug.message("a", "bytAttribute with password 1 2 3 and 4=" & sOut)
        End If
        '-----------------------------------------------------
        intAttributesCountInBuffer = intAttributesCountInBuffer + intUserPasswordLength
        mydebug.message("a", "seradius.create.Hex User-Password Attribute=" & sOut)
        '***************************************************************
        mydebug.message("a", "seradius.create.bytRadiusAttOther.Length=" & bytRadiusAttOther.Length)
        'calculate length
        Dim sngPacketLen As Integer = intAttributesCountInBuffer + 20 + If(bytRadiusAttOther.Length > 1, bytRadiusAttOther.Length, 0)
        mydebug.message("a", "seradius.create.Length of return packet=" & sngPacketLen)
        ' Build the actual byte array and place in the length
        Dim bytPacket(sngPacketLen - 1) As Byte
        'Add Access Request
        bytPacket(0) = 1
        sOut = Hex(bytPacket(0)) & " "
        mydebug.message("a", "seradius.create.Hex Access Request=" & sOut)
        Dim intNumRand As New Random
        ' Random fills the one-byte bytSessionID, which Send later compares with byte 1 of the
        ' reply.
        intNumRand.NextBytes(bytSessionID)
        bytPacket(1) = bytSessionID(0)
        sOut = sOut & Hex(bytPacket(1)) & " "
        mydebug.message("a", "seradius.create.Hex after adding identifier          =" & sOut)
        'Add Length
        If sngPacketLen < 256 Then
            bytPacket(2) = 0
            bytPacket(3) = CByte(sngPacketLen)
        Else
            bytPacket(2) = CByte(sngPacketLen \ 256) 'High-order byte
            bytPacket(3) = CByte(sngPacketLen Mod 256) 'Low-order byte
        End If
        sOut = sOut & Hex(bytPacket(2)) & " "
        sOut = sOut & Hex(bytPacket(3)) & " "
        mydebug.message("a", "seradius.create.Hex after adding response            =" & sOut)
        ' Add the authenticator
        For i = 4 To 19
            bytPacket(i) = bytAuthenticator(i - 4)
            sOut = sOut & Hex(bytPacket(i)) & " "
        Next
        mydebug.message("a", "seradius.create.Hex after adding authenticator       =" & sOut)
        ' The controlled attributes follow the header at offset 20.
        For i = 0 To intAttributesCountInBuffer - 1
            bytPacket(i + 20) = bytAttribute(i)
            sOut = sOut & Hex(bytPacket(i + 20)) & " "
        Next
        mydebug.message("a", "seradius.create.Hex Radius With Controlled Attributes=" & sOut)
        ' bytRadiusAttOther is appended byte for byte after the controlled attributes, without
        ' being checked or parsed.
        If bytRadiusAttOther.Length > 1 Then
            For i = 0 To bytRadiusAttOther.Length - 1
                bytPacket(i + 20 + intAttributesCountInBuffer) = bytRadiusAttOther(i)
                sOut = sOut & Hex(bytPacket(i + 20 + intAttributesCountInBuffer)) & " "
            Next
            mydebug.message("a", "seradius.create.Hex Radius Data=" & sOut)
        End If
        mydebug.message("a", "seradius.create.Hex Radius Data=" & BitConverter.ToString(bytPacket))
        ' Handing back bytPacket here makes it the datagram Send puts on the wire.
        create = bytPacket
        Exit Function
L0:
        ' Logs the error, then continues after the statement that raised it.
        If Err.Number <> 0 Then
            mydebug.message("a", "seradius.create.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
End Class
