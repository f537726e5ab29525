Option Strict On

Public Enum CommandStatus As UInt32
    ''' <summary> No Error </summary>
    ESME_ROK = &H0
    ''' <summary> Message Length is invalid </summary>
    ESME_RINVMSGLEN = &H1
    ''' <summary> Command Length is invalid </summary>
    ESME_RINVCMDLEN = &H2
    ''' <summary> Invalid Command ID </summary>
    ESME_RINVCMDID = &H3
    ''' <summary> Incorrect BIND Status for given command </summary>
    ESME_RINVBNDSTS = &H4
    ''' <summary> ESME Already in Bound State </summary>
    ESME_RALYBND = &H5
    ''' <summary> Invalid Priority Flag </summary>
    ESME_RINVPRTFLG = &H6
    ''' <summary> Invalid Registered Delivery Flag </summary>
    ESME_RINVREGDLVFLG = &H7
    ''' <summary> System Error </summary>
    ESME_RSYSERR = &H8
    ''' <summary> Invalid Source Address </summary>
    ESME_RINVSRCADR = &HA
    ''' <summary> Invalid Dest Addr </summary>
    ESME_RINVDSTADR = &HB
    ''' <summary> Message ID is invalid </summary>
    ESME_RINVMSGID = &HC
    ''' <summary> Bind Failed </summary>
    ESME_RBINDFAIL = &HD
    ''' <summary> Invalid Password </summary>
    ESME_RINVPASWD = &HE
    ''' <summary> Invalid System ID </summary>
    ESME_RINVSYSID = &HF
    ''' <summary> Cancel SM Failed </summary>
    ESME_RCANCELFAIL = &H11
    ''' <summary> Replace SM Failed </summary>
    ESME_RREPLACEFAIL = &H13
    ''' <summary> Message Queue Full </summary>
    ESME_RMSGQFUL = &H14
    ''' <summary> Invalid Service Type </summary>
    ESME_RINVSERTYP = &H15
    ''' <summary> Invalid number of destinations </summary>
    ESME_RINVNUMDESTS = &H33
    ''' <summary> Invalid Distribution List Name </summary>
    ESME_RINVDLNAME = &H34
    ''' <summary> Destination flag is invalid (SME) </summary>
    ESME_RINVDESTFLAG = &H40
    ''' <summary> Invalid submit with replace request </summary>
    ESME_RINVSUBREP = &H42
    ''' <summary> Invalid esm_class field data </summary>
    ESME_RINVESMCLASS = &H43
    ''' <summary> Cannot submit to distribution list </summary>
    ESME_RCNTSUBDL = &H44
    ''' <summary> submit_sm or submit_multi failed </summary>
    ESME_RSUBMITFAIL = &H45
    ''' <summary> Invalid Source address TON </summary>
    ESME_RINVSRCTON = &H48
    ''' <summary> Invalid Source address NPI </summary>
    ESME_RINVSRCNPI = &H49
    ''' <summary> Invalid Destination address TON </summary>
    ESME_RINVDSTTON = &H50
    ''' <summary> Invalid Destination address NPI </summary>
    ESME_RINVDSTNPI = &H51
    ''' <summary> Invalid system_type field </summary>
    ESME_RINVSYSTYP = &H53
    ''' <summary> Invalid replace_if_present flag </summary>
    ESME_RINVREPFLAG = &H54
    ''' <summary> Invalid number of messages </summary>
    ESME_RINVNUMMSGS = &H55
    ''' <summary> Throttling error </summary>
    ESME_RTHROTTLED = &H58
    ''' <summary> Invalid Scheduled Delivery Time </summary>
    ESME_RINVSCHED = &H61
    ''' <summary> Invalid message validity period </summary>
    ESME_RINVEXPIRY = &H62
    ''' <summary> Predefined Message Invalid or Not Found </summary>
    ESME_RINVDFTMSGID = &H63
    ''' <summary> ESME Receiver Temporary App Error Code </summary>
    ESME_RX_T_APPN = &H64
    ''' <summary> ESME Receiver Permanent App Error Code </summary>
    ESME_RX_P_APPN = &H65
    ''' <summary> ESME Receiver Reject Message Error Code </summary>
    ESME_RX_R_APPN = &H66
    ''' <summary> query_sm request failed </summary>
    ESME_RQUERYFAIL = &H67
    ''' <summary> Error in the optional part of the PDU Body </summary>
    ESME_RINVOPTPARSTREAM = &HC0
    ''' <summary> Optional Parameter not allowed </summary>
    ESME_ROPTPARNOTALLWD = &HC1
    ''' <summary> Invalid Parameter Length </summary>
    ESME_RINVPARLEN = &HC2
    ''' <summary> Expected Optional Parameter missing </summary>
    ESME_RMISSINGOPTPARAM = &HC3
    ''' <summary> Invalid Optional Parameter Value </summary>
    ESME_RINVOPTPARAMVAL = &HC4
    ''' <summary> Transaction Delivery Failure </summary>
    ESME_RDELIVERYFAILURE = &HFE
    ''' <summary> Unknown Error </summary>
    ESME_RUNKNOWNERR = &HFF
    ''' <summary> Unexpected Response </summary>
    SMPPCLIENT_UNEXPRESP = &H1001
    ''' <summary> Receive Timeout </summary>
    SMPPCLIENT_RCVTIMEOUT = &H1002
    ''' <summary> Connection Error </summary>
    SMPPCLIENT_NOCONN = &H1003
    ''' <summary> Session is Unbound </summary>
    SMPPCLIENT_UNBOUND = &H1004
    ''' <summary> Generic Negative Response to a Request (status code not permissible by standard) </summary>
    SMPPCLIENT_GENERIC_NACK = &H1FFE
    ''' <summary> Unexpected Error </summary>
    SMPPCLIENT_UNKNOWNERROR = &H1FFF
