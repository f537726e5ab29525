' Holds one SMPP submit_sm request and converts it to and from its wire form. Property setters
' check lengths and formats and pack several flag groups into the esm_class and
' registered_delivery bytes. ToSmppBuffer writes the header and mandatory fields in protocol
' order, then the user data and TLVs, and ReadFromBuffer reads them back in the same order. The
' message text lives in a UserData object whose bytes depend on DataCoding, so the coding should
' be set before the text. Parse, Deserialize and the ISerializable constructor all go through
' ReadFromBuffer, while Serialize, GetObjectData and GetBytes go through ToSmppBuffer.
Imports System.Text.RegularExpressions

''' <summary>
''' With ISerializable, only the encoded PDU bytes are stored, under the key "bytes", and they are
''' parsed again on restore.
''' </summary>
<Serializable()> _
Public Class SubmitSm
    Inherits Header
    Implements IPacket, System.Runtime.Serialization.ISerializable

    'mandatory params
    Private _service_type As String
    Private _source_addr_ton As Byte
    Private _source_addr_npi As Byte
    Private _source_addr As String

    Private _dest_addr_ton As Byte
    Private _dest_addr_npi As Byte
    Private _dest_addr As String

    Private _esm_class As Byte
    Private _protocol_id As Byte
    Private _priority_flag As Byte
    Private _shedule_delivery_time As String
    Private _validity_period As String
    Private _registered_delivery As Byte
    Private _replace_if_present As Byte
    ''' <summary>
    ''' UCS2 is the default, so ShortMessage encodes text with it unless DataCoding is changed
    ''' first.
    ''' </summary>
    Private _data_coding As DataCodings = DataCodings.UCS2
    Private _default_msg_id As Byte

    ''' <summary>
    ''' ToSmppBuffer recomputes this from the encoded user data on each call, and ReadFromBuffer
    ''' uses it to know how many user data bytes follow.
    ''' </summary>
    Private _sm_length As Byte
    Private _user_data_buf As SmppBuffer

    Private _user_data As UserData

    Private _optional As TLVCollection

    'ctor

    Public Sub New()
        ' Command and sequence are set at construction, so a PDU built with New() already carries
        ' a sequence number; ReadFromBuffer overwrites both with the received values.
        _command = CommandSet.SubmitSm
        _sequence = SequenceGenerator.Counter
        _optional = New TLVCollection()
        _user_data = New UserData()
    End Sub

    Public Sub New(ByVal ServiceType As String, _
                   ByVal SrcTon As Byte, _
                   ByVal SrcNpi As Byte, _
                   ByVal SrcAddr As String, _
                   ByVal DestTon As Byte, _
                   ByVal DestNpi As Byte, _
                   ByVal DestAddr As String)

        ' Chaining to New() first creates the TLV and user data objects; the assignments below
        ' then go through the property setters, so the service type and address length checks
        ' apply.
        Me.New()

        Me.ServiceType = ServiceType

        Me.SrcTon = SrcTon
        Me.SrcNpi = SrcNpi
        Me.SrcAddr = SrcAddr

        Me.DestTon = DestTon
        Me.DestNpi = DestNpi
        Me.DestAddr = DestAddr

    End Sub

    'properties

    Public Property ServiceType() As String
        Get
            Return _service_type
        End Get
        Set(ByVal value As String)
            ' Allows at most 5 characters, leaving the sixth byte of the field for the C-string
            ' terminator; Nothing is accepted.
            Dim len As Integer = 6 - 1
            If ((Not value Is Nothing) AndAlso (value.Length > len)) Then
                Throw New ArgumentOutOfRangeException("ServiceType", "Length too long. Shouldn't be more than " + (len).ToString() + " symbols.")
            End If
            _service_type = value
        End Set
    End Property

    Public Property SrcTon() As Byte
        Get
            Return _source_addr_ton
        End Get
        Set(ByVal value As Byte)
            _source_addr_ton = Convert.ToByte(value)
        End Set
    End Property

    Public Property SrcNpi() As Byte
        Get
            Return _source_addr_npi
        End Get
        Set(ByVal value As Byte)
            _source_addr_npi = Convert.ToByte(value)
        End Set
    End Property

    Public Property SrcAddr() As String
        Get
            Return _source_addr
        End Get
        Set(ByVal value As String)
            ' Allows at most 20 characters, keeping the 21st byte of the field for the terminator,
            ' so a 21-character address throws.
            Dim len As Integer = 21 - 1
            If (value.Length > len) Then
                Throw New ArgumentOutOfRangeException("SrcAddr", "Length too long. Shouldn't be more than " + (len).ToString() + " symbols.")
            End If
            _source_addr = value
        End Set
    End Property

    Public Property DestTon() As Byte
        Get
            Return _dest_addr_ton
        End Get
        Set(ByVal value As Byte)
            _dest_addr_ton = Convert.ToByte(value)
        End Set
    End Property

    Public Property DestNpi() As Byte
        Get
            Return _dest_addr_npi
        End Get
        Set(ByVal value As Byte)
            _dest_addr_npi = Convert.ToByte(value)
        End Set
    End Property

    Public Property DestAddr() As String
        Get
            Return _dest_addr
        End Get
        Set(ByVal value As String)
            ' Same 20-character limit as SrcAddr.
            Dim len As Integer = 21 - 1
            If (value.Length > len) Then
                Throw New ArgumentOutOfRangeException("DestAddr", "Length too long. Shouldn't be more than " + (len).ToString() + " symbols.")
            End If
            _dest_addr = value
        End Set
    End Property

    Public Property EsmClass() As Byte
        Get
            Return _esm_class
        End Get
        Set(ByVal value As Byte)
            _esm_class = Convert.ToByte(value)
        End Set
    End Property

    Public Property ProtocolId() As Byte
        Get
            Return _protocol_id
        End Get
        Set(ByVal value As Byte)
            _protocol_id = Convert.ToByte(value)
        End Set
    End Property

    Public Property PriorityFlag() As Byte
        Get
            Return _priority_flag
        End Get
        Set(ByVal value As Byte)
            _priority_flag = Convert.ToByte(value)
        End Set
    End Property

    Public Property SheduleDeliveryTime() As String
        Get
            Return _shedule_delivery_time
        End Get
        Set(ByVal value As String)
            ' Stored without any check, unlike ValidityPeriod; ToSmppBuffer writes it as a fixed
            ' 17-byte field.
            _shedule_delivery_time = value
        End Set
    End Property

    Public Property ValidityPeriod() As String
        Get
            Return _validity_period
        End Get
        Set(ByVal value As String)
            ' Nothing and the empty string are accepted; anything else must be 16 characters of
            ' the form YYMMDDhhmmsstnnp, whose first month digit is 0-1, first day digit 0-3,
            ' first hour digit 0-2, tens of minutes and seconds 0-5, nn 00-49, and whose last
            ' character is +, - or R.
            If Not String.IsNullOrEmpty(value) AndAlso Not Regex.IsMatch(value, "^[0-9][0-9][0-1][0-9][0-3][0-9][0-2][0-9][0-5][0-9][0-5][0-9][0-9][0-4][0-9][\+\-R]$") Then
                Throw New FormatException("Incorrect format. 'YYMMDDhhmmsstnnp'")
            Else
                _validity_period = value
            End If
        End Set
    End Property

    Public Property RegisteredDelivery() As Byte
        Get
            Return _registered_delivery
        End Get
        Set(ByVal value As Byte)
            _registered_delivery = Convert.ToByte(value)
        End Set
    End Property

    Public Property ReplaceIfPresent() As Byte
        Get
            Return _replace_if_present
        End Get
        Set(ByVal value As Byte)
            _replace_if_present = Convert.ToByte(value)
        End Set
    End Property

    Public Property DataCoding() As DataCodings
        Get
            Return _data_coding
        End Get
        Set(ByVal value As DataCodings)
            ' Changing the coding after ShortMessage is set leaves the stored bytes unchanged, so
            ' the getter then decodes them with the new coding.
            _data_coding = value
        End Set
    End Property

    Public Property DefaultMsgId() As Byte
        Get
            Return _default_msg_id
        End Get
        Set(ByVal value As Byte)
            _default_msg_id = Convert.ToByte(value)
        End Set
    End Property

    Public Property [Optional]() As TLVCollection
        Get
            Return _optional
        End Get
        Set(ByVal value As TLVCollection)
            _optional = value
        End Set
    End Property

    Public Property ShortMessage() As String
        Get
            ' Decoded on every read from the stored bytes, using the current DataCoding.
            Return SmppClient.GetMessageText(_user_data.ShortMessage, DataCoding)
        End Get
        Set(ByVal value As String)
            ' Encoding uses the current DataCoding. The bytes are stored before the length
            ' check, and the previous bytes are put back when it throws.
            Dim old_bytes As Byte() = _user_data.ShortMessage
            _user_data.ShortMessage = SmppClient.GetMessageBytes(value, DataCoding)
            ' The limit covers the whole user data buffer, headers included, because the single
            ' sm_length byte counts both; for example, 250 text bytes plus a 6-byte header block
            ' give 256, which throws.
            Dim len As Integer = 254
            If ((_user_data.ToSmppBuffer().Length > len)) Then
                _user_data.ShortMessage = old_bytes
                Throw New ArgumentOutOfRangeException("ShortMessage", "Length too long. Should be less than 255 bytes.")
            End If
        End Set
    End Property

    Public Property ShortMessageBytes() As Byte()
        Get
            Return _user_data.ShortMessage
        End Get
        Set(ByVal value As Byte())
            ' Bytes are stored as given, with no length check and no encoding, so the DataCoding
            ' has to match them for the getter to decode them correctly.
            _user_data.ShortMessage = value
        End Set
    End Property

    Public Property UserDataPdu() As UserData
        Get
            Return _user_data
        End Get
        Set(ByVal value As UserData)
            ' The headers of this object decide whether ToSmppBuffer sets the UDHI bit in
            ' esm_class.
            _user_data = value
        End Set
    End Property

    Public Property MessageMode() As MessageModes
        Get
            ' Bits 0-1 of esm_class. Setting clears bits 0-1 and then ORs the value into
            ' esm_class, so the other bits are kept.
            Return _esm_class And &H3
        End Get
        Set(ByVal value As MessageModes)
            ' For example, esm_class 0x47 set to mode 2 gives (0x47 And 0xFC) = 0x44, then 0x44 Or
            ' 2 = 0x46.
            _esm_class = Convert.ToByte((_esm_class And &HFC) Or Convert.ToByte(value))
        End Set
    End Property

    Public Property MessageType() As MessageTypes
        Get
            ' Bits 2-5 of esm_class; the setter replaces them in the same way as MessageMode.
            Return _esm_class And &H3C
        End Get
        Set(ByVal value As MessageTypes)
            _esm_class = Convert.ToByte((_esm_class And &HC3) Or Convert.ToByte(value))
        End Set
    End Property

    Public ReadOnly Property MessageFeature() As GSMSpecificFeatures
        Get
            ' Bits 6-7 of esm_class; there is no setter, but ToSmppBuffer sets bit 6 whenever user
            ' data headers exist.
            Return _esm_class And &HC0
        End Get
    End Property

    Public Property SMSCReceipt() As SMSCDeliveryReceipt
        Get
            ' Bits 0-1 of registered_delivery. Acknowledgement uses bits 2-3 and Notification
            ' bit 4, and each setter replaces only its own bits of the same byte.
            Return _registered_delivery And &H3
        End Get
        Set(ByVal value As SMSCDeliveryReceipt)
            _registered_delivery = Convert.ToByte((_registered_delivery And &HFC) Or Convert.ToByte(value))
        End Set
    End Property

    Public Property Acknowledgement() As SMEAcknowledgement
        Get
            Return _registered_delivery And &HC
        End Get
        Set(ByVal value As SMEAcknowledgement)
            ' For example, registered_delivery 0x11 set to 0x04 gives (0x11 And 0xF3) Or 0x04 =
            ' 0x15, so the receipt bits and the notification bit survive.
            _registered_delivery = Convert.ToByte((_registered_delivery And &HF3) Or Convert.ToByte(value))
        End Set
    End Property

    Public Property Notification() As IntermediateNotification
        Get
            Return _registered_delivery And &H10
        End Get
        Set(ByVal value As IntermediateNotification)
            _registered_delivery = Convert.ToByte((_registered_delivery And &HEF) Or Convert.ToByte(value))
        End Set
    End Property

    Friend Function ToSmppBuffer() As SmppBuffer

        ' Setting bit 6 (0x40) tells the receiver that the user data begins with a header length
        ' byte; ReadFromBuffer checks the same bit. This method only sets the bit and never clears
        ' it.
        If (_user_data.Headers.Count > 0) Then
            _esm_class = _esm_class Or &H40
        End If

        ' The body is built without the leading length word, since the length is known only after
        ' the user data and TLVs are appended; schedule and validity are padded to fixed 17-byte
        ' fields.
        Dim res As SmppBuffer = SmppBuffer.UIntToSmppBuffer(_command) + _
                                SmppBuffer.UIntToSmppBuffer(_status) + _
                                SmppBuffer.UIntToSmppBuffer(_sequence) + _
                                SmppBuffer.CStringToSmppBuffer(ServiceType) + _
                                SmppBuffer.ByteToSmppBuffer(_source_addr_ton) + _
                                SmppBuffer.ByteToSmppBuffer(_source_addr_npi) + _
                                SmppBuffer.CStringToSmppBuffer(_source_addr) + _
                                SmppBuffer.ByteToSmppBuffer(_dest_addr_ton) + _
                                SmppBuffer.ByteToSmppBuffer(_dest_addr_npi) + _
                                SmppBuffer.CStringToSmppBuffer(_dest_addr) + _
                                SmppBuffer.ByteToSmppBuffer(_esm_class) + _
                                SmppBuffer.ByteToSmppBuffer(_protocol_id) + _
                                SmppBuffer.ByteToSmppBuffer(_priority_flag) + _
                                SmppBuffer.FStringToSmppBuffer(_shedule_delivery_time, 17) + _
                                SmppBuffer.FStringToSmppBuffer(_validity_period, 17) + _
                                SmppBuffer.ByteToSmppBuffer(_registered_delivery) + _
                                SmppBuffer.ByteToSmppBuffer(_replace_if_present) + _
                                SmppBuffer.ByteToSmppBuffer(Convert.ToByte(_data_coding)) + _
                                SmppBuffer.ByteToSmppBuffer(_default_msg_id)

        Dim user_data As SmppBuffer = _user_data.ToSmppBuffer()
        ' Convert.ToByte throws OverflowException if the user data is over 255 bytes, which
        ' ShortMessageBytes does not prevent.
        _sm_length = Convert.ToByte(user_data.Length)
        res += SmppBuffer.ByteToSmppBuffer(_sm_length)
        res += user_data

        If (_optional.Count > 0) Then
            Dim buff As New SmppBuffer()
            For Each pduTlv As TLV In _optional
                ' TLVs with a Length of zero are left out of the output.
                If pduTlv.Length > 0 Then
                    buff += pduTlv.ToSmppBuffer()
                End If
            Next
            res += buff
        End If

        ' _length keeps the body size, while the written command_length adds the 4 bytes of the
        ' length word itself; for example, a 60-byte body is sent as 64.
        _length = Convert.ToUInt32(res.Length)
        res = SmppBuffer.UIntToSmppBuffer(_length + 4) + res

        Return res
    End Function

    ''' <summary>
    ''' Returns Nothing if reading throws, and offset may already have moved past part of the PDU.
    ''' </summary>
    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As SubmitSm
        Dim start_offset As Integer = offset

        Dim res As New SubmitSm()
        Try
            res.ReadFromBuffer(buf, offset)
        Catch
            res = Nothing
        End Try

        Return res
    End Function

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer().Buffer
    End Function

    'submit object serialization
    Public Shared Function Serialize(ByVal submit As SubmitSm) As Byte()
        ' GetBytes is private and reached only through the IPacket interface, hence the cast.
        Return CType(submit, IPacket).GetBytes()
    End Function

    'submit object deserialize
    Public Shared Function Deserialize(ByVal data As Byte()) As SubmitSm
        Dim buf As New SmppBuffer(data)
        Dim submit As New SubmitSm()
        Try
            Dim offset As Integer = 0
            submit.ReadFromBuffer(buf, offset)
        Catch
            ' Unlike Parse, a failed read still returns the partly filled object, with its status
            ' set to SMPPCLIENT_UNKNOWNERROR.
            submit._status = CommandStatus.SMPPCLIENT_UNKNOWNERROR
        End Try
        Return submit
    End Function

    'read object from buffer
    Private Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim start_offset As Integer = offset

        ' Here _length is the full command_length as received, including its own 4 bytes, which
        ' the TLV loop below relies on.
        _length = buf.SmppBufferToInt(offset)
        _command = CType(buf.SmppBufferToInt(offset), CommandSet)
        _status = CType(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
        _service_type = buf.SmppBufferToCString(offset)
        _source_addr_ton = buf.SmppBufferToByte(offset)
        _source_addr_npi = buf.SmppBufferToByte(offset)
        _source_addr = buf.SmppBufferToCString(offset)
        _dest_addr_ton = buf.SmppBufferToByte(offset)
        _dest_addr_npi = buf.SmppBufferToByte(offset)
        _dest_addr = buf.SmppBufferToCString(offset)
        _esm_class = buf.SmppBufferToByte(offset)
        _protocol_id = buf.SmppBufferToByte(offset)
        _priority_flag = buf.SmppBufferToByte(offset)
        ' Both times are read as C-strings, ending at their terminators, rather than as fixed
        ' 17-byte fields.
        _shedule_delivery_time = buf.SmppBufferToCString(offset)
        _validity_period = buf.SmppBufferToCString(offset)
        _registered_delivery = buf.SmppBufferToByte(offset)
        _replace_if_present = buf.SmppBufferToByte(offset)
        _data_coding = CType(buf.SmppBufferToByte(offset), DataCodings)
        _default_msg_id = buf.SmppBufferToByte(offset)

        _sm_length = buf.SmppBufferToByte(offset)
        ' When sm_length is 0, the UserData created by the constructor stays in place.
        If _sm_length > 0 Then
            _user_data_buf = New SmppBuffer(buf.SmppBufferToByteArray(offset, _sm_length))
            ' The UDHI bit in the esm_class just read decides whether the user data is parsed with
            ' a header block.
            _user_data = UserData.Parse(_user_data_buf.Buffer, (_esm_class And &H40) <> 0)
        End If

        ' Every byte still left within command_length is read as a TLV; for example, a 70-byte PDU
        ' whose mandatory part ends after 62 bytes yields TLVs from the last 8.
        While (offset - start_offset < _length)
            If _optional Is Nothing Then
                _optional = New TLVCollection()
            End If
            _optional.Add(New TLV(buf, offset))
        End While
    End Sub

    'serilization
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' The stored value is the complete PDU produced by Serialize, so it is parsed like a
        ' received packet.
        Dim buf As New SmppBuffer(CType(info.GetValue("bytes", GetType(System.Byte())), Byte()))

        Dim offset As Integer = 0

        ' These are created before reading because ReadFromBuffer replaces the user data only when
        ' sm_length is above 0.
        _optional = New TLVCollection()
        _user_data = New UserData()
        ReadFromBuffer(buf, offset)
    End Sub

    Private Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' Serialize runs ToSmppBuffer, which also updates _length, _sm_length and the UDHI bit on
        ' this instance.
        info.AddValue("bytes", (Serialize(Me)))
    End Sub

End Class
