''' <summary>
''' Message text plus user data headers. In the byte form, the first byte of the header block
''' gives the total header length.
''' </summary>
Public Class UserData

    '    <summary>
    '    <para>Initialize a new instance of the <seealso cref="FENDANIX.SMS.UserData" qualify="true"/> class.</para>
    '    </summary>
    Public Sub New()
        _headers = New UserDataHeaderCollection()
    End Sub

    '    <param name="pdu">data buffer</param>
    '    <param name="udhi">param udhi</param>
    '    <returns>UserData instance</returns>
    Friend Shared Function Parse(ByVal pdu As Byte(), ByVal udhi As Boolean) As UserData
        ' Null data gives Nothing, not an empty UserData.
        If pdu Is Nothing Then
            Return Nothing
        End If

        Dim ud As New UserData()
        ' fill SMS object with data from PDU.
        ud.ParseBytes(pdu, udhi)
        Return ud
    End Function

    Private Sub ParseBytes(ByVal pdu As Byte(), ByVal udhi As Boolean)
        ' short message
        Dim buf As New SmppBuffer(pdu)
        Dim offset As Integer = 0
        ' Layout: one length byte, then entries of type, length and data, each taking its data
        ' length plus 2 bytes.
        If udhi Then
            ' UDH header present
            Dim udhLength As Byte = buf.SmppBufferToByte(offset)
            Dim headerstart As Integer = offset
            Dim total As Integer = 0
            While offset < headerstart + udhLength
                Dim headerType As Byte = buf.SmppBufferToByte(offset)
                Dim headerLength As Byte = buf.SmppBufferToByte(offset)
                total += (headerLength + 2)
                ' For example, a header length of 5 with one entry claiming 4 data bytes needs
                ' 6, so the header is treated as corrupt. Offset returns to 0 and the whole
                ' PDU, header bytes included, becomes the text.
                If total > udhLength Then
                    ' user data header corrupted
                    offset = 0
                    Headers.Clear()
                    Exit While
                End If
                Dim headerData As Byte() = buf.SmppBufferToByteArray(offset, headerLength)
                Headers.Add(New UserDataHeader(headerType, headerLength, headerData))
            End While

        End If
        ' When nothing remains after the header, ShortMessage keeps its previous value.
        If buf.Length - offset > 0 Then
            ShortMessage = New Byte(buf.Length - offset - 1) {}
            Array.Copy(buf.Buffer, offset, ShortMessage, 0, (buf.Length - offset))
        End If
    End Sub

    Public Property ShortMessage() As Byte()
        Get
            Return _short_message
        End Get
        Set(ByVal value As Byte())
            _short_message = value
        End Set
    End Property

    Public Property Headers() As UserDataHeaderCollection
        Get
            Return _headers
        End Get
        Set(ByVal value As UserDataHeaderCollection)
            _headers = value
        End Set
    End Property

    ''' <summary>
    ''' Convert SMS TPDU object to SmppBuffer (PDU) from SMSC to ESME type
    ''' </summary>
    Public Shared Widening Operator CType(ByVal d As UserData) As Byte()
        ' total length of UDH
        Dim udhBuf As New SmppBuffer()
        For Each udh As UserDataHeader In d.Headers
            ' type
            ' length
            ' data
            udhBuf += SmppBuffer.BytesToSmppBuffer(CType(udh, Byte()))
        Next
        ' A header length byte is always written, 0 when there are no headers. For example, no
        ' headers and 3 text bytes give 4 bytes.
        Dim buf As SmppBuffer = SmppBuffer.ByteToSmppBuffer(Convert.ToByte(udhBuf.Length)) + udhBuf + SmppBuffer.BytesToSmppBuffer(d.ShortMessage)
        Return buf.Buffer
    End Operator

    ''' <summary>
    ''' Convert SMS TPDU (PDU) from SMSC to SMS type
    ''' </summary>
    ''' <returns>SMS</returns>
    Public Shared Widening Operator CType(ByVal bytes As Byte()) As UserData
        ' fill SMS object with data from PDU.
        Dim res As New UserData()
        ' Parsed with udhi True, so the leading header length byte and headers are read first.
        res.ParseBytes(bytes, True)
        Return res
    End Operator

    ''' <summary>
    ''' Concats two TPDU instances to single object
    ''' </summary>
    Public Shared Operator +(ByVal x As UserData, ByVal y As UserData) As UserData
        ' A null side returns the other instance itself, not a copy.
        If x Is Nothing Then
            Return y
        End If
        If y Is Nothing Then
            Return x
        End If

        ' Headers of x come before those of y, and so does the text; 3 and 4 text bytes give
        ' 7. The result always has a ShortMessage array, empty when both were null.
        Dim res As New UserData()

        ' udh
        For Each udh As UserDataHeader In x.Headers
            res.Headers.Add(udh)
        Next

        For Each udh As UserDataHeader In y.Headers
            res.Headers.Add(udh)
        Next

        ' text
        Dim totalLen As Integer = 0
        If Not x.ShortMessage Is Nothing Then
            totalLen += x.ShortMessage.Length
        End If

        If Not y.ShortMessage Is Nothing Then
            totalLen += y.ShortMessage.Length
        End If
        res.ShortMessage = New Byte(totalLen - 1) {}

        Dim offset As Integer = 0
        If Not x.ShortMessage Is Nothing Then
            Array.Copy(x.ShortMessage, 0, res.ShortMessage, offset, x.ShortMessage.Length)
            offset = x.ShortMessage.Length
        End If

        If Not y.ShortMessage Is Nothing Then
            Array.Copy(y.ShortMessage, 0, res.ShortMessage, offset, y.ShortMessage.Length)
            offset = y.ShortMessage.Length
        End If
        Return res
    End Operator


    Friend Function ToSmppBuffer() As SmppBuffer
        Dim buf As New SmppBuffer()
        If Me._headers.Count > 0 Then
            buf += _headers.ToSmppBuffer()

        End If
        ' An empty message adds nothing; the header bytes come from the header collection.
        If _short_message IsNot Nothing AndAlso _short_message.Length > 0 Then
            buf += SmppBuffer.BytesToSmppBuffer(_short_message)
        End If
        Return buf
    End Function

    Private _short_message As Byte()
    Private _headers As UserDataHeaderCollection

End Class