End Enum

Public Enum ConnectionMode
    Transmitter
    Receiver
    Transceiver
End Enum

Public Enum ConnectionStatus
    Connected = 0
    Bound = 1
    Closed = 2
End Enum

Public Enum MessageModes
    [Default] = 0
    Datagram = 1
    Forward = 2
    StoreForward = 3
End Enum

''' <summary>
''' These values are bit patterns, for example 8 sets bit 3, so they can sit together with the
''' values of MessageModes and GSMSpecificFeatures in one byte.
''' </summary>
Public Enum MessageTypes
    [Default] = 0
    SMEDeliveryAcknowledgement = 8
    SMEManualAcknowledgement = 16
    SMSCDeliveryReceipt = 4
    ConversationAbort = 24
    IntermediateDeliveryNotification = 32
End Enum

''' <summary>
''' UDHIandReplyPath is 64 Or 128 = 192, so it sets both flags.
''' </summary>
Public Enum GSMSpecificFeatures
    No = 0
    UDHI = 64
    ReplyPath = 128
    UDHIandReplyPath = 192
End Enum

Public Enum IntermediateNotification
    NotRequested = 0
    Requested = 16
End Enum

''' <summary>
''' DeliveryManual is Delivery Or Manual, which is 4 + 8 = 12.
''' </summary>
Public Enum SMEAcknowledgement
    NotRequested = 0
    Delivery = 4
    Manual = 8
    DeliveryManual = 12
End Enum

Public Enum SMSCDeliveryReceipt
    NotRequested = 0
    SuccessFailure = 1
    Failure = 2
End Enum

''' <summary>
''' Declared As Byte so each value fits the single byte it is written as.
''' </summary>
Public Enum Ton As Byte
    Unknown = 0
    International = 1
    National = 2
    NetworkSpecific = 3
    SubscriberNumber = 4
    Alphanumeric = 5
    Abbreviated = 6
End Enum

Public Enum Npi As Byte
    Unknown = 0
    ISDN = 1
    DataX121 = 3
    TelexF69 = 4
    LandMobileE212 = 6
    National = 8
    [Private] = 9
    ERMES = 10
    Internet = 14
    WAP = 18
End Enum

Public Enum DestinationAddressType As Byte
    SMEAddress = 1
    DistributionListName = 2
End Enum

Public Enum SubmitMode
    ''' <summary> Messages have concatenated length and short message fields in the submit details of the pdu</summary>
    ShortMessage = 1
    ''' <summary> Messages have a message payload optional parameter in the optional parameter details of the pdu</summary>
    Payload = 2
    ''' <summary> What admin smpp.vb asks for: short message fields, split into concatenated parts when too long</summary>
    [Default] = 0
