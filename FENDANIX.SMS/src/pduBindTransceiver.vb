''' <summary>
''' Builds the bind-as-transceiver request and parses its response. pduBind checks string lengths in
''' its setters. ToSmppBuffer, reached through IPacket.GetBytes, then writes the header followed by
''' system id, password, system type, interface version, address type, address plan and address
''' range. pduBindResp is read by Parse, which takes the system id if the length field shows bytes
''' left, then collects optional TLV entries until the whole length is consumed.
''' </summary>
Public Class pduBind
    Inherits Header
    Implements IPacket


#Region "Variables"
    Private _system_id As String
    Private _password As String
    Private _system_type As String
    ''' <summary>
    ''' This interface version byte is sent unchanged in every bind, and no property changes it.
    ''' </summary>
    Private _interface_version As Byte = 52
    Private _addr_ton As Byte
    Private _addr_npi As Byte
    Private _address_range As String
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        _command = CommandSet.BindTransceiver
        ' Each bind takes a new sequence number, which the response's Sequence can be matched
        ' against.
        _sequence = SequenceGenerator.Counter
    End Sub

#End Region

#Region "Properties"
    Public Property SystemId() As String
        Get
            Return _system_id
        End Get
        Set(ByVal Value As String)
            Dim __system_id = Value
            ' More than 15 characters throws. Nothing is not accepted either, because Length is
            ' read without a null check.
            If __system_id.Length > 15 Then
                Throw New ArgumentOutOfRangeException("SystemId", "Length too long")
            End If
            _system_id = __system_id
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            Dim __password As String = Value
            ' The limit is 8 characters, and as with SystemId, Nothing is not let through.
            If __password.Length > 8 Then
                Throw New ArgumentOutOfRangeException("Password", "Length too long")
            End If
            _password = __password
        End Set
    End Property

    Public Property SystemType() As String
        Get
            Return _system_type
        End Get
        Set(ByVal Value As String)
            Dim __system_type As String = Value
            ' Nothing is allowed here and skips the length check, while anything over 12
            ' characters throws.
            If Not __system_type Is Nothing AndAlso __system_type.Length > 12 Then
                Throw New ArgumentOutOfRangeException("SystemType", "Length too long")
            End If
            _system_type = __system_type
        End Set
    End Property

    Public Property AddrTon() As Byte
        Get
            Return _addr_ton
        End Get
        Set(ByVal Value As Byte)
            _addr_ton = Value
        End Set
    End Property

    Public Property AddrNpi() As Byte
        Get
            Return _addr_npi
        End Get
        Set(ByVal Value As Byte)
            _addr_npi = Value
        End Set
    End Property

    Public Property AddressRange() As String
        Get
            Return _address_range
        End Get
        Set(ByVal Value As String)
            Dim __address_range As String = Value
            ' Nothing is allowed, and anything over 40 characters throws.
            If Not __address_range Is Nothing AndAlso __address_range.Length > 40 Then
                Throw New ArgumentOutOfRangeException("AddressRange", "Length too long")
            End If
            _address_range = __address_range
        End Set
    End Property
#End Region

    Friend Function ToSmppBuffer() As SmppBuffer
        ' The field order after the header must match what the peer expects, so the bind depends
        ' on keeping this sequence.
        Dim outBuf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) +
                                       SmppBuffer.UIntToSmppBuffer(CUInt(_status)) +
                                       SmppBuffer.UIntToSmppBuffer(_sequence) +
                                       SmppBuffer.CStringToSmppBuffer(_system_id) +
                                       SmppBuffer.CStringToSmppBuffer(_password) +
                                       SmppBuffer.CStringToSmppBuffer(_system_type) +
                                       SmppBuffer.ByteToSmppBuffer(_interface_version) +
                                       SmppBuffer.ByteToSmppBuffer(_addr_ton) +
                                       SmppBuffer.ByteToSmppBuffer(_addr_npi) +
                                       SmppBuffer.CStringToSmppBuffer(_address_range)
        ' The prefix written is the body size plus 4 for the length word itself, while _length
        ' keeps only the body size.
        _length = Convert.ToUInt32(outBuf.Length)
        Return SmppBuffer.UIntToSmppBuffer(_length + 4) + outBuf
    End Function

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function
End Class

Public Class pduBindResp
    Inherits Header

#Region "Variables"
    Private _system_id As String
    ''' <summary>
    ''' Only the parameterless constructor creates this collection. The other two constructors leave
    ''' it as Nothing, so Optional returns Nothing for those instances.
    ''' </summary>
    Private _optional As TLVCollection
#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
        _optional = New TLVCollection
    End Sub

    Public Sub New(ByVal header As Header)
        MyBase.New()
        _length = header.Length
        _command = header.Command
        _status = header.Status
        _sequence = header.Sequence
    End Sub

    ''' <summary>
    ''' The command code is passed in rather than fixed.
    ''' </summary>
    Public Sub New(ByVal status As CommandStatus, ByVal command As CommandSet, ByVal sequence As UInt32)
        _length = 16
        _command = command
        _status = status
        _sequence = sequence
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property SystemId() As String
        Get
            Return _system_id
        End Get
    End Property

    Public ReadOnly Property [Optional]() As TLVCollection
        Get
            Return _optional
        End Get
    End Property
#End Region

    Friend Overloads Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As pduBindResp
        Dim off As Integer = offset
        ' Uses the parameterless constructor so the TLV collection exists before the loop adds to
        ' it.
        Dim bndRes As New pduBindResp
        Try
            bndRes._length = buf.SmppBufferToInt(offset)
            bndRes._command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
            bndRes._status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
            bndRes._sequence = buf.SmppBufferToInt(offset)
            ' The body is read only if the length field is larger than the bytes already consumed.
            ' A 16-byte reply keeps SystemId as Nothing and has no TLVs.
            If (offset - off) < CType(bndRes._length, Long) Then
                bndRes._system_id = buf.SmppBufferToCString(offset)
            End If
            ' Counts bytes from the start of this PDU, and ends only once the TLV reads have moved
            ' offset up to the length field.
            While (offset - off) < CType(bndRes._length, Long)
                bndRes._optional.Add(New TLV(buf, offset))
            End While
        Catch
            ' Any exception while reading discards the partial reply and returns Nothing.
            bndRes = Nothing
        End Try
        Return bndRes
    End Function

End Class
