' Keeps an ordered list of TLV objects for a PDU, with lookup by position or by tag, and with
' helpers that encode common optional parameters before adding them. The PDU classes iterate it in
' order when writing, so insertion order is wire order.
Imports System.Collections
Imports System

Public Class TLVCollection
    Inherits CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ' Beginning of Collection Definition

    Public Default Property Item(ByVal Index As Integer) As TLV
        Get
            Return DirectCast(Me.List(Index), TLV)
        End Get
        Set(ByVal Value As TLV)
            Me.List(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first TLV whose tag matches, or Nothing. An Integer argument selects the index
    ''' overload, so a tag has to be passed as UInt16 or OptionalTags.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal tag As UInt16) As TLV
        Get
            Dim i As Integer = 0
            While i < Me.List.Count
                Dim pduTlv As TLV = DirectCast(Me.List(i), TLV)
                If pduTlv.Tag = tag Then
                    Return pduTlv
                End If
                ' Only the increment of i matters here; the Math.Max result is discarded.
                Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
            End While
            Return Nothing
        End Get
    End Property

    Public Default ReadOnly Property Item(ByVal tag As OptionalTags) As TLV
        Get
            Return Me(Convert.ToUInt16(tag))
        End Get
    End Property

    ' special additors - some fields require additional special calculations and checks for data before adding
    Public Function AddSARReferenceNumber(ByVal val As UInt16) As Integer
        ' The reference number is encoded in 2 bytes, so the TLV length is 2.
        Dim buf As SmppBuffer = SmppBuffer.ShortToSmppBuffer(val)
        Return Add(New TLV(OptionalTags.SarReferenceNumber, Convert.ToUInt16(buf.Length), buf.Buffer))
    End Function

    Public Function AddSARSequenceNumber(ByVal val As Byte) As Integer
        Dim buf As SmppBuffer = SmppBuffer.ByteToSmppBuffer(val)
        Return Add(New TLV(OptionalTags.SarSequenceNumber, Convert.ToUInt16(buf.Length), buf.Buffer))
    End Function

    Public Function AddSARTotalSegments(ByVal val As Byte) As Integer
        Dim buf As SmppBuffer = SmppBuffer.ByteToSmppBuffer(val)
        Return Add(New TLV(OptionalTags.SarTotalSegments, Convert.ToUInt16(buf.Length), buf.Buffer))
    End Function

    Public Function AddMoreMessagesToSend(ByVal val As Boolean) As Integer
        Dim pduVal As Byte = 0
        If val Then
            pduVal = 1
        End If
        Dim buf As SmppBuffer = SmppBuffer.ByteToSmppBuffer(pduVal)
        ' The flag is encoded in one byte, 1 for True and 0 for False.
        Return Add(New TLV(OptionalTags.MoreMessagesToSend, Convert.ToUInt16(buf.Length), buf.Buffer))
    End Function

    Public Function AddMessagePayload(ByVal data As Byte()) As Integer
        Dim buf As SmppBuffer = SmppBuffer.BytesToSmppBuffer(data)
        ' Convert.ToUInt16 throws OverflowException for data longer than 65535 bytes, the most the
        ' 2-byte length field can hold.
        Return Add(New TLV(OptionalTags.MessagePayload, Convert.ToUInt16(buf.Length), buf.Buffer))
    End Function

    ' generic additors - simply make a pdu of given data
    Public Function Add(ByVal tag As OptionalTags, ByVal val As Byte()) As Integer
        ' The TLV length is taken from val.Length.
        Return Add(New TLV(tag, Convert.ToUInt16(val.Length), val))
    End Function

    Public Function Add(ByVal value As TLV) As Integer
        Return (Me.List.Add(value))
    End Function

    Public Function IndexOf(ByVal value As TLV) As Integer
        Return (Me.List.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As TLV)
        Me.List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As TLV)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As TLV) As Boolean
        ' If value is not of type TLV, this will return false.
        Return (Me.List.Contains(value))
    End Function

    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As [Object])
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As [Object])
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As [Object], ByVal newValue As [Object])
    End Sub

    Protected Overrides Sub OnValidate(ByVal value As [Object])
        ' Requires the exact TLV type, so an instance of a class derived from TLV is rejected with
        ' ArgumentException.
        If Not value.[GetType]().Equals(GetType(TLV)) Then
            Throw New ArgumentException("value must be of type " + (GetType(TLV)).ToString() + " instead of " + value.[GetType]().ToString(), "value")
        End If
    End Sub
    ' End of Collection Definition

End Class