End Enum

''' <summary>
'''  Identifies the type of data coding
''' </summary>
Public Enum DataCodings As Byte
    [Default] = &H0 'SMSC Default Alphabet
    ASCII = &H1 'IA5 (CCITT T.50)/ASCII (ANSI X3.4)
    Octets = &H2 '8-bit binary
    Latin1 = &H3 'ISO-8859-1
    OctetUnspecified = &H4 '8-bit binary
    Cyrllic = &H6 'ISO-8859-5
    LatinHebrew = &H7 'ISO-8859-8
    UCS2 = &H8 'UCS2 (ISO/IEC-10646)
    DefaultFlashSMS = &H10
    UnicodeFlashSMS = &H18
    Class0 = &HF0 'Immediate display, GSM Default
    Class1 = &HF1 'ME Specific, GSM Default
    Class2 = &HF2 'SIM Specific, GSM Default
    Class3 = &HF3 'TE Specific, GSM Default
    Class0Alert8Bit = &HF4
    Class1ME8Bit = &HF5
End Enum

Public Enum MessageState As Byte
    None = 0 'This value shall not be used.
    Enroute = 1
    Delivered = &H2
    Expired = &H3
    Deleted = &H4
    Undeliverable = &H5
    Accepted = &H6
    Unknown = &H7
    Rejected = &H8
End Enum

Public Enum InformationElementIdentifiers As Byte
    ConcatenatedShortMessages8bit = 0
    SpecialSMSMessageIndication = &H1
    ApplicationPortAddressingScheme8bit = &H4
    ApplicationPortAddressingScheme16bit = &H5
    SMSCControlParameters = &H6
    UDHSourceIndicator = &H7
    ConcatenatedShortMessage16bit = &H8
    WirelessControlMessageProtocol = &H9
    TextFormatting = &HA ' 10
    PredefinedSound = &HB ' 11
    UserDefinedSound = &HC
    PredefinedAnimation = &HD ' 13
    LargeAnimation = &HE ' 14
    SmallAnimation = &HF ' 15
    LargePicture = &H10 ' 16
    SmallPicture = &H11 ' 17
    VariablePicture = &H12 ' 18
    UserPromptIndicator = &H13 ' 19
    ExtendedObject = &H14 ' 20
    ReusedExtendedObject = &H15 ' 21
    CompressionControl = &H16 ' 22
    ObjectDistributionIndicator = &H17 ' 23
    StandardWvgObject = &H18 ' 24
    CharacterSizeWvgObject = &H19 ' 25
    ExtendedObjectDataRequestCommand = &H1A ' 26

    EMailHeader = &H20 ' 32
    HyperlinkFormatElement = &H21 ' 33
    ReplyAddressElement = &H22 ' 34
    EnhancedVoiceMailInformation = &H23 ' 35

    Unknown = &HFF
End Enum

''' <summary>
''' Optional parameter tags are 16-bit values, which is why this enum uses UInt16.
''' </summary>
Public Enum OptionalTags As UInt16
    SourceNetworkType = &HE
    ReceiptedMessageId = &H1E
    MessagePayload = &H424
    SARReferenceNumber = &H20C
    SARTotalSegments = &H20E
    SARSequenceNumber = &H20F
    ' DeliverSm.vb's names for the same three tags
    sar_msg_ref_num = SARReferenceNumber
    sar_total_segments = SARTotalSegments
    sar_segment_seqnum = SARSequenceNumber
    MoreMessagesToSend = &H426
    MessageState = &H427
End Enum

''' <summary>
''' Implementers return the complete wire form of the packet.
''' </summary>
Public Interface IPacket
    ''' <summary>
    ''' Assembles the packet data object to array of bytes.
    ''' </summary>
    Function GetBytes() As Byte()
End Interface

