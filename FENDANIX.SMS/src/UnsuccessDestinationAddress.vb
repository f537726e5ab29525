' Holds one destination that could not be reached, given by type of number, numbering plan,
' address and error status, and converts it to and from its wire form. ToSmppBuffer and
' ReadFromBuffer use the same field order, and Parse wraps the read so that a failure gives
' Nothing.
Imports Microsoft.VisualBasic
Imports System
Public Class UnsuccessDestinationAddress

    '    <summary>
    '    <para>-DestAddrTon</para>
    '    </summary>
    Private _dest_addr_ton As Byte

    '    <summary>
    '    <para>-DestAddrNpi</para>
    '    </summary>
    Private _dest_addr_npi As Byte

    '    <summary>
    '    <para>-DestinationAddr</para>
    '    </summary>
    Private _dest_addr As String

    '    <summary>
    '    <para>-ErrorStatusCode</para>
    '    </summary>
    Private _error_status As CommandStatus


    '    <summary>
    '    <para>Initialize a new instance of the <seealso cref="FENDANIX.SMS.UnsuccessDestinationAddress" qualify="true"/> class.</para>
    '    </summary>
    Public Sub New()
        ' Do nothing
    End Sub


    Public Property Ton() As Byte
        Get
            Return _dest_addr_ton
        End Get
        Set(ByVal value As Byte)
            _dest_addr_ton = Convert.ToByte(value)
        End Set
    End Property

    Public Property Npi() As Byte
        Get
            Return _dest_addr_npi
        End Get
        Set(ByVal value As Byte)
            _dest_addr_npi = Convert.ToByte(value)
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _dest_addr
        End Get
        Set(ByVal value As String)
            ' At most 20 characters, keeping the 21st byte of the field for the C-string
            ' terminator.
            Dim len As Integer = 21 - 1
            If value.Length > len Then
                Throw New ArgumentOutOfRangeException("DestAddr", "Length too long. Shouldn't be more than " + (len).ToString() + " symbols.")
            End If
            _dest_addr = value
        End Set
    End Property

    Public Property ErrorStatus() As CommandStatus
        Get
            Return _error_status
        End Get
        Set(ByVal value As CommandStatus)
            _error_status = value
        End Set
    End Property

    Friend Function ToSmppBuffer() As SmppBuffer
        ' Layout: one byte each for TON and NPI, the address as a C-string, then the 4-byte
        ' status.
        Dim ret As SmppBuffer = _
            SmppBuffer.ByteToSmppBuffer(_dest_addr_ton) + _
            SmppBuffer.ByteToSmppBuffer(_dest_addr_npi) + _
            SmppBuffer.CStringToSmppBuffer(_dest_addr) + _
            SmppBuffer.UIntToSmppBuffer(_error_status)

        Return ret
    End Function

    ''' <summary>
    ''' offset is advanced past each field, so a caller reading several addresses in a row can pass
    ''' the same variable again.
    ''' </summary>
    Friend Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        _dest_addr_ton = buf.SmppBufferToByte(offset)
        _dest_addr_npi = buf.SmppBufferToByte(offset)
        _dest_addr = buf.SmppBufferToCString(offset)
        _error_status = CType(buf.SmppBufferToInt(offset), CommandStatus)

    End Sub

    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As UnsuccessDestinationAddress
        Dim start_offset As Integer = offset

        Dim res As New UnsuccessDestinationAddress()
        Try
            res.ReadFromBuffer(buf, offset)
        Catch
            ' offset may already have moved when the read fails, so callers cannot resume at the
            ' original position.
            res = Nothing
        End Try

        Return res
    End Function

End Class
