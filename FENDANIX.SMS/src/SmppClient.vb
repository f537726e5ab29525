Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' SMPP 3.4 client (ESME) over one TCP connection, bound as transceiver. Each request waits
''' for the reply with its sequence number, or a generic_nack, for up to Timeout milliseconds;
''' enquire_link and deliver_sm that the SMSC sends meanwhile are answered. A failed exchange
''' closes the connection and gives a reply object holding one of the SMPPCLIENT_* statuses.
''' </summary>
Public Class SmppClient

#Region "Variables"
    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _status As ConnectionStatus = ConnectionStatus.Closed
#End Region

#Region "Properties"
    ''' <summary> TON and NPI of the address range sent with bind </summary>
    Public Property AddrTon() As Byte
    Public Property AddrNpi() As Byte
    Public Property SystemType() As String
    ''' <summary> Milliseconds for connect and for each reply; 0 waits without end </summary>
    Public Property Timeout() As Integer = 30000

    Public ReadOnly Property Status() As ConnectionStatus
        Get
            Return _status
        End Get
    End Property
#End Region

#Region "Connection"
    Public Function Connect(ByVal host As String, ByVal port As Integer) As Boolean
        Disconnect()
        Try
            _client = New TcpClient()
            Dim ar As IAsyncResult = _client.BeginConnect(host, port, Nothing, Nothing)
            If Not ar.AsyncWaitHandle.WaitOne(If(Timeout > 0, Timeout, -1)) Then
                Disconnect()
                Return False
            End If
            _client.EndConnect(ar)
            _client.ReceiveTimeout = Timeout
            _client.SendTimeout = Timeout
            _stream = _client.GetStream()
            _status = ConnectionStatus.Connected
            Return True
        Catch
            Disconnect()
            Return False
        End Try
    End Function

    Public Sub Disconnect()
        If _client IsNot Nothing Then
            _client.Close()
        End If
        _client = Nothing
        _stream = Nothing
        _status = ConnectionStatus.Closed
    End Sub

    ''' <summary>
    ''' Binds as transceiver. Status becomes Bound only on ESME_ROK.
    ''' </summary>
    Public Function Bind(ByVal systemId As String, ByVal password As String) As pduBindResp
        Dim pdu As New pduBind
        pdu.SystemId = systemId
        pdu.Password = password
        pdu.SystemType = SystemType
        pdu.AddrTon = AddrTon
        pdu.AddrNpi = AddrNpi
        Dim err As CommandStatus
        Dim buf As SmppBuffer = Request(pdu.ToSmppBuffer(), pdu.Sequence, err)
        If buf Is Nothing Then
            Return New pduBindResp(err, CommandSet.BindTransceiverResp, pdu.Sequence)
        End If
        Dim head As Header = Header.Parse(buf, 0)
        If head.Command <> CommandSet.BindTransceiverResp Then
            Return New pduBindResp(head)
        End If
        Dim res As pduBindResp = pduBindResp.Parse(buf, 0)
        If res.Status = CommandStatus.ESME_ROK Then
            _status = ConnectionStatus.Bound
        End If
        Return res
    End Function

    ''' <summary>
    ''' Status goes back to Connected on ESME_ROK; the caller then disconnects.
    ''' </summary>
    Public Function UnBind() As pduUnBindResp
        Dim pdu As New pduUnBind
        Dim err As CommandStatus
        Dim buf As SmppBuffer = Request(pdu.ToSmppBuffer(), pdu.Sequence, err)
        If buf Is Nothing Then
            Return New pduUnBindResp(err, pdu.Sequence)
        End If
        Dim res As New pduUnBindResp(Header.Parse(buf, 0), buf)
        If res.Command = CommandSet.UnbindResp AndAlso res.Status = CommandStatus.ESME_ROK Then
            _status = ConnectionStatus.Connected
        End If
        Return res
    End Function
#End Region

