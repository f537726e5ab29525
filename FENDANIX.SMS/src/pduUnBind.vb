''' <summary>
''' Builds and reads the unbind request and its response, both of which carry only the header.
''' Requests serialize through ToSmppBuffer, reached via IPacket.GetBytes, using a new sequence
''' number. Incoming bytes are read by Parse or the buffer constructor in length, command, status,
''' sequence order, which advances the caller's offset. The response copies the request's sequence
''' so the two can be paired.
''' </summary>
Public Class pduUnBind
    Inherits Header
    Implements IPacket

#Region "Constructors"
    ' Used when sending
    Public Sub New()
        ' The implicit base constructor has already set _length to 16.
        _command = CommandSet.Unbind
        _sequence = SequenceGenerator.Counter
        _status = CommandStatus.ESME_ROK
    End Sub

#End Region

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim outBuf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) +
                                       SmppBuffer.UIntToSmppBuffer(CUInt(_status)) +
                                       SmppBuffer.UIntToSmppBuffer(_sequence)
        ' The body is command, status and sequence. The length word written adds 4 so that it
        ' counts itself, which gives 16 for 4-byte fields.
        _length = Convert.ToUInt32(outBuf.Length)
        Return SmppBuffer.UIntToSmppBuffer(_length + 4) + outBuf
    End Function

    ' Used when receiving
    Friend Sub New(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim off As Integer = offset
        ' Each read advances the caller's offset by reference, leaving it just past the header.
        _length = buf.SmppBufferToInt(offset)
        _command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
        _status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
    End Sub

    Private Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim off As Integer = offset
        _length = buf.SmppBufferToInt(offset)
        _command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
        _status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
    End Sub

    Friend Overloads Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As pduUnBind
        Dim off As Integer = offset
        ' The new instance draws a sequence number, which the read then replaces.
        Dim ubr As pduUnBind = New pduUnBind
        Try
            ubr.ReadFromBuffer(buf, offset)
        Catch
            ' Any exception while reading gives Nothing.
            ubr = Nothing
        End Try
        Return ubr
    End Function

#Region "IPacket Members"

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function

#End Region

End Class

Public Class pduUnBindResp
    Inherits Header
    Implements IPacket

#Region "Constructors"
    ''' <summary>
    ''' Private, so Parse is the only place an instance without a set command or sequence is made.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(ByVal status As CommandStatus, ByVal sequence As UInt32)
        _length = 16
        _command = CommandSet.UnbindResp
        _status = status
        _sequence = sequence
    End Sub

    Friend Overloads Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As pduUnBindResp
        Dim ubr As pduUnBindResp = New pduUnBindResp
        Try
            ubr._length = buf.SmppBufferToInt(offset)
            ubr._command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
            ubr._status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
            ubr._sequence = buf.SmppBufferToInt(offset)
        Catch
            ubr = Nothing
        End Try
        Return ubr
    End Function

    ' Used when receiving
    Public Sub New(ByVal unb As pduUnBind)
        ' Copies only the sequence so the reply matches the request, and status keeps its default.
        _command = CommandSet.UnbindResp
        _sequence = unb.Sequence
    End Sub

    ' Used when receiving
    Friend Sub New(ByVal head As Header, ByVal buf As SmppBuffer)
        _length = head.Length
        _command = head.Command
        _status = head.Status
        _sequence = head.Sequence
    End Sub

#End Region

#Region "XML Serialization"

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim outBuf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) +
                                       SmppBuffer.UIntToSmppBuffer(CUInt(_status)) +
                                       SmppBuffer.UIntToSmppBuffer(_sequence)
        ' _length is left at the body size, which is 4 less than the value written.
        _length = Convert.ToUInt32(outBuf.Length)
        Return SmppBuffer.UIntToSmppBuffer(_length + 4) + outBuf
    End Function

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function

#End Region
End Class
