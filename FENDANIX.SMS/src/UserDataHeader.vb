''' <summary>
''' One information element of the user data header: identifier, length and data. In the byte
''' form the three follow each other, e.g. 00 03 2A 02 01 for part 1 of 2 with reference 42.
''' </summary>
Public Class UserDataHeader

    Private _iei As InformationElementIdentifiers
    Private _length As Byte
    Private _data As Byte()

    ''' <summary>
    ''' The length is kept as given, not taken from data.
    ''' </summary>
    Public Sub New(ByVal iei As InformationElementIdentifiers, ByVal length As Byte, ByVal data As Byte())
        _iei = iei
        _length = length
        _data = data
    End Sub

    Public ReadOnly Property IEI() As InformationElementIdentifiers
        Get
            Return _iei
        End Get
    End Property

    Public ReadOnly Property Data() As Byte()
        Get
            Return _data
        End Get
    End Property

    Friend Function ToSmppBuffer() As SmppBuffer
        Return SmppBuffer.ByteToSmppBuffer(_iei) + SmppBuffer.ByteToSmppBuffer(_length) + SmppBuffer.BytesToSmppBuffer(_data)
    End Function

    Public Shared Widening Operator CType(ByVal udh As UserDataHeader) As Byte()
        Return udh.ToSmppBuffer().Buffer
    End Operator

End Class
