Imports System.Collections.Generic
Imports System.Text
Imports System.Runtime.Serialization

''' <summary>
''' Represents submit_multi_resp PDU. The SMSC's response to the submit_multi PDU.
''' </summary>
<Serializable()> _
Public Class SubmitMultiResp
    Inherits Header
    Implements IPacket
    Implements ISerializable

    ''' <summary>
    ''' Default constructor for the object. Not intended for the user-code usage.
    ''' </summary>
    Public Sub New()
        ' Only the TLV collection is created here; the command code, status and sequence are
        ' left to the other constructors or to parsing.
        MyBase.New()
        _optional = New TLVCollection()
    End Sub

    ''' <summary>
    ''' Public constructor allows the user create the response object for the clinet.
    ''' </summary>
    ''' <param name = "status">Status/errorcode.</param>
    ''' <param name = "sequence">The sequence id of the request packet.</param>
    Public Sub New(ByVal status As CommandStatus, ByVal sequence As UInteger)
        Me.New()
        ' 16 is the header alone: four 4-byte fields for length, command, status and sequence.
        _length = 16UI
        _command = CommandSet.SubmitMultiResp
        _status = status
        _sequence = sequence
    End Sub

    ''' <summary>
    ''' Deserializes the object from byte[] array.
    ''' </summary>
    ''' <param name = "buf"></param>
    ''' <param name = "offset"></param>
    ''' <returns></returns>
    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As SubmitMultiResp
        Dim init_pos As Integer = offset
        Dim tmp_submit_resp As New SubmitMultiResp()
        Try
            tmp_submit_resp.ReadFromBuffer(buf, offset)
        Catch
            tmp_submit_resp = Nothing
        End Try
        Return tmp_submit_resp

    End Function

#Region "Serializable"

    ''' <summary>
    ''' Parses the packet, header fields included, from the buffer.
    ''' </summary>
    ''' <param name = "buf"></param>
    ''' <param name = "offset"></param>
    Private Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim init_pos As Integer = offset
        _length = buf.SmppBufferToInt(offset)
        _command = CType(buf.SmppBufferToInt(offset), CommandSet)
        _status = CType(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)

        ' A header-only response, with length 16 or less, leaves the message id Nothing and
        ' the failed-address list empty.
        If _length > 16 Then
            _message_id = buf.SmppBufferToCString(offset)

            Dim num_of_addresses As Byte = buf.SmppBufferToByte(offset)
            Dim i As Integer = 0
            While i < num_of_addresses
                ' Entries that UnsuccessDestinationAddress.Parse returns as Nothing are
                ' skipped but still counted against num_of_addresses.
                Dim address As UnsuccessDestinationAddress = UnsuccessDestinationAddress.Parse(buf, offset)
                If address IsNot Nothing Then
                    unsuccessAddresses.Add(address)
                End If
                Math.Max(Threading.Interlocked.Increment(i), i - 1)
            End While


            ' Remaining bytes up to the declared length are read as TLVs.
            Do While offset - init_pos < _length
                _optional.Add(New TLV(buf, offset))
            Loop
        End If
    End Sub

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim tmp_buf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) + SmppBuffer.UIntToSmppBuffer(CUInt(_status)) + SmppBuffer.UIntToSmppBuffer(_sequence) + SmppBuffer.CStringToSmppBuffer(_message_id)
        ' The failed-address count and entries, in the order ReadFromBuffer reads them.
        tmp_buf += SmppBuffer.ByteToSmppBuffer(Convert.ToByte(unsuccessAddresses.Count))
        For Each item As UnsuccessDestinationAddress In unsuccessAddresses
            tmp_buf += item.ToSmppBuffer()
        Next
        If _optional.Count > 0 Then
            Dim options As New SmppBuffer()
            For Each opt As TLV In _optional
                options += opt.ToSmppBuffer()
            Next
            tmp_buf += options
        End If
        ' Unlike SubmitMulti, _length here includes the 4-byte length field, so it equals the
        ' value written.
        _length = Convert.ToUInt32(tmp_buf.Length)
        _length += Convert.ToUInt32(4)
        tmp_buf = SmppBuffer.UIntToSmppBuffer(_length) + tmp_buf
        Return tmp_buf
    End Function

    ''' <summary>
    ''' Parses submit_multi_resp packet from PDU.
    ''' </summary>
    ''' <param name = "head">Parsed base class fields of the PDU.</param>
    ''' <param name = "buf">Buffer contains the PDU.</param>
    Friend Sub New(ByVal head As Header, ByVal buf As SmppBuffer)
        ' This constructor calls the parameterless constructor, so _optional is created.
        ' Reading starts at offset 0, which assumes buf begins at the start of the PDU. The
        ' whole packet, header included, is read; head holds the same header fields.
        Me.New()
        Dim offset As Integer = 0
        Me.ReadFromBuffer(buf, offset)
    End Sub

    ''' <summary>
    ''' Message ID of the message, which is to be used in all correspondence between the SMSC and ESME, relating to this message.
    ''' </summary>
    Public ReadOnly Property MessageId() As String
        Get
            Return _message_id
        End Get
    End Property
    Private _message_id As String

    Private unsuccessAddresses As List(Of UnsuccessDestinationAddress) = New List(Of UnsuccessDestinationAddress)()
    Private _optional As TLVCollection
    ''' <summary>
    ''' Collection optional fields attached to the packet.
    ''' </summary>
    Public ReadOnly Property [Optional]() As TLVCollection
        Get
            Return _optional
        End Get
    End Property

    ''' <summary>
    ''' Serilazes the object to byte[] array.
    ''' </summary>
    ''' <param name = "submitSmResp"></param>
    ''' <returns></returns>
    Public Shared Function Serialize(ByVal submitSmResp As SubmitMultiResp) As Byte()
        Return CType(submitSmResp, IPacket).GetBytes()
    End Function

    ''' <summary>
    ''' Deserializes the object from byte[] array.
    ''' </summary>
    ''' <param name = "data"></param>
    ''' <returns></returns>
    Public Shared Function Deserialize(ByVal data As Byte()) As SubmitMultiResp
        Dim offset As Integer = 0
        Dim buf As New SmppBuffer(data)

        ' Returns Nothing when parsing fails, unlike SubmitMulti.Deserialize, which always
        ' returns an object.
        Dim ret As SubmitMultiResp = Parse(buf, offset)

        Return ret
    End Function

    ''' <summary>
    ''' Protected constructor for deserialization support.
    ''' </summary>
    ''' <param name = "info"></param>
    ''' <param name = "context"></param>
    ''' <exception cref = "ArgumentNullException">If <paramref name = "info" /> is null.</exception>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New()
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' The key "bytes" must match the one written in ISerializable_GetObjectData.
        Dim buf As New SmppBuffer(CType(info.GetValue("bytes", GetType(Byte())), Byte()))
        Dim offset As Integer = 0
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
        info.AddValue("bytes", SubmitMultiResp.Serialize(Me))
    End Sub

    ''' <summary>
    ''' Returns binary representation of the packet.
    ''' </summary>
    ''' <returns></returns>
    Private Function IPacket_GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer().Buffer
    End Function

#End Region
End Class