Public Class UserDataHeaderCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Returns the first element with a matching identifier, or Nothing if there is none. Add
    ''' does not reject duplicates, so any later element with the same identifier cannot be
    ''' reached here.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iei As InformationElementIdentifiers) As UserDataHeader
        Get
            For Each udh As UserDataHeader In List
                If udh.IEI = iei Then
                    Return udh
                End If
            Next
            Return Nothing
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As UserDataHeader
        Get
            Return CType(List(index), UserDataHeader)
        End Get
        Set(ByVal Value As UserDataHeader)
            List(index) = Value
        End Set
    End Property

    Public Overloads Function Add(ByVal iei As InformationElementIdentifiers, _
                                  ByVal data As Byte()) As Integer
        ' The element length is taken from the data array. Arrays longer than 255 bytes make
        ' Convert.ToByte throw OverflowException.
        Return Add(New UserDataHeader(iei, Convert.ToByte(data.Length), data))
    End Function

    Public Function AddConcatenatedShortMessages8bit(ByVal msg_ref As Byte, _
                                                     ByVal total As Byte, _
                                                     ByVal seq_num As Byte) As Integer
        Dim buffer As SmppBuffer
        ' The element data is always exactly three bytes, in this order: reference, total
        ' parts, part number. For example, reference 42 as part 2 of 3 gives 2A 03 02 with
        ' length 3.
        buffer = SmppBuffer.ByteToSmppBuffer(msg_ref) + SmppBuffer.ByteToSmppBuffer(total) + SmppBuffer.ByteToSmppBuffer(seq_num)
        Return Add(New UserDataHeader(InformationElementIdentifiers.ConcatenatedShortMessages8bit, Convert.ToByte(buffer.Length), buffer.Buffer))
    End Function

    Public Overloads Function Add(ByVal value As UserDataHeader) As Integer
        Return List.Add(value)
    End Function

    Public Function IndexOf(ByVal value As UserDataHeader) As Integer
        Return List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As UserDataHeader)
        List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As UserDataHeader)
        List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As UserDataHeader) As Boolean
        Return (List.Contains(value))
    End Function

    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    ''' <summary>
    ''' The type check is exact, so an instance of a class derived from UserDataHeader is
    ''' rejected as well.
    ''' </summary>
    Protected Overrides Sub OnValidate(ByVal value As Object)
        If Not value.GetType().Equals(GetType(UserDataHeader)) Then
            Throw New ArgumentException("value must be of type UserDataHeader.", "value")
        End If
    End Sub

    ''' <summary>
    ''' An empty collection yields an empty buffer with no length byte at all. Otherwise the
    ''' output is a single total-length byte followed by each element's bytes in list order.
    ''' </summary>
    Friend Function ToSmppBuffer() As SmppBuffer
        Dim smb As New SmppBuffer()
        If (Me.Count > 0) Then
            Dim tmp As New SmppBuffer
            For Each udh As UserDataHeader In Me.List
                tmp += udh.ToSmppBuffer()
            Next
            ' Convert.ToByte throws OverflowException when the combined element bytes exceed
            ' 255, so the whole header must fit in one length byte.
            smb += SmppBuffer.ByteToSmppBuffer(Convert.ToByte(tmp.Length))
            smb += tmp
        End If
        Return smb
    End Function

    Public Overloads Shared Widening Operator CType(ByVal bytes As Byte()) As UserDataHeaderCollection
        Dim udhc As New UserDataHeaderCollection
        Dim smb As New SmppBuffer(bytes)
        Dim pos As Integer = 0
        ' endPos is taken after the total byte is read, so the total counts only element bytes
        ' and not the total byte itself.
        Dim total As Byte = smb.SmppBufferToByte(pos)
        Dim endPos As Integer = pos
        ' The first byte is the total length of all elements that follow, and the loop stops
        ' once that many bytes have been read. For example, 05 00 03 2A 02 01 yields one
        ' element with IEI 0, length 3 and data 2A 02 01.
        While (pos < (endPos + total))
            Dim iei As Byte = smb.SmppBufferToByte(pos)
            Dim length As Byte = smb.SmppBufferToByte(pos)
            Dim data() As Byte = smb.SmppBufferToByteArray(pos, length)
            ' Element identifiers not listed in InformationElementIdentifiers are still cast
            ' and kept. The header's own length byte is stored as read, not recomputed.
            udhc.Add(New UserDataHeader(CType(iei, InformationElementIdentifiers), length, data))
        End While
        Return udhc
    End Operator
End Class
