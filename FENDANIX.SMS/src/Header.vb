''' <summary>
''' Holds the four fields common to every PDU: length, command, status and sequence. Subclasses
''' write the Friend fields directly when they parse or build packets, and the constructors default
''' the length to 16 bytes for a PDU without a body. Parse peeks at a header without consuming it,
''' so the caller can choose the concrete type and then read again from the same offset.
''' </summary>
<Serializable()> _
Public Class Header

#Region "Variables"
    ''' <summary>
    ''' These are Friend so that subclass Parse functions can fill new instances without going
    ''' through the property setters.
    ''' </summary>
    Friend _length As UInt32
    Friend _command As CommandSet
    Friend _status As CommandStatus
    Friend _sequence As UInt32
#End Region

#Region "Constructors"

    Public Sub New()
        _length = 16
    End Sub

    Public Sub New(ByVal Command As CommandSet)
        _length = 16
        _command = Command
        _status = CommandStatus.ESME_ROK
    End Sub

    Public Sub New(ByVal Command As CommandSet, ByVal Status As CommandStatus)
        _length = 16
        _command = Command
        _status = Status
    End Sub

#End Region

    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As Header
        Dim hdr As Header
        Dim off As Integer = offset
        hdr = Nothing
        ' Needs 16 bytes left from offset, the size of four 4-byte header words; with fewer,
        ' Nothing is returned without reading.
        If (buf.Length - offset) >= 16 Then
            Try
                hdr = New Header
                hdr._length = buf.SmppBufferToInt(offset)
                hdr._command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
                hdr._status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
                hdr._sequence = buf.SmppBufferToInt(offset)
            Catch
                hdr = Nothing
            End Try
        End If
        ' Restores the offset even after a successful read, so the header is only peeked at and
        ' the full PDU parser starts from the same position.
        offset = off
        Return hdr
    End Function

#Region "Properties"
    Public Property Length() As UInt32
        Get
            Return _length
        End Get
        Set(ByVal Value As UInt32)
            _length = Value
        End Set
    End Property

    Public Property Command() As CommandSet
        Get
            Return _command
        End Get
        Set(ByVal Value As CommandSet)
            _command = Value
        End Set
    End Property

    Public Property Status() As CommandStatus
        Get
            Return _status
        End Get
        Set(ByVal Value As CommandStatus)
            _status = Value
        End Set
    End Property

    Public Property Sequence() As UInt32
        Get
            Return _sequence
        End Get
        Set(ByVal Value As UInt32)
            _sequence = Value
        End Set
    End Property
#End Region

    Public Overrides Function ToString() As String
        Return String.Format("{0}, Length: {1}, Status: {2}, Sequence:{3}", Command, Length, Status, Sequence)
    End Function

End Class
