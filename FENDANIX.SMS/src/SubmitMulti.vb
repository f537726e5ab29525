Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions

''' <summary>
''' <para>Package used to send SMS from ESME to SMSC.</para>
''' </summary>
<Serializable()> _
Public Class SubmitMulti
    Inherits Header
    Implements IPacket
    Implements ISerializable

    ''' <summary>
    ''' Constructs the object for parsing. Intended for internal user.
    ''' </summary>
    Public Sub New()
        ' Every constructor that chains here gets the command code, a sequence value, an empty
        ' TLV collection and empty user data, which ToSmppBuffer and the ShortMessage setter
        ' rely on.
        _command = CommandSet.SubmitMulti
        _sequence = SequenceGenerator.Counter
        _optional = New TLVCollection()
        _user_data = New UserData()
    End Sub

    ''' <summary>
    ''' Creates the instance of submit_sm packet.
    ''' </summary>
    Public Sub New(ByVal ServiceType As String, ByVal SrcTon As Byte, ByVal SrcNpi As Byte, ByVal SrcAddr As String, ByVal DestList As List(Of DestinationAddress))
        ' Runs first so the user data and TLV collection exist before any property is
        ' assigned.
        Me.New()
        Me.ServiceType = ServiceType
        Me.SrcTon = SrcTon
        Me.SrcNpi = SrcNpi
        Me.SrcAddr = SrcAddr
        Me.DestinationAddresses = DestList
    End Sub

    Private _service_type As String
    ''' <summary>
    ''' This parameter is used to indicate the SMS Application service associated with the message. Set this parameter to "CMT" 
    ''' </summary>
    Public Property ServiceType() As String
        Get
            Return _service_type
        End Get
        Set
            ' Nothing is accepted and stored; only a non-null value longer than 5 characters
            ' is rejected.
            Dim max_length As Integer = 5
            If Not Value Is Nothing AndAlso Value.Length > max_length Then
                Throw New ArgumentOutOfRangeException("ServiceType", "Length too long. Shouldn't be more than " & max_length.ToString() & " symbols.")
            Else
                _service_type = value
            End If
        End Set
    End Property

    Private _source_addr_ton As Byte
    ''' <summary>
    ''' Type of Number for source address.
    ''' </summary>
    Public Property SrcTon() As Byte
        Get
            Return _source_addr_ton
        End Get
        Set
            _source_addr_ton = System.Convert.ToByte(value)
        End Set
    End Property

    Private _source_addr_npi As Byte
    ''' <summary>
    ''' Numbering Plan Indicator for source address.
    ''' </summary>
    Public Property SrcNpi() As Byte
        Get
            Return _source_addr_npi
        End Get
        Set
            _source_addr_npi = System.Convert.ToByte(value)
        End Set
    End Property

    Private _source_addr As String
    ''' <summary>
    ''' Address of SME which originated this message.
    ''' </summary>
    Public Property SrcAddr() As String
        Get
            Return _source_addr
        End Get
        Set
            Dim max_length As Integer = 20
            ' Unlike ServiceType, Length is read without a null check, so assigning Nothing
            ' raises NullReferenceException.
            If value.Length > max_length Then
                Throw New ArgumentOutOfRangeException("SrcAddr", "Length too long. Shouldn't be more than " & max_length.ToString() & " symbols.")
            End If
            _source_addr = value
        End Set
    End Property

    ' This fields consists of minimum 1 record (DestAddresses collection)

    Private destAddressList As New List(Of DestinationAddress)
    ''' <summary>
    ''' Collection of Destination Addresses
    ''' </summary>
    Public Property DestinationAddresses() As List(Of DestinationAddress)
        Get
            Return destAddressList
        End Get
        Set
            ' The caller's list is stored as is, not copied, so later changes to it show up in
            ' the packed PDU.
            destAddressList = Value
        End Set
    End Property


    Private _esm_class As Byte
    ''' <summary>
    ''' Combines the <see cref = "MessageMode">Messaging Mode</see>, <see cref = "MessageType">Message Type</see> and <see cref = "GSMSpecificFeatures">GSM Network Specific Features</see> into single field.
    ''' </summary>
    Public Property EsmClass() As Byte
        Get
            Return _esm_class
        End Get
        Set
            _esm_class = System.Convert.ToByte(value)
        End Set
    End Property

    Private _protocol_id As Byte
    ''' <summary>
    ''' Protocol Identifier. Network specific field.
    ''' </summary>
    Public Property ProtocolId() As Byte
        Get
            Return _protocol_id
        End Get
        Set
            _protocol_id = System.Convert.ToByte(value)
        End Set
    End Property

    Private _priority_flag As Byte
    ''' <summary>
    ''' Designates the priority level of the message.
    ''' </summary>
    Public Property PriorityFlag() As Byte
        Get
            Return _priority_flag
        End Get
        Set
            _priority_flag = System.Convert.ToByte(value)
        End Set
    End Property

    Private _shedule_delivery_time As String
    ''' <summary>
    ''' The short message is to be scheduled by the SMSC for delivery. You're advised to omit this field in creating your application. Used only internal purposes as SMPP specification states.
    ''' </summary>
    Public Property SheduleDeliveryTime() As String
        Get
            Return _shedule_delivery_time
        End Get
        Set
            _shedule_delivery_time = value
        End Set
    End Property

    Private _validity_period As String
    ''' <summary>
    ''' The message validity period. Should be in SMPP format (see SMPP specification (YYMMDDhhmmsstnnp), for example, "021231235959004+")
    ''' </summary>
    Public Property ValidityPeriod() As String
        Get
            Return _validity_period
        End Get
        Set
            ' Nothing or an empty string skips the check. Each position only has its digit
            ' range bounded, for example "021231235959004+": nn must be 00 to 49 and p must be
            ' +, - or R.
            If Not String.IsNullOrEmpty(value) AndAlso Not Regex.IsMatch(value, "^[0-9][0-9][0-1][0-9][0-3][0-9][0-2][0-9][0-5][0-9][0-5][0-9][0-9][0-4][0-9][\+\-R]$") Then
                Throw New FormatException("Incorrect format. 'YYMMDDhhmmsstnnp'")
            End If
            _validity_period = value
        End Set
    End Property

    Private _registered_delivery As Byte
    ''' <summary>
    ''' Indicator to request delivery receipt(s) (and acknowledgements) from the SMSC. The recipient message will also be dependent on the <see cref = "ResiveReceiptReq">Reiver's Receipt Requerement</see>
    ''' </summary>
    Public Property RegisteredDelivery() As Byte
        Get
            Return _registered_delivery
        End Get
        Set
            _registered_delivery = System.Convert.ToByte(value)
        End Set
    End Property

    Private _replace_if_present As Byte
    ''' <summary>
    ''' Indicates to the SMSC that if a previously submitted message is still pending delivery, it may be replaced with the new message. This replacement takes place only if the source address, destination address and service type of the new submission, match those of the previously submitted message.
    ''' </summary>
    Public Property ReplaceIfPresent() As Byte
        Get
            Return _replace_if_present
        End Get
        Set
            _replace_if_present = System.Convert.ToByte(value)
        End Set
    End Property

    ''' <summary>
    ''' ShortMessage encodes and decodes with the current DataCoding, so set DataCoding before
    ''' ShortMessage. Changing it afterwards makes the getter decode the stored bytes with the
    ''' new coding.
    ''' </summary>
    Private _data_coding As DataCodings = DataCodings.UCS2
    ''' <summary>
    ''' Defines the encoding scheme of the short message. Alphabets. Data Coding values may be different for different countries. Pls refer Data Coding values document for details.
    ''' </summary>
    Public Property DataCoding() As DataCodings
        Get
            Return _data_coding
        End Get
        Set
            _data_coding = Value
        End Set
    End Property

    Private _default_msg_id As Byte
    ''' <summary>
    ''' Indicates the short message to send from a list of pre-defined ('canned') short messages stored on the SMSC. If not using, set to NULL.
    ''' </summary>
    Public Property DefaultMsgId() As Byte
        Get
            Return _default_msg_id
        End Get
        Set
            _default_msg_id = System.Convert.ToByte(value)
        End Set
    End Property

    Private _optional As TLVCollection
    ''' <summary>
    ''' Collection of <see cref = "TLV">Tag Length Value Fields</see>
    ''' </summary>
    Public Property [Optional]() As TLVCollection
        Get
            Return _optional
        End Get
        Set
            _optional = value
        End Set
    End Property

#Region "User Data fields"


    Private _user_data As UserData

    ''' <summary>
    ''' Readable short message
    ''' </summary>
    Public Property ShortMessage() As String
        Get
            Return SmppClient.GetMessageText(_user_data.ShortMessage, Me.DataCoding)
        End Get
        Set(
                ByVal value As String)
            Dim old_bytes As Byte() = _user_data.ShortMessage
            _user_data.ShortMessage = SmppClient.GetMessageBytes(value, Me.DataCoding)

            ' The limit counts the whole packed user data, headers included, not just the text
            ' bytes.
            If _user_data.ToSmppBuffer().Length > 254 Then
                _user_data.ShortMessage = old_bytes
                Throw New ArgumentOutOfRangeException("ShortMessage", "Length too long. Should be less than 255 bytes.")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Not readable short message fromat. Sets by deafult dcs value
    ''' </summary>
    Public Property ShortMessageBytes() As Byte()
        Get
            Return _user_data.ShortMessage
        End Get
        Set(
                ByVal value As Byte())
            ' Raw bytes skip the encoding and the 254-byte check. A packed user data longer
            ' than 255 bytes makes Convert.ToByte throw OverflowException in ToSmppBuffer.
            _user_data.ShortMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Field to manipulate with specified User Data fields
    ''' </summary>
    Public Property UserDataPdu() As UserData
        Get
            Return _user_data
        End Get
        Set(
                ByVal value As UserData)
            _user_data = value
        End Set
    End Property

