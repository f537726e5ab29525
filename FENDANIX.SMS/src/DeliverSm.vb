' Converts SMPP deliver_sm packets and their deliver_sm_resp replies between wire bytes and
' objects. Parsing runs through ReadFromBuffer, which reads the header and fixed fields in wire
' order, then the optional TLVs. It then takes concatenation data from the SAR TLVs or from the
' user data header, and builds the matching response. ToSmppBuffer walks the same fields in the
' same order and prepends the command length, so the two methods must change together. Binary
' serialization and the static Serialize and Deserialize helpers both go through these two
' methods. The wire bytes are the only state they carry.
Imports FENDANIX.SMS
Imports FENDANIX.SMS.FENDANIX.SMS.Encodings
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Text

''' <summary>Represents a deliver_sm command</summary>
<Serializable()> Public Class DeliverSm
    Inherits Header
    Implements IPacket, ISerializable

    ''' <summary>
    ''' Parsed values are stored as read; only the ServiceType setter enforces its five-character
    ''' limit.
    ''' </summary>
    Private _service_type As String
    Private _source_addr_ton As Byte
    Private _source_addr_npi As Byte
    Private _source_addr As String
    Private _dest_addr_ton As Byte
    Private _dest_addr_npi As Byte
    Private _dest_addr As String
    ''' <summary>
    ''' Bit field: the low two bits give MessageMode, mask &amp;H3C gives MessageType, and mask
    ''' &amp;HC0 gives MessageFeature; ToSmppBuffer may also OR in &amp;H40.
    ''' </summary>
    Private _esm_class As Byte
    Private _protocol_id As Byte
    Private _priority_flag As Byte
    Private _shedule_delivery_time As String
    Private _validity_period As String
    ''' <summary>
    ''' Bit field split by SMSCReceipt (mask &amp;H3), Acknowledgement (mask &amp;HC) and
    ''' Notification (mask &amp;H10).
    ''' </summary>
    Private _registered_delivery As Byte
    Private _replace_if_present As Byte
    Private _data_coding As DataCodings
    Private _default_msg_id As Byte
    ''' <summary>
    ''' Overwritten on every ToSmppBuffer call with the length of the encoded user data.
    ''' </summary>
    Private _sm_length As Byte
    ''' <summary>
    ''' Raw short_message bytes; set only when the parsed sm_length is above zero, and used only to
    ''' build _user_data.
    ''' </summary>
    <NonSerialized()> Private _user_data_buf As SmppBuffer
    Private _user_data As UserData
    Private _optional As TLVCollection
    ''' <summary>
    ''' These three stay zero unless the SAR TLVs or a concatenation user data header supplied them.
    ''' </summary>
    Private _msg_ref_num As UInt16
    Private _totalSegments As Byte
    Private _segmentNumber As Byte

    Public Sub New()
        MyBase.New()
        Me._optional = New TLVCollection
    End Sub
    ''' <summary>
    ''' The packet exactly as received, length prefix included; Nothing for objects not built by
    ''' parsing.
    ''' </summary>
    Private _packetBytes As Byte()
    ''' <summary>
    ''' Copies only the four header fields from an already read header.
    ''' </summary>
    Friend Sub New(ByVal head As Header, ByVal buf As SmppBuffer)
        MyBase.New()
        Me._length = head.Length
        Me._command = head.Command
        Me._status = head.Status
        Me._sequence = head.Sequence
    End Sub
    ''' <summary>
    ''' Returns Nothing if any read fails; because offset is ByRef, it is then left wherever reading
    ''' stopped.
    ''' </summary>
    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As DeliverSm
        Dim offset_start As Integer = offset
        Dim packet As New DeliverSm
        Try
            packet.ReadFromBuffer(buf, offset)
        Catch
            packet = Nothing
        End Try
        Return packet
    End Function
    Friend Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim offset_start As Integer = offset
        Me._length = buf.SmppBufferToInt(offset)
        ' The length field counts itself, so it is compared with everything from the packet start,
        ' not from the current offset.
        If Me._length > buf.Buffer.Length - offset_start Then
            Throw New ArgumentOutOfRangeException("buf", "Command length exceeds the received data.")
        End If
        ' Offset has already moved 4 past the length field, so offset - 4 is the packet start; for
        ' a length of 60 this copies bytes offset_start to offset_start + 59.
        Me._packetBytes = New Byte(_length - 1) {}
        Dim i As Integer = 0
        While i < Me._length
            Me._packetBytes(i) = buf.Buffer(offset - 4 + i)
            Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
        End While
        ' The remaining reads must follow the deliver_sm wire order exactly, since each one
        ' advances offset past its own field.
        Me._command = CType(buf.SmppBufferToInt(offset), CommandSet)
        Me._status = CType(buf.SmppBufferToInt(offset), CommandStatus)
        Me._sequence = buf.SmppBufferToInt(offset)
        Me._service_type = buf.SmppBufferToCString(offset)
        Me._source_addr_ton = buf.SmppBufferToByte(offset)
        Me._source_addr_npi = buf.SmppBufferToByte(offset)
        Me._source_addr = buf.SmppBufferToCString(offset)
        Me._dest_addr_ton = buf.SmppBufferToByte(offset)
        Me._dest_addr_npi = buf.SmppBufferToByte(offset)
        Me._dest_addr = buf.SmppBufferToCString(offset)
        Me._esm_class = buf.SmppBufferToByte(offset)
        Me._protocol_id = buf.SmppBufferToByte(offset)
        Me._priority_flag = buf.SmppBufferToByte(offset)
        Me._shedule_delivery_time = buf.SmppBufferToCString(offset)
        Me._validity_period = buf.SmppBufferToCString(offset)
        Me._registered_delivery = buf.SmppBufferToByte(offset)
        Me._replace_if_present = buf.SmppBufferToByte(offset)
        Me._data_coding = CType(buf.SmppBufferToByte(offset), DataCodings)
        Me._default_msg_id = buf.SmppBufferToByte(offset)
        Me._sm_length = buf.SmppBufferToByte(offset)
        ' With sm_length 0 no short_message bytes are present, and _user_data_buf stays Nothing.
        If Me._sm_length > 0 Then
            Me._user_data_buf = New SmppBuffer(buf.SmppBufferToByteArray(offset, Me._sm_length))
        End If
        Me._optional = New TLVCollection
        ' Everything after the short message up to the declared length is read as TLVs; a TLV that
        ' runs past the buffer throws, and Parse turns that into Nothing.
        While (offset - offset_start) < Me._length
            Me._optional.Add(New TLV(buf, offset))
        End While

        ' This path and the user data header path below cannot both run, because _user_data_buf is
        ' set only when sm_length is above zero.
        If (Me._sm_length = 0) AndAlso (Me._optional IsNot Nothing) AndAlso (Me._optional.Count > 0) Then
            Dim tlv As TLV = Me._optional(OptionalTags.sar_msg_ref_num)
            If tlv IsNot Nothing Then
                ' The reference number is two bytes read through BytesToShort; the total and
                ' sequence TLVs use only their first byte.
                _msg_ref_num = SmppBuffer.BytesToShort(Me._optional(OptionalTags.sar_msg_ref_num).Value, 0)
            End If
            tlv = Me._optional(OptionalTags.sar_total_segments)
            If tlv IsNot Nothing Then
                _totalSegments = Me._optional(OptionalTags.sar_total_segments).Value(0)
            End If
            tlv = Me._optional(OptionalTags.sar_segment_seqnum)
            If tlv IsNot Nothing Then
                _segmentNumber = Me._optional(OptionalTags.sar_segment_seqnum).Value(0)
            End If
        End If
        If (_user_data_buf IsNot Nothing) AndAlso (_user_data_buf.Length > 0) Then 'The message is in userdata
            ' The header-indicator bit (&H40) must be known before parsing, because it decides
            ' whether UserData.Parse treats the leading bytes as a header.
            Dim udhi As Boolean = Me.MessageFeature = GSMSpecificFeatures.UDHI OrElse Me.MessageFeature = GSMSpecificFeatures.UDHIandReplyPath
            _user_data = UserData.Parse(_user_data_buf.Buffer, udhi)
            Dim hdr As UserDataHeader = _user_data.Headers(InformationElementIdentifiers.ConcatenatedShortMessages8bit)
            If hdr IsNot Nothing Then
                'Concatenated Short Messages 8 bit reference, using 1 byte
                _msg_ref_num = hdr.Data(0)
                _totalSegments = hdr.Data(1)
                _segmentNumber = hdr.Data(2)
            End If
            ' If both concatenation headers are present, the 16-bit one is read second and its
            ' values win.
            hdr = _user_data.Headers(InformationElementIdentifiers.ConcatenatedShortMessage16Bit)
            If hdr IsNot Nothing Then
                'Concatenated Short Messages 16 bit reference, using 2 bytes
                _msg_ref_num = SmppBuffer.BytesToShort(hdr.Data, 0)
                _totalSegments = hdr.Data(2)
                _segmentNumber = hdr.Data(3)
            End If
        Else
            ' An empty UserData keeps ToSmppBuffer and callers from meeting Nothing when no short
            ' message was sent.
            _user_data = New UserData
        End If
        ' The response copies this packet's sequence and checks its source address, so it is built
        ' only after every field is read.
        Me.m_response = New DeliverSmResp(Me)
    End Sub

    Friend Function ToSmppBuffer() As SmppBuffer
        ' Any user data header forces the UDHI bit on; the bit is never cleared here, even when
        ' there are no headers.
        If _user_data.Headers.Count > 0 Then
            _esm_class = _esm_class Or &H40
        End If
        ' Same field order as ReadFromBuffer, but both time fields are written through
        ' FStringToSmppBuffer with a width of 17 instead of as plain C strings.
        Dim smppBuf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CType(Me._command, UInt32)) + SmppBuffer.UIntToSmppBuffer(CType(Me._status, UInt32)) + SmppBuffer.UIntToSmppBuffer(Me._sequence) + SmppBuffer.CStringToSmppBuffer(Me.ServiceType) + SmppBuffer.ByteToSmppBuffer(Me._source_addr_ton) + SmppBuffer.ByteToSmppBuffer(Me._source_addr_npi) + SmppBuffer.CStringToSmppBuffer(Me._source_addr) + SmppBuffer.ByteToSmppBuffer(Me._dest_addr_ton) + SmppBuffer.ByteToSmppBuffer(Me._dest_addr_npi) + SmppBuffer.CStringToSmppBuffer(Me._dest_addr) + SmppBuffer.ByteToSmppBuffer(Me._esm_class) + SmppBuffer.ByteToSmppBuffer(Me._protocol_id) + SmppBuffer.ByteToSmppBuffer(Me._priority_flag) + SmppBuffer.FStringToSmppBuffer(Me._shedule_delivery_time, 17) + SmppBuffer.FStringToSmppBuffer(Me._validity_period, 17) + SmppBuffer.ByteToSmppBuffer(Me._registered_delivery) + SmppBuffer.ByteToSmppBuffer(Me._replace_if_present) + SmppBuffer.ByteToSmppBuffer(Convert.ToByte(Me._data_coding)) + SmppBuffer.ByteToSmppBuffer(Me._default_msg_id)
        Dim userdata_buf As SmppBuffer = _user_data.ToSmppBuffer()
        ' Convert.ToByte throws OverflowException when the encoded user data exceeds 255 bytes.
        Me._sm_length = Convert.ToByte(userdata_buf.Length)
        smppBuf += SmppBuffer.ByteToSmppBuffer(Me._sm_length)
        smppBuf += userdata_buf
        If Me._optional.Count > 0 Then
            Dim optional_buf As New SmppBuffer
            For Each tlv As TLV In Me._optional
                ' Zero-length TLVs are left out of the encoded packet.
                If tlv.Length > 0 Then
                    optional_buf += tlv.ToSmppBuffer
                End If
            Next
            smppBuf += optional_buf
        End If
        Me._length = Convert.ToUInt32(smppBuf.Length)
        ' The prefix counts its own 4 bytes: a 40-byte body gets a length of 44, while _length
        ' keeps 40.
        smppBuf = SmppBuffer.UIntToSmppBuffer(CUInt(Me._length + 4)) + smppBuf
        Return smppBuf
    End Function

    Public Property ServiceType() As String
        Get
            Return Me._service_type
        End Get
        Set(ByVal Value As String)
            Dim maxLength As Integer
            Dim parameter As String = Value
            maxLength = 5
            ' Five characters is the limit, so "ABCDE" is stored and "ABCDEF" throws.
            If (parameter.Length > maxLength) Then
                Throw New ArgumentOutOfRangeException("ServiceType", "Length too long. Should be not more than " & maxLength & " symbols.")
            Else
                Me._service_type = parameter
            End If
        End Set
    End Property

    Public ReadOnly Property SourceAddrTon() As Byte
        Get
            Return Me._source_addr_ton
        End Get
    End Property

    Public ReadOnly Property SourceAddrNpi() As Byte
        Get
            Return Me._source_addr_npi
        End Get
    End Property

    Public ReadOnly Property SourceAddr() As String
        Get
            Return Me._source_addr
        End Get
    End Property

    Public ReadOnly Property DestAddrTon() As Byte
        Get
            Return Me._dest_addr_ton
        End Get
    End Property

    Public ReadOnly Property DestAddrNpi() As Byte
        Get
            Return Me._dest_addr_npi
        End Get
    End Property

    Public ReadOnly Property DestAddr() As String
        Get
            Return Me._dest_addr
        End Get
    End Property

    Public ReadOnly Property DataCoding() As DataCodings
        Get
            Return Me._data_coding
        End Get
    End Property

    Public ReadOnly Property MessageReferenceNumber() As UInt16
        Get
            Return Me._msg_ref_num
        End Get
    End Property

    Public ReadOnly Property TotalSegments() As Byte
        Get
            Return Me._totalSegments
        End Get
    End Property

    Public ReadOnly Property SegmentNumber() As Byte
        Get
            Return Me._segmentNumber
        End Get
    End Property

    Public Property UserDataPdu() As UserData
        Get
            Return _user_data
        End Get
        Set(ByVal value As UserData)
            _user_data = value
        End Set
    End Property

    Public Property MessageMode() As MessageModes
        Get
            ' Only the low two bits are kept, so other esm_class bits never leak into the mode.
            Return CType((Me._esm_class And &H3), MessageModes)
        End Get
        Set(ByVal Value As MessageModes)
            ' The setter ORs the new value in, so bits set earlier for another mode stay set.
            Me._esm_class = Me._esm_class Or Convert.ToByte(Value)
        End Set
    End Property
    Public Property MessageType() As MessageTypes
        Get
            Return CType((Me._esm_class And &H3C), MessageTypes)
        End Get
        Set(ByVal Value As MessageTypes)
            Me._esm_class = Me._esm_class Or Convert.ToByte(Value)
        End Set
    End Property

    Public ReadOnly Property MessageFeature() As GSMSpecificFeatures
        Get
            Return CType((Me._esm_class And &HC0), GSMSpecificFeatures)
        End Get
    End Property

    Public Property SMSCReceipt() As SMSCDeliveryReceipt
        Get
            Return CType((Me._registered_delivery And &H3), SMSCDeliveryReceipt)
        End Get
        Set(ByVal Value As SMSCDeliveryReceipt)
            ' Like the esm_class setters, this only adds bits to registered_delivery and never
            ' removes them.
            Me._registered_delivery = Me._registered_delivery Or Convert.ToByte(Value)
        End Set
    End Property

    Public Property Acknowledgement() As SMEAcknowledgement
        Get
            Return CType((Me._registered_delivery And &HC), SMEAcknowledgement)
        End Get
        Set(ByVal Value As SMEAcknowledgement)
            Me._registered_delivery = Me._registered_delivery Or Convert.ToByte(Value)
        End Set
    End Property

    Public Property Notification() As IntermediateNotification
        Get
            Return CType((Me._registered_delivery And &H10), IntermediateNotification)
        End Get
        Set(ByVal Value As IntermediateNotification)
            Me._registered_delivery = Me._registered_delivery Or Convert.ToByte(Value)
        End Set
    End Property

    Public ReadOnly Property [Optional]() As TLVCollection
        Get
            Return Me._optional
        End Get
    End Property

    ''' <summary>
    ''' Returns the same array instance that ReadFromBuffer filled, not a copy.
    ''' </summary>
    Public ReadOnly Property PacketBytes() As Byte()
        Get
            Return Me._packetBytes
        End Get
    End Property


    Private m_response As DeliverSmResp

    ''' <summary>
    ''' Filled automatically after parsing; replace it to send a different status back.
    ''' </summary>
    Public Property Response() As DeliverSmResp
        Get
            Return Me.m_response
        End Get
        Set(ByVal value As DeliverSmResp)
            Me.m_response = value
        End Set
    End Property

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function

    ''' <summary>
    ''' Encodes through ToSmppBuffer, which also updates sm_length, _length and possibly esm_class
    ''' on the instance.
    ''' </summary>
    Shared Function Serialize(ByVal deliver As DeliverSm) As Byte()
        Return deliver.GetBytes
    End Function

    ''' <summary>
    ''' Reads from offset zero and returns Nothing for data that fails to parse.
    ''' </summary>
    Shared Function Deserialize(ByVal data As Byte()) As DeliverSm
        Dim offset As Integer = 0
        Dim buf As New SmppBuffer(data)
        Return Parse(buf, offset)
    End Function

    ''' <summary>
    ''' Rebuilds the object by parsing the wire bytes that GetObjectData stored under "bytes".
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        If info Is Nothing Then Throw New ArgumentNullException("info")
        Dim buf As New SmppBuffer(CType(info.GetValue("bytes", GetType(Byte())), Byte()))
        Dim offset As Integer = 0
        ReadFromBuffer(buf, offset)
    End Sub

    Private Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If info Is Nothing Then Throw New ArgumentNullException("info")
        ' The object is stored as its wire encoding, so field changes survive only if they affect
        ' ToSmppBuffer.
        info.AddValue("bytes", CType(Me, IPacket).GetBytes)
    End Sub

End Class

''' <summary>Represents a deliver_sm_resp command</summary>
<Serializable()> Public Class DeliverSmResp
    Inherits Header
    Implements IPacket, ISerializable

    ''' <summary>
    ''' Always written as a single byte; ReadFromBuffer reads it only when the body goes past the
    ''' 16-byte header.
    ''' </summary>
    Private _message_id As Byte = 0
    Private _optional As TLVCollection

    Public ReadOnly Property [Optional]() As TLVCollection
        Get
            Return _optional
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        Me._optional = New TLVCollection
        Me._command = CommandSet.DeliverSmResp
        ' Takes a fresh sequence number, so a response built this way does not match any request
        ' until the sequence is set.
        Me._sequence = SequenceGenerator.Counter
    End Sub
    Public Sub New(ByVal status As CommandStatus, ByVal sequence As UInt32)
        MyBase.New()
        Me._optional = New TLVCollection
        Me._command = CommandSet.DeliverSmResp
        Me._sequence = sequence
        Me._status = status
    End Sub
    Public Sub New(ByVal dp As DeliverSm)
        MyBase.New()
        Me._optional = New TLVCollection
        Me._command = CommandSet.DeliverSmResp
        Me._sequence = dp.Sequence
        ' VB string equality treats Nothing as equal to String.Empty, so both give
        ' ESME_RINVSRCADR; otherwise the status keeps its default.
        If (dp.SourceAddr = String.Empty) OrElse dp.SourceAddr Is Nothing Then
            Me._status = CommandStatus.ESME_RINVSRCADR
        End If
    End Sub

    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As DeliverSmResp
        Dim offset_start As Integer = offset
        Dim packet As New DeliverSmResp
        Try
            packet.ReadFromBuffer(buf, offset)
        Catch
            packet = Nothing
        End Try
        Return packet
    End Function

    Private Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim offset_start As Integer = offset
        _length = buf.SmppBufferToInt(offset)
        _command = CType(buf.SmppBufferToInt(offset), CommandSet)
        _status = CType(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
        ' A length of 16 is a bare header, so message_id and TLVs are read only when there is more
        ' data.
        If _length > 16 Then
            _message_id = buf.SmppBufferToByte(offset)
            ' TLVs fill the rest of the declared length, measured from the start of the length
            ' field.
            While (offset - offset_start) < _length
                _optional.Add(New TLV(buf, offset))
            End While
        End If
    End Sub

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim smppBuf As SmppBuffer
        ' The message_id byte is always written, so an encoded response is at least 17 bytes.
        smppBuf = SmppBuffer.UIntToSmppBuffer(CType(Me._command, UInt32)) + SmppBuffer.UIntToSmppBuffer(CType(Me._status, UInt32)) + SmppBuffer.UIntToSmppBuffer(Me._sequence) + SmppBuffer.ByteToSmppBuffer(Me._message_id)
        If Me._optional.Count > 0 Then
            Dim optional_buf As New SmppBuffer
            For Each tlv As TLV In Me._optional
                optional_buf += tlv.ToSmppBuffer
            Next
            smppBuf += optional_buf
        End If
        Me._length = Convert.ToUInt32(smppBuf.Length)
        ' Unlike DeliverSm, _length here keeps the full length including the 4-byte prefix.
        Me._length += Convert.ToUInt32(4)
        smppBuf = SmppBuffer.UIntToSmppBuffer(Me._length) + smppBuf
        Return smppBuf
    End Function

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function

    Shared Function Serialize(ByVal deliver As DeliverSmResp) As Byte()
        Return deliver.GetBytes
    End Function

    Shared Function Deserialize(ByVal data As Byte()) As DeliverSmResp
        Dim offset As Integer = 0
        Dim buf As New SmppBuffer(data)
        Return Parse(buf, offset)
    End Function


    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        If info Is Nothing Then Throw New ArgumentNullException("info")
        ' ReadFromBuffer adds to _optional without creating it, so the collection must exist
        ' before parsing.
        Me._optional = New TLVCollection
        Dim buf As New SmppBuffer(CType(info.GetValue("bytes", GetType(Byte())), Byte()))
        Dim offset As Integer = 0
        ReadFromBuffer(buf, offset)
    End Sub

    Private Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If info Is Nothing Then Throw New ArgumentNullException("info")
        ' Stores the same wire bytes that the deserialization constructor reads back.
        info.AddValue("bytes", Serialize(Me))
    End Sub


End Class
