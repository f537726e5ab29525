''' <summary>
''' Builds and reads the enquire-link request, its response and the generic negative
''' acknowledgement, all of which carry only the four Header fields. The two enquire-link classes
''' serialize through ToSmppBuffer, which callers reach via IPacket.GetBytes: it writes command,
''' status and sequence, then puts a length word in front. Incoming bytes go through a Parse
''' function or the buffer constructor. These read length, command, status and sequence in that
''' order and advance the caller's offset. New requests take their sequence number from the shared
''' SequenceGenerator, while responses copy the request's sequence so the two can be paired.
''' </summary>
Public Class EnquireLink
    Inherits Header
    Implements IPacket

#Region "Constructors"

    ' Used when sending
    Public Sub New()
        MyBase.New()
        _length = 16
        _command = CommandSet.EnquireLink
        _status = CommandStatus.ESME_ROK
        ' Each request takes the next number from the shared generator.
        _sequence = SequenceGenerator.Counter
    End Sub

    ' Used when receiving
    Friend Sub New(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim off As Integer = offset
        ' Each SmppBufferToInt call advances offset by reference, so the four reads must stay in
        ' wire order, and the caller's offset ends just past the header.
        _length = buf.SmppBufferToInt(offset)
        _command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
        _status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
    End Sub

    ' Used when receiving
    Public Sub New(ByVal head As Header)
        ' Copies the fields of a Header that has already been read, without touching any buffer.
        _length = head.Length
        _command = head.Command
        _status = head.Status
        _sequence = head.Sequence
    End Sub

#End Region

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim outBuf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) +
                                       SmppBuffer.UIntToSmppBuffer(CUInt(_status)) +
                                       SmppBuffer.UIntToSmppBuffer(_sequence)
        ' _length keeps only the size of the body after the length word. The value written adds 4
        ' so that the length field counts itself: three 4-byte words give 12 here and 16 on the
        ' wire.
        _length = Convert.ToUInt32(outBuf.Length)
        Return SmppBuffer.UIntToSmppBuffer(_length + 4) + outBuf
    End Function

    Private Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Dim off As Integer = offset
        _length = buf.SmppBufferToInt(offset)
        _command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
        _status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
        _sequence = buf.SmppBufferToInt(offset)
    End Sub

    Friend Overloads Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As EnquireLink
        Dim off As Integer = offset
        ' The parameterless constructor takes a sequence number from the generator, and
        ' ReadFromBuffer then overwrites it with the value received.
        Dim elr As EnquireLink = New EnquireLink
        Try
            elr.ReadFromBuffer(buf, offset)
        Catch
            ' Any exception during the read gives Nothing instead of an exception, and offset may
            ' already have moved past the fields read before the failure.
            elr = Nothing
        End Try
        Return elr
    End Function

#Region "IPacket Members"

    ''' <summary>
    ''' Although private, this is reachable through the IPacket interface, and each call rebuilds
    ''' the bytes and resets _length.
    ''' </summary>
    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function

#End Region

End Class

Public Class EnquireLinkResp
    Inherits Header
    Implements IPacket


#Region "Constructors"

    ''' <summary>
    ''' Header.New sets _length to 16. Status stays at its default and a new sequence is drawn,
    ''' whereas the EnquireLink and status/sequence constructors carry a request's sequence.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _command = CommandSet.EnquireLinkResp
        _sequence = SequenceGenerator.Counter
    End Sub

    Public Sub New(ByVal status As CommandStatus, ByVal sequence As UInt32)
        _length = 16
        _command = CommandSet.EnquireLinkResp
        _status = status
        _sequence = sequence
    End Sub

    ''' <summary>
    ''' Takes only the sequence from the request. Status keeps its default, and _length stays at 16
    ''' from the implicit base constructor.
    ''' </summary>
    Public Sub New(ByVal elp As EnquireLink)
        _command = CommandSet.EnquireLinkResp
        _sequence = elp.Sequence
    End Sub

#End Region

    ''' <summary>
    ''' Uses the same read order as EnquireLink.Parse, writing straight into the Friend fields of a
    ''' new instance.
    ''' </summary>
    Friend Overloads Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As EnquireLinkResp
        Dim elrp As EnquireLinkResp = New EnquireLinkResp
        Try
            elrp._length = buf.SmppBufferToInt(offset)
            elrp._command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
            elrp._status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
            elrp._sequence = buf.SmppBufferToInt(offset)
        Catch
            elrp = Nothing
        End Try
        Return elrp
    End Function

    Public Sub New(ByVal head As Header)
        _length = head.Length
        _command = head.Command
        _status = head.Status
        _sequence = head.Sequence
    End Sub

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim outBuf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) +
                                       SmppBuffer.UIntToSmppBuffer(CUInt(_status)) +
                                       SmppBuffer.UIntToSmppBuffer(_sequence)
        _length = Convert.ToUInt32(outBuf.Length)
        Return SmppBuffer.UIntToSmppBuffer(_length + 4) + outBuf
    End Function


#Region "IPacket Members"

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function

#End Region

End Class

''' <summary>
''' Has no IPacket implementation, so this class can be parsed or built here but not serialized.
''' </summary>
Public Class GenericNack
    Inherits Header

#Region "Constructors"

    ''' <summary>
    ''' Private, so an empty nack is only created by Parse, which then fills it field by field.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Overloads Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As GenericNack
        Dim gn As New GenericNack
        Try
            gn._length = buf.SmppBufferToInt(offset)
            gn._command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
            gn._status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
            gn._sequence = buf.SmppBufferToInt(offset)
        Catch
            gn = Nothing
        End Try
        Return gn
    End Function

    Public Sub New(ByVal head As Header)
        _length = head.Length
        _command = head.Command
        _status = head.Status
        _sequence = head.Sequence
    End Sub

    ''' <summary>
    ''' Uses a fixed length of 16 because the PDU has no body beyond the header.
    ''' </summary>
    Public Sub New(ByVal status As CommandStatus, ByVal sequence As UInt32)
        _length = 16
        _command = CommandSet.GenericNack
        _status = status
        _sequence = sequence
    End Sub

#End Region

End Class