#End Region 'User Data fields

#Region "ESM Class properties"

    ''' <summary>
    ''' Part of the ESM Class. This field indicates the Messaging Mode.
    ''' </summary>
    Public Property MessageMode() As MessageModes
        Get
            ' Mask 3 keeps bits 0-1 of esm_class, mask 60 keeps bits 2-5 and mask 192 keeps
            ' bits 6-7. Each setter replaces only its own bits: mode 1 then mode 2 reads back
            ' as 2. Assign EsmClass to replace the whole byte.
            Return CType(_esm_class And 3, MessageModes)
        End Get
        Set
            _esm_class = CByte((_esm_class And &HFC) Or Convert.ToByte(value))
        End Set
    End Property

    ''' <summary>
    ''' Part of the ESM Class. This field indicates the Message Type.
    ''' </summary>
    Public Property MessageType() As MessageTypes
        Get
            Return CType(_esm_class And 60, MessageTypes)
        End Get
        Set
            _esm_class = CByte((_esm_class And &HC3) Or Convert.ToByte(value))
        End Set
    End Property

    ''' <summary>
    ''' Part of the ESM Class. This field indicates the GSM Network Specific Features.
    ''' </summary>
    Public ReadOnly Property MessageFeature() As GSMSpecificFeatures
        Get
            Return CType(_esm_class And 192, GSMSpecificFeatures)
        End Get
    End Property

#End Region 'ESM Class properties

#Region "Registered Delivery properties"

    ''' <summary>
    ''' Part of the Registered Delivery property. This field indicates the SMSC delivery receipt.
    ''' </summary>
    Public Property SMSCReceipt() As SMSCDeliveryReceipt
        Get
            ' Registered delivery uses masks 3 (bits 0-1), 12 (bits 2-3) and 16 (bit 4). Like
            ' the esm_class setters, these replace only their own bits of the byte.
            Return CType(_registered_delivery And 3, SMSCDeliveryReceipt)
        End Get
        Set
            _registered_delivery = CByte((_registered_delivery And &HFC) Or Convert.ToByte(value))
        End Set
    End Property

    ''' <summary>
    ''' Part of the Registered Delivery property. This field indicates the SME originated acknowledgements.
    ''' </summary>
    Public Property Acknowledgement() As SMEAcknowledgement
        Get
            Return CType(_registered_delivery And 12, SMEAcknowledgement)
        End Get
        Set
            _registered_delivery = CByte((_registered_delivery And &HF3) Or Convert.ToByte(value))
        End Set
    End Property

    ''' <summary>
    ''' Part of the Registered Delivery property. This field indicates the intermediate notification.
    ''' </summary>
    Public Property Notification() As IntermediateNotification
        Get
            Return CType(_registered_delivery And 16, IntermediateNotification)
        End Get
        Set
            _registered_delivery = CByte((_registered_delivery And &HEF) Or Convert.ToByte(value))
        End Set
    End Property

