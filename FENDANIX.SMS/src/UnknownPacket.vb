''' <summary>
''' Holds the raw bytes of a packet that could not be read as a known command.
''' </summary>
Public Class UnknownPacket
    Inherits Header

    Protected _receivedBytes As Byte()

    Public ReadOnly Property ReceivedBytes() As Byte()
        Get
            Return _receivedBytes
        End Get
    End Property

    '''    <summary>
    '''    <para>Initialize a new instance of the <seealso cref="FENDANIX.SMS.UnknownPacket" qualify="true"/> class.</para>
    '''    </summary>
    Public Sub New()

    End Sub

    '''    <summary>
    '''    <para>Initialize a new instance of the <seealso cref="FENDANIX.SMS.UnknownPacket" qualify="true"/> class.</para>
    '''    </summary>
    Public Sub New(ByVal receivedBytes As Byte())
        _receivedBytes = receivedBytes
        ' Sequence and status are fixed here, not read from the bytes.
        _sequence = 0
        _command = CommandSet.UnknownPacket
        _status = CommandStatus.ESME_RUNKNOWNERR
        ' Length stays 0 when no bytes are given.
        If _receivedBytes IsNot Nothing Then
            _length = Convert.ToUInt32(_receivedBytes.Length)
        End If
    End Sub
End Class
