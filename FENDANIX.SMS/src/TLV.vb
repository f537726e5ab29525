' Represents one SMPP optional parameter as tag, length and value, and reads or writes it as a
' 2-byte tag, a 2-byte length and the value bytes. Length is stored as given by the public
' constructors and is not checked against Value.
Imports Microsoft.VisualBasic
Imports System
Public Class TLV

    Public Property Tag() As UInt16

    Public Property Length() As UInt16

    Public Property Value() As Byte()
        Get
            Return val
        End Get
        Set(ByVal value As Byte())
            val = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Friend Sub New(ByVal buf As SmppBuffer, ByRef offset As Integer)
        Tag = buf.SmppBufferToShort(offset)
        Length = buf.SmppBufferToShort(offset)
        ' The value length comes from the Length just read, so offset ends right after this TLV,
        ' ready for the next one.
        val = buf.SmppBufferToByteArray(offset, Length)
    End Sub

    Public Sub New(ByVal tag As UInt16, ByVal length As UInt16, ByVal val As Byte())
        Me.Tag = tag
        Me.Length = length
        Me.val = val
    End Sub

    Public Sub New(ByVal tag As OptionalTags, ByVal length As UInt16, ByVal val As Byte())
        Me.Tag = Convert.ToUInt16(tag)
        Me.Length = length
        Me.val = val
    End Sub

    Public ReadOnly Property TagValue() As OptionalTags
        Get
            Return CType(Tag, OptionalTags)
        End Get
    End Property

    Friend Function ToSmppBuffer() As SmppBuffer
        Dim buff As SmppBuffer = _
                    SmppBuffer.ShortToSmppBuffer(Tag) + _
                    SmppBuffer.ShortToSmppBuffer(Length) + _
                    SmppBuffer.BytesToSmppBuffer(val)

        Return buff
    End Function

    Private val() As Byte

End Class