#End Region

    Friend Function ToSmppBuffer() As SmppBuffer
        ' UDH present check
        If _user_data.Headers.Count > 0 Then
            ' The UDH indicator is ORed into the stored field, so it stays set after packing
            ' even if the headers are later removed. For example, esm_class 0 with one header
            ' becomes &H40, and MessageFeature then reports 64.
            _esm_class = CByte(_esm_class Or &H40)
        End If

        ' packing pdu fields into byte array
        Dim tmp_buf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) + SmppBuffer.UIntToSmppBuffer(CUInt(_status)) + SmppBuffer.UIntToSmppBuffer(_sequence) + SmppBuffer.CStringToSmppBuffer(Me.ServiceType) + SmppBuffer.ByteToSmppBuffer(_source_addr_ton) + SmppBuffer.ByteToSmppBuffer(_source_addr_npi) + SmppBuffer.CStringToSmppBuffer(_source_addr)


        ' When the list is Nothing, the address count byte is left out entirely. More than 255
        ' addresses makes Convert.ToByte throw OverflowException.
        If destAddressList IsNot Nothing Then
            tmp_buf += SmppBuffer.ByteToSmppBuffer(Convert.ToByte(destAddressList.Count))
            For Each item As DestinationAddress In destAddressList
                tmp_buf += item.ToSmppBuffer()
            Next
        End If
        ' The field order here must match the read order in ReadFromBuffer. Schedule and
        ' validity are always written as 17-byte fixed-length strings.
        tmp_buf += SmppBuffer.ByteToSmppBuffer(_esm_class) + SmppBuffer.ByteToSmppBuffer(_protocol_id) + SmppBuffer.ByteToSmppBuffer(_priority_flag) + SmppBuffer.FStringToSmppBuffer(_shedule_delivery_time, 17) + SmppBuffer.FStringToSmppBuffer(_validity_period, 17) + SmppBuffer.ByteToSmppBuffer(_registered_delivery) + SmppBuffer.ByteToSmppBuffer(_replace_if_present) + SmppBuffer.ByteToSmppBuffer(Convert.ToByte(_data_coding)) +
