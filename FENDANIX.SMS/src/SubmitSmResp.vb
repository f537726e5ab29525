''' <summary>
''' Holds an SMPP submit_sm_resp, the reply that carries the message id for a submitted message, and
''' converts it to and from wire bytes. An instance can be built from a status and sequence, parsed
''' from a whole buffer through ReadFromBuffer, or completed from a Header that was already read
''' plus the same buffer. ToSmppBuffer writes the header fields, the C-string message id and any
''' TLVs, then prefixes the total length; Serialize, GetObjectData and GetBytes rely on it, while
''' Parse, Deserialize and the serialization constructor rely on ReadFromBuffer.
''' </summary>
<Serializable()> _
Public Class SubmitSmResp
    Inherits Header
    Implements IPacket, System.Runtime.Serialization.ISerializable

    'mandatory fields
    Private _message_id As String

    'optional fields
    Private _optional As TLVCollection

    Public Sub New()
        _optional = New TLVCollection()
    End Sub

    Public Sub New(ByVal status As CommandStatus, ByVal sequence As UInt32)

        Me.New()

        ' 16 is the size of the header alone, the four 4-byte fields, with no message id yet.
        _length = 16
        _command = CommandSet.SubmitSmResp
        _status = status
        _sequence = sequence
    End Sub

    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As SubmitSmResp
        Dim start_offset As Integer = offset

        Dim res As New SubmitSmResp()
        Try
            res.ReadFromBuffer(buf, offset)
        Catch
            res = Nothing
        End Try
        Return res
    End Function

    Private Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim start_offset As Integer = offset

        _length = buf.SmppBufferToInt(offset)
        _command = CType(buf.SmppBufferToInt(offset), CommandSet)
        _status = CType(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
        ' A command_length of 16 means a header-only response, so the message id and TLVs are read
        ' only when it is larger.
        If (_length > 16) Then
            _message_id = buf.SmppBufferToCString(offset)
            While (offset - start_offset < _length)
                _optional.Add(New TLV(buf, offset))
            End While
        End If
    End Sub

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim res As SmppBuffer = SmppBuffer.UIntToSmppBuffer(_command) + _
                                SmppBuffer.UIntToSmppBuffer(_status) + _
                                SmppBuffer.UIntToSmppBuffer(_sequence) + _
                                SmppBuffer.CStringToSmppBuffer(_message_id)
        If (_optional.Count > 0) Then
            Dim buff As New SmppBuffer()
            For Each pduTlv As TLV In _optional
                ' Every TLV is written, including those with a Length of zero.
                buff += pduTlv.ToSmppBuffer()
            Next pduTlv
            res += buff
        End If

        _length = Convert.ToUInt32(res.Length)
        ' The 4 bytes of the length word are added before writing, so _length matches the
        ' command_length sent.
        _length += Convert.ToUInt32(4)
        res = SmppBuffer.UIntToSmppBuffer(_length) + res
        Return res
    End Function

    Friend Sub New(ByVal head As Header, ByVal buf As SmppBuffer)
        _length = head.Length
        _command = head.Command
        _status = head.Status
        _sequence = head.Sequence

        ' Skips the 16 header bytes already held in head. The message id is read, then TLVs
        ' until the command length is used up.
        _optional = New TLVCollection()
        Dim offset As Integer = 16
        _message_id = buf.SmppBufferToCString(offset)
        ' offset counts from the start of the buffer, which holds the whole PDU, so it is compared
        ' directly with command_length.
        While (offset < _length)
            _optional.Add(New TLV(buf, offset))
        End While
    End Sub


    Public ReadOnly Property MessageId() As String
        Get
            Return _message_id
        End Get
    End Property

    Public ReadOnly Property [Optional]() As TLVCollection
        Get
            Return _optional
        End Get
    End Property

    'serialize object
    Public Shared Function Serialize(ByVal submitSmResp As SubmitSmResp) As Byte()
        Return CType(submitSmResp, IPacket).GetBytes()
    End Function

    'deserialize object
    Public Shared Function Deserialize(ByVal data As Byte()) As SubmitSmResp
        Dim offset As Integer = 0
        Dim buff As New SmppBuffer(data)
        ' Returns Nothing when the bytes cannot be parsed, because Parse swallows the error.
        Return Parse(buff, offset)
    End Function

    'serialization
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' Created before ReadFromBuffer, which adds TLVs to this collection without creating it.
        _optional = New TLVCollection()
        Dim buf As New SmppBuffer(CType(info.GetValue("bytes", GetType(System.Byte())), Byte()))

        Dim offset As Integer = 0

        ReadFromBuffer(buf, offset)
    End Sub

    Private Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        info.AddValue("bytes", (Serialize(Me)))
    End Sub

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer().Buffer
    End Function
End Class
