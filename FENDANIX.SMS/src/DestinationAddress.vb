Imports FENDANIX.SMS
''' <summary>
''' Represents a destination address or the address of a distribution list.
''' </summary>
Public Class DestinationAddress
    ''' <summary>
    ''' A new address counts as an SME address until DestType is set.
    ''' </summary>
    Private _dest_flag As DestinationAddressType = DestinationAddressType.SMEAddress
    Private _dest_addr_ton As Byte
    Private _dest_addr_npi As Byte
    Private _dest_addr As String

    ''' <summary>
    ''' Indicates if the address is a distribution list name or an address of an SME.
    ''' </summary>
    ''' <returns>DestinationAddressType.DistributionListName or DestinationAddressType.SMEAddress</returns>
    Public Property DestType() As DestinationAddressType
        Get
            Return _dest_flag
        End Get
        Set(ByVal Value As DestinationAddressType)
            _dest_flag = Value
        End Set
    End Property

    ''' <summary>
    ''' Type of Numbering of the address
    ''' </summary>
    ''' <returns>Byte</returns>
    Public Property Ton() As Byte
        Get
            Return Me._dest_addr_ton
        End Get
        Set(ByVal Value As Byte)
            ' Value is already a Byte, so the conversion changes nothing.
            Me._dest_addr_ton = Convert.ToByte(Value)
        End Set
    End Property

    ''' <summary>
    ''' Numbering Plan Indicator
    ''' </summary>
    ''' <returns>Byte</returns>
    Public Property Npi() As Byte
        Get
            Return Me._dest_addr_npi
        End Get
        Set(ByVal Value As Byte)
            Me._dest_addr_npi = Convert.ToByte(Value)
        End Set
    End Property

    ''' <summary>
    ''' An address valid for the SMSC, or a distribution list name
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks>This can be either a network address or a distribution list name</remarks>
    Public Property Address() As String
        Get
            Return Me._dest_addr
        End Get
        Set(ByVal Value As String)
            Dim maxLength As Integer
            Dim parameter As String = Value
            ' The limit is 20 characters. A Nothing value throws when Length is read, and the
            ' error names DestAddr.
            maxLength = 20
            If (parameter.Length > maxLength) Then
                Throw New ArgumentOutOfRangeException("DestAddr", "Length too long. Shouldn't be more than " & maxLength & " symbols.")
            Else
                Me._dest_addr = parameter
            End If
        End Set
    End Property

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim buf As SmppBuffer
        ' For an SME address the wire order is flag, TON, NPI, then the address as a null-terminated
        ' string; a distribution list name has only the flag and the name. ReadFromBuffer reads in the same order.
        If Me._dest_flag = DestinationAddressType.DistributionListName Then
            buf = SmppBuffer.ByteToSmppBuffer(CByte(Me._dest_flag)) + SmppBuffer.CStringToSmppBuffer(Me._dest_addr)
        Else
            buf = SmppBuffer.ByteToSmppBuffer(CByte(Me._dest_flag)) + SmppBuffer.ByteToSmppBuffer(Me._dest_addr_ton) + SmppBuffer.ByteToSmppBuffer(Me._dest_addr_npi) + SmppBuffer.CStringToSmppBuffer(Me._dest_addr)
        End If
        Return buf
    End Function

    Friend Sub ReadFromBuffer(ByVal buf As SmppBuffer, ByRef offset As Integer)
        ' The flag byte is cast without a range check, so any value is accepted.
        Me._dest_flag = CType(buf.SmppBufferToByte(offset), DestinationAddressType)
        If Me._dest_flag <> DestinationAddressType.DistributionListName Then
            Me._dest_addr_ton = buf.SmppBufferToByte(offset)
            Me._dest_addr_npi = buf.SmppBufferToByte(offset)
        End If
        Me._dest_addr = buf.SmppBufferToCString(offset)
    End Sub

    ''' <summary>
    ''' Any read failure returns Nothing, and offset may already have moved.
    ''' </summary>
    Friend Shared Function Parse(ByVal buf As SmppBuffer, ByRef offset As Integer) As DestinationAddress
        Dim offset_start As Integer = offset
        Dim address As New DestinationAddress
        Try
            address.ReadFromBuffer(buf, offset)
        Catch
            address = Nothing
        End Try
        Return address
    End Function

End Class