SmppBuffer.ByteToSmppBuffer(_default_msg_id)

        Dim user_data_buf As SmppBuffer = _user_data.ToSmppBuffer()
        ' sm_length is one byte, so user data over 255 bytes throws OverflowException here.
        _sm_length = Convert.ToByte(user_data_buf.Length)
        tmp_buf += SmppBuffer.ByteToSmppBuffer(_sm_length)
        tmp_buf += user_data_buf


        If _optional.Count > 0 Then
            Dim options As New SmppBuffer()
            For Each t As TLV In _optional
                ' TLVs with zero length are never written, so an empty optional parameter does
                ' not reach the wire.
                If t.Length > 0 Then
                    options += t.ToSmppBuffer()
                End If
            Next

            tmp_buf += options
        End If


        ' Counting and packing length field into byte array
        _length = Convert.ToUInt32(tmp_buf.Length)
        ' _length keeps the body size without the 4-byte length field, while the value written
        ' adds it. A 40-byte body is sent with length 44 while _length stays 40.
        tmp_buf = SmppBuffer.UIntToSmppBuffer(CUInt(_length + 4)) + tmp_buf
        Return tmp_buf
    End Function


    ''' <summary>
    ''' Deserializes the object from byte[] array.
    ''' </summary>
    ''' <param name = "buf"></param>
    ''' <param name = "offset"></param>
    ''' <returns></returns>
    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As SubmitMulti
        Dim init_pos As Integer = offset
        Dim tmp_submit As New SubmitMulti()
        Try
            ' Any read failure yields Nothing. The ByRef offset may already have advanced
            ' partway through the PDU.
            tmp_submit.ReadFromBuffer(buf, offset)
        Catch
            tmp_submit = Nothing
        End Try
        Return tmp_submit

    End Function

