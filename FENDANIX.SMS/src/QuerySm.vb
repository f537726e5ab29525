' Builds the query request for a message sent earlier and parses its response. QuerySm serializes
' through ToSmppBuffer, reached via IPacket.GetBytes, which appends the message id and the source
' type, plan and address after the header. QuerySmResp is filled only by Parse, which reads the
' body only when the length field shows bytes remaining. It exposes read-only properties,
' including FinalDate, which turns the final-date text into a DateTime.
Imports System.Globalization

Public Class QuerySm
    Inherits Header
    Implements IPacket


#Region "Variables"
    Private _message_id As String
    Private _source_addr_ton As Byte
    Private _source_addr_npi As Byte
    Private _source_addr As String
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        _command = CommandSet.QuerySm
        _sequence = SequenceGenerator.Counter
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor first, so command, sequence and length are set
    ''' before the body fields.
    ''' </summary>
    Public Sub New(ByVal MessageId As String, ByVal SrcTon As Byte, ByVal SrcNpi As Byte, ByVal SrcAddr As String)
        Me.New()
        Me.MessageId = MessageId
        Me.SrcTon = SrcTon
        Me.SrcNpi = SrcNpi
        Me.SrcAddr = SrcAddr
    End Sub


#End Region

#Region "Properties"
    Public Property MessageId() As String
        Get
            Return _message_id
        End Get
        Set(ByVal Value As String)
            _message_id = Value
        End Set
    End Property

    Public Property SrcTon() As Byte
        Get
            Return _source_addr_ton
        End Get
        Set(ByVal Value As Byte)
            ' Convert.ToByte on a Byte returns the value unchanged.
            _source_addr_ton = Convert.ToByte(Value)
        End Set
    End Property

    Public Property SrcNpi() As Byte
        Get
            Return _source_addr_npi
        End Get
        Set(ByVal Value As Byte)
            _source_addr_npi = Convert.ToByte(Value)
        End Set
    End Property

    Public Property SrcAddr() As String
        Get
            Return _source_addr
        End Get
        Set(ByVal Value As String)
            _source_addr = Value
        End Set
    End Property
#End Region

    Friend Function ToSmppBuffer() As SmppBuffer
        ' The field order here is the wire order the peer reads. Strings go through
        ' CStringToSmppBuffer, and the address type and plan go as single bytes.
        Dim outBuf As SmppBuffer = SmppBuffer.UIntToSmppBuffer(CUInt(_command)) +
                                       SmppBuffer.UIntToSmppBuffer(CUInt(_status)) +
                                       SmppBuffer.UIntToSmppBuffer(_sequence) +
                                       SmppBuffer.CStringToSmppBuffer(_message_id) +
                                       SmppBuffer.ByteToSmppBuffer(_source_addr_ton) +
                                       SmppBuffer.ByteToSmppBuffer(_source_addr_npi) +
                                       SmppBuffer.CStringToSmppBuffer(_source_addr)
        ' The body size excludes the length word, so the prefix adds 4 to count itself.
        _length = Convert.ToUInt32(outBuf.Length)
        Return SmppBuffer.UIntToSmppBuffer(_length + 4) + outBuf
    End Function

    Private Function GetBytes() As Byte() Implements IPacket.GetBytes
        Return ToSmppBuffer.Buffer
    End Function

End Class

Public Class QuerySmResp
    Inherits Header


#Region "Variables"
    Private _message_id As String
    Private _final_date As String
    Private _message_state As MessageState
    Private _error_code As UInt32
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves command and sequence unset, since Parse overwrites every header field.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' A header-only reply with length 16 and no message fields.
    ''' </summary>
    Public Sub New(ByVal status As CommandStatus, ByVal sequence As UInt32)
        _length = 16
        _command = CommandSet.QuerySmResp
        _status = status
        _sequence = sequence
    End Sub

    Friend Overloads Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As QuerySmResp
        Dim off As Integer = offset
        Dim resp As New QuerySmResp
        Try
            resp._length = buf.SmppBufferToInt(offset)
            resp._command = DirectCast(buf.SmppBufferToInt(offset), CommandSet)
            resp._status = DirectCast(buf.SmppBufferToInt(offset), CommandStatus)
            resp._sequence = buf.SmppBufferToInt(offset)
            ' The body is read only when fewer bytes than the length field have been consumed.
            ' With a length of 16 the header alone fills it, so MessageId and the final date stay
            ' Nothing and the state and error code stay zero.
            If (offset - off) < CType(resp._length, Long) Then
                resp._message_id = buf.SmppBufferToCString(offset)
                resp._final_date = buf.SmppBufferToCString(offset)
                resp._message_state = DirectCast(buf.SmppBufferToByte(offset), MessageState)
                ' The error code is read as one byte and widened into the UInt32 field.
                resp._error_code = buf.SmppBufferToByte(offset)
            End If
        Catch
            ' Any exception while reading gives Nothing.
            resp = Nothing
        End Try
        Return resp
    End Function

#End Region

#Region "Properties"
    Public ReadOnly Property MessageId() As String
        Get
            Return _message_id
        End Get
    End Property

    Public ReadOnly Property FinalDateString() As String
        Get
            Return _final_date
        End Get
    End Property

    Public ReadOnly Property FinalDate() As DateTime
        Get
            Dim result As DateTime = DateTime.MinValue
            ' Text that is Nothing or empty gives DateTime.MinValue.
            If Not _final_date Is Nothing AndAlso _
               _final_date.Length > 0 Then
                Try
                    ' Expects twelve digits, two each for year, month, day, hour, minute and
                    ' second, with surrounding white space allowed.
                    result = DateTime.ParseExact(_final_date, "yyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces)
                Catch
                    ' Longer text, such as the 16-character SMPP absolute time with tenths, offset
                    ' and direction, fails the exact match, so only its first 12 characters are
                    ' parsed. Text shorter than 12 characters that failed the first parse makes
                    ' Substring throw out of the getter.
                    result = DateTime.ParseExact(_final_date.Substring(0, 12), "yyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces)
                End Try
            End If
            Return result
        End Get
    End Property


    Public ReadOnly Property MessageState() As MessageState
        Get
            Return _message_state
        End Get
    End Property

    Public ReadOnly Property ErrorCode() As UInt32
        Get
            Return _error_code
        End Get
    End Property
#End Region

End Class