#Region "Submit"
    ''' <summary>
    ''' Builds the submit_sm packets for one text. Payload mode puts the whole text in a
    ''' message_payload TLV. Otherwise a text longer than one SMS (160 bytes of the GSM
    ''' alphabet, 140 of any other coding) is cut into parts, each carrying an 8-bit
    ''' concatenation header: reference, total parts, part number.
    ''' </summary>
    Public Function PrepareSubmit(ByVal mode As SubmitMode, ByVal srcTon As Byte, ByVal srcNpi As Byte, ByVal srcAddr As String, ByVal destTon As Byte, ByVal destNpi As Byte, ByVal destAddr As String, ByVal coding As DataCodings, ByVal text As String) As List(Of SubmitSm)
        Dim res As New List(Of SubmitSm)
        Dim bytes As Byte() = GetMessageBytes(text, coding)
        Dim sevenBit As Boolean = TypeOf GetEncoding(coding) Is Encodings.GSMEncoding
        Dim oneSms As Integer = If(sevenBit, 160, 140)
        Dim part As Integer = If(sevenBit, 153, 134)
        If mode = SubmitMode.Payload OrElse bytes.Length <= oneSms Then
            Dim sm As New SubmitSm("", srcTon, srcNpi, srcAddr, destTon, destNpi, destAddr)
            sm.DataCoding = coding
            If mode = SubmitMode.Payload Then
                sm.Optional.AddMessagePayload(bytes)
            Else
                sm.ShortMessageBytes = bytes
            End If
            res.Add(sm)
            Return res
        End If
        Dim total As Integer = (bytes.Length + part - 1) \ part
        Dim ref As Byte = SequenceGenerator.ByteCounter
        For i As Integer = 0 To total - 1
            Dim sm As New SubmitSm("", srcTon, srcNpi, srcAddr, destTon, destNpi, destAddr)
            sm.DataCoding = coding
            sm.UserDataPdu.Headers.AddConcatenatedShortMessages8bit(ref, CByte(total), CByte(i + 1))
            Dim len As Integer = Math.Min(part, bytes.Length - i * part)
            Dim piece(len - 1) As Byte
            Array.Copy(bytes, i * part, piece, 0, len)
            sm.ShortMessageBytes = piece
            res.Add(sm)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Sends each packet in turn and gives one reply for each, in the same order.
    ''' </summary>
    Public Function Submit(ByVal list As List(Of SubmitSm)) As List(Of SubmitSmResp)
        Dim res As New List(Of SubmitSmResp)
        For Each sm As SubmitSm In list
            Dim err As CommandStatus = CommandStatus.ESME_RINVMSGLEN
            Dim buf As SmppBuffer = Nothing
            Try
                buf = Request(sm.ToSmppBuffer(), sm.Sequence, err)
            Catch ex As OverflowException
                ' More than 255 bytes of user data
            End Try
            If buf Is Nothing Then
                res.Add(New SubmitSmResp(err, sm.Sequence))
            ElseIf Header.Parse(buf, 0).Command = CommandSet.SubmitSmResp Then
                res.Add(SubmitSmResp.Parse(buf, 0))
            Else
                res.Add(New SubmitSmResp(Header.Parse(buf, 0), buf))
            End If
        Next
        Return res
    End Function
#End Region

#Region "Message text"
    Public Shared Function GetMessageText(ByVal bytes As Byte(), ByVal coding As DataCodings) As String
        If bytes Is Nothing Then Return String.Empty
        Return GetEncoding(coding).GetString(bytes)
    End Function

    Public Shared Function GetMessageBytes(ByVal text As String, ByVal coding As DataCodings) As Byte()
        If text Is Nothing Then Return New Byte() {}
        Return GetEncoding(coding).GetBytes(text)
    End Function

    ''' <summary>
    ''' The character set each data_coding names; GSM default alphabet codings use the library's
    ''' GSMEncoding (one septet per byte), 8-bit data one byte per character.
    ''' </summary>
    Private Shared Function GetEncoding(ByVal coding As DataCodings) As Encoding
        Select Case coding
            Case DataCodings.Default, DataCodings.DefaultFlashSMS, DataCodings.Class0, DataCodings.Class1, DataCodings.Class2, DataCodings.Class3
                Return New Encodings.GSMEncoding()
            Case DataCodings.ASCII
                Return Encoding.ASCII
            Case DataCodings.UCS2, DataCodings.UnicodeFlashSMS
                Return Encoding.BigEndianUnicode
            Case DataCodings.Cyrllic
                Return Encoding.GetEncoding(28595)
            Case DataCodings.LatinHebrew
                Return Encoding.GetEncoding(28598)
            Case Else
                Return Encoding.GetEncoding(28591)
        End Select
    End Function
#End Region

#Region "Exchange"
    ''' <summary>
    ''' Sends one packet and returns the reply to it, or Nothing with err set when there is
    ''' no connection (SMPPCLIENT_NOCONN) or no reply in time (SMPPCLIENT_RCVTIMEOUT).
    ''' </summary>
    Private Function Request(ByVal pdu As SmppBuffer, ByVal sequence As UInt32, ByRef err As CommandStatus) As SmppBuffer
        err = CommandStatus.SMPPCLIENT_NOCONN
        If _stream Is Nothing Then Return Nothing
        Try
            _stream.Write(pdu.Buffer, 0, pdu.Length)
            Do
                Dim buf As SmppBuffer = ReadPacket()
                Dim head As Header = Header.Parse(buf, 0)
                Select Case head.Command
                    Case CommandSet.EnquireLink
                        Send(New EnquireLinkResp(CommandStatus.ESME_ROK, head.Sequence).ToSmppBuffer())
                    Case CommandSet.DeliverSm
                        Dim dlv As DeliverSm = DeliverSm.Parse(buf, 0)
                        Send(If(dlv IsNot Nothing, dlv.Response, New DeliverSmResp(CommandStatus.ESME_RSYSERR, head.Sequence)).ToSmppBuffer())
                    Case CommandSet.GenericNack
                        Return buf
                    Case Else
                        If head.Sequence = sequence Then Return buf
                End Select
            Loop
        Catch ex As Exception
            Dim sock As SocketException = TryCast(ex.InnerException, SocketException)
            If sock IsNot Nothing AndAlso (sock.SocketErrorCode = SocketError.TimedOut OrElse sock.SocketErrorCode = SocketError.WouldBlock) Then
                err = CommandStatus.SMPPCLIENT_RCVTIMEOUT
            End If
            Disconnect()
            Return Nothing
        End Try
    End Function

    Private Sub Send(ByVal pdu As SmppBuffer)
        _stream.Write(pdu.Buffer, 0, pdu.Length)
    End Sub

    ''' <summary> One whole packet: the 4-byte length, then the rest it counts </summary>
    Private Function ReadPacket() As SmppBuffer
        Dim head As Byte() = ReadBytes(4)
        Dim len As UInt32 = New SmppBuffer(head).SmppBufferToInt(0)
        If len < 16 Then Throw New IO.InvalidDataException("command_length " & len)
        Dim res As Byte() = New Byte(CInt(len) - 1) {}
        head.CopyTo(res, 0)
        ReadBytes(CInt(len) - 4).CopyTo(res, 4)
        Return New SmppBuffer(res)
    End Function

    Private Function ReadBytes(ByVal count As Integer) As Byte()
        Dim res As Byte() = New Byte(count - 1) {}
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = _stream.Read(res, got, count - got)
            If n = 0 Then Throw New IO.EndOfStreamException()
            got += n
        End While
        Return res
    End Function
#End Region

End Class