#Region "Serializable"
    ''' <summary>
    ''' Returns binary representation of the packet.
    ''' </summary>
    ''' <returns></returns>
    Private Function IPacket_GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer().Buffer
    End Function

    ''' <summary>
    ''' Serilazes the object to byte[] array.
    ''' </summary>
    ''' <param name = "submit"></param>
    ''' <returns></returns>
    Public Shared Function Serialize(ByVal submit As SubmitMulti) As Byte()
        Return CType(submit, IPacket).GetBytes()
    End Function

    ''' <summary>
    ''' Deserializes the object from byte[] array.
    ''' </summary>
    ''' <param name = "data"></param>
    ''' <returns></returns>
    Public Shared Function Deserialize(ByVal data As Byte()) As SubmitMulti
        Dim buf As New SmppBuffer(data)
        Dim packet As New SubmitMulti()

        Try
            Dim offset As Integer = 0
            packet.ReadFromBuffer(buf, offset)
        Catch
            ' Deserialize never returns Nothing. On failure, the fields read so far are kept
            ' and the status is replaced with SMPPCLIENT_UNKNOWNERROR.
            packet._status = CommandStatus.SMPPCLIENT_UNKNOWNERROR
        End Try

        Return packet
    End Function

    ''' <summary>
    ''' Parses submit packet from buffer.
    ''' </summary>
    ''' <param name = "buf"></param>
    ''' <param name = "offset"></param>
    Private Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim init_pos As Integer = offset

        ' Here _length is the full PDU length read from the wire, length field included. The
        ' trailing TLV loop measures against it from init_pos.
        _length = buf.SmppBufferToInt(offset)
        _command = CType(buf.SmppBufferToInt(offset), CommandSet)
        _status = CType(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
        _service_type = buf.SmppBufferToCString(offset)
        _source_addr_ton = buf.SmppBufferToByte(offset)
        _source_addr_npi = buf.SmppBufferToByte(offset)
        _source_addr = buf.SmppBufferToCString(offset)
        ' Previous addresses are dropped. An entry that DestinationAddress.Parse returns as
        ' Nothing is skipped but still counted, so the list can be shorter than
        ' num_of_addresses.
        destAddressList = New List(Of DestinationAddress)()
        Dim num_of_addresses As Byte = buf.SmppBufferToByte(offset)
        Dim i As Integer = 0
        While i < num_of_addresses
            Dim address As DestinationAddress = DestinationAddress.Parse(buf, offset)
            If address IsNot Nothing Then
                destAddressList.Add(address)
            End If
            ' Only the increment of i matters; the Math.Max result is discarded.
            Math.Max(Threading.Interlocked.Increment(i), i - 1)
        End While
        _esm_class = buf.SmppBufferToByte(offset)
        _protocol_id = buf.SmppBufferToByte(offset)
        _priority_flag = buf.SmppBufferToByte(offset)
        _shedule_delivery_time = buf.SmppBufferToCString(offset)
        _validity_period = buf.SmppBufferToCString(offset)
        _registered_delivery = buf.SmppBufferToByte(offset)
        _replace_if_present = buf.SmppBufferToByte(offset)
        _data_coding = CType(buf.SmppBufferToByte(offset), DataCodings)
        _default_msg_id = buf.SmppBufferToByte(offset)
        _sm_length = buf.SmppBufferToByte(offset)

        If _sm_length > 0 Then
            _user_data_buf = New SmppBuffer(buf.SmppBufferToByteArray(offset, _sm_length))
            _user_data = UserData.Parse(_user_data_buf.Buffer, (_esm_class And &H40) <> 0)
        End If

        ' Every byte left before the declared length is read as a TLV.
        Do While offset - init_pos < _length
            ' The serialization constructor does not run the parameterless constructor, so the
            ' collection may not exist yet.
            If _optional Is Nothing Then
                _optional = New TLVCollection()
            End If
            _optional.Add(New TLV(buf, offset))
        Loop
    End Sub

    Private _sm_length As Byte
    Private _user_data_buf As SmppBuffer

    ''' <summary>
    ''' Protected constructor for deserialization support.
    ''' </summary>
    ''' <param name = "info"></param>
    ''' <param name = "context"></param>
    ''' <exception cref = "ArgumentNullException">If <paramref name = "info" /> is null.</exception>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' The key "bytes" must match the one written in ISerializable_GetObjectData.
        Dim buf As New SmppBuffer(CType(info.GetValue("bytes", GetType(Byte())), Byte()))
        Dim offset As Integer = 0
        _optional = New TLVCollection()
        _user_data = New UserData()
        Me.ReadFromBuffer(buf, offset)
    End Sub

    ''' <summary>
    ''' Fills <see cref = "T:System.Runtime.Serialization.SerializationInfo" /> with the data neeeded for deserialization of the instance.
    ''' </summary>
    ''' <param name = "info">Holds the information to be involved in serialization.</param>
    ''' <param name = "context">Describes the source and destination of the serialized stream specified by <see cref = "T:System.Runtime.Serialization.SerializationInfo" />.</param>
    ''' <exception cref = "ArgumentNullException">If <paramref name = "info" /> is null.</exception>
    Private Sub ISerializable_GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If
        ' Packing goes through ToSmppBuffer, which as side effects sets the UDH bit and
        ' updates _length and _sm_length.
        info.AddValue("bytes", SubmitMulti.Serialize(Me))
    End Sub

#End Region
End Class
