' Builds and parses big-endian binary messages as byte arrays, plus conversions between 8-bit and
' 7-bit packed character data. Encoders are shared functions that each return a small SmppBuffer,
' and the + operator concatenates them into a full message. Decoders are instance methods that
' read the wrapped array at a ByRef offset and advance it past what they consumed, so one offset
' variable can be threaded through consecutive calls to walk a message field by field. Integer
' fields are byte-swapped on little-endian hosts so the wire order is always most significant byte
' first.
#Region "Option and Imports"

Option Explicit On
Option Strict On
Option Compare Binary

#End Region

Friend Class SmppBuffer

#Region "Variables"

    ''' <summary>
    ''' Wrapped byte array; may be Nothing, which Length reports as 0 and the + operator treats as
    ''' empty.
    ''' </summary>
    Private _buf As Byte()

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Length reads 0 here because _buf is still Nothing, so ReDim with upper bound -1 yields an
    ''' empty array rather than Nothing.
    ''' </summary>
    Public Sub New()
        ReDim _buf(Length - 1)
    End Sub

    ''' <summary>
    ''' Keeps the caller's array reference without copying, so later changes to either side are seen
    ''' by both.
    ''' </summary>
    Public Sub New(ByVal Buf As Byte())
        _buf = Buf
    End Sub

    ''' <summary>
    ''' Copies only the first lenght bytes of Buf into a fresh array; Buf must hold at least that
    ''' many or Array.Copy throws.
    ''' </summary>
    Public Sub New(ByVal Buf As Byte(), ByVal lenght As Integer)
        ReDim _buf(lenght - 1)
        Array.Copy(Buf, _buf, lenght)
    End Sub

    Public Sub New(ByVal Length As Integer)
        ReDim _buf(Length - 1)
    End Sub

#End Region

#Region "Properties"

    Friend Property Buffer() As Byte()
        Set(ByVal Value As Byte())
            _buf = Value
        End Set

        Get
            Return _buf
        End Get
    End Property

    Friend ReadOnly Property Length() As Integer
        Get
            If _buf Is Nothing Then
                Return 0
            Else
                Return _buf.Length
            End If
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' BitConverter returns host byte order; on little-endian hosts bytes 0/3 and 1/2 are swapped,
    ''' e.g. 1 becomes 00 00 00 01.
    ''' </summary>
    Friend Shared Function UIntToSmppBuffer(ByVal L As UInteger) As SmppBuffer
        Dim B As Byte()
        Dim t As Byte

        B = BitConverter.GetBytes(L)
        If BitConverter.IsLittleEndian Then
            t = B(0)
            B(0) = B(3)
            B(3) = t
            t = B(1)
            B(1) = B(2)
            B(2) = t
        End If
        UIntToSmppBuffer = New SmppBuffer(B)
    End Function

    ''' <summary>
    ''' Same swap as UIntToSmppBuffer but for a signed value, so -1 becomes FF FF FF FF.
    ''' </summary>
    Friend Shared Function IntToSmppBuffer(ByVal v As Integer) As SmppBuffer
        Dim B As Byte()
        Dim t As Byte

        B = BitConverter.GetBytes(v)
        If BitConverter.IsLittleEndian Then
            t = B(0)
            B(0) = B(3)
            B(3) = t
            t = B(1)
            B(1) = B(2)
            B(2) = t
        End If
        IntToSmppBuffer = New SmppBuffer(B)
    End Function

    ''' <summary>
    ''' Reads four big-endian bytes starting at offset and advances offset by 4, e.g. bytes 00 00 01
    ''' 02 give 258. Throws if fewer than four bytes remain.
    ''' </summary>
    Friend Function SmppBufferToInt(ByRef offset As Integer) As UInteger
        Dim B As Byte() = New Byte(3) {}
        If BitConverter.IsLittleEndian Then
            B(0) = _buf(3 + offset)
            B(1) = _buf(2 + offset)
            B(2) = _buf(1 + offset)
            B(3) = _buf(0 + offset)
        Else
            B(0) = _buf(0 + offset)
            B(1) = _buf(1 + offset)
            B(2) = _buf(2 + offset)
            B(3) = _buf(3 + offset)
        End If
        offset += 4
        Return BitConverter.ToUInt32(B, 0)
    End Function

    ''' <summary>
    ''' Two-byte big-endian form, e.g. 258 becomes 01 02.
    ''' </summary>
    Friend Shared Function ShortToSmppBuffer(ByVal Sh As UShort) As SmppBuffer
        Dim B As Byte()
        Dim t As Byte

        B = BitConverter.GetBytes(Sh)
        If BitConverter.IsLittleEndian Then
            t = B(0)
            B(0) = B(1)
            B(1) = t
        End If
        ShortToSmppBuffer = New SmppBuffer(B)
    End Function

    ''' <summary>
    ''' Reads two big-endian bytes at offset and advances it by 2.
    ''' </summary>
    Friend Function SmppBufferToShort(ByRef offset As Integer) As UShort
        Dim B As Byte() = New Byte(1) {}
        If BitConverter.IsLittleEndian Then
            B(1) = _buf(0 + offset)
            B(0) = _buf(1 + offset)
        Else
            B(0) = _buf(0 + offset)
            B(1) = _buf(1 + offset)
        End If
        offset += 2
        Return BitConverter.ToUInt16(B, 0)
    End Function

    ''' <summary>
    ''' Same decoding as SmppBufferToShort but on any array, and with no cursor to advance.
    ''' </summary>
    Friend Shared Function BytesToShort(ByVal buf As Byte(), ByVal startIndex As Integer) As UShort
        Dim B As Byte() = New Byte(1) {}
        If BitConverter.IsLittleEndian Then
            B(1) = buf(0 + startIndex)
            B(0) = buf(1 + startIndex)
        Else
            B(0) = buf(0 + startIndex)
            B(1) = buf(1 + startIndex)
        End If
        Return BitConverter.ToUInt16(B, 0)
    End Function

    Friend Shared Function ByteToSmppBuffer(ByVal byt As Byte) As SmppBuffer
        Dim B As Byte()

        ReDim B(0)
        B(0) = byt

        Return New SmppBuffer(B)
    End Function

    Friend Shared Function BytesToSmppBuffer(ByVal bytes As Byte()) As SmppBuffer
        Return New SmppBuffer(bytes)
    End Function

    Friend Shared Function BytesToSmppBuffer(ByVal bytes As Byte(), ByVal lenght As Integer) As SmppBuffer
        Return New SmppBuffer(bytes, lenght)
    End Function

    ''' <summary>
    ''' Reads one byte and moves the cursor past it.
    ''' </summary>
    Friend Function SmppBufferToByte(ByRef offset As Integer) As Byte
        Dim byt As Byte

        byt = _buf(offset)
        offset += 1
        Return byt
    End Function

    ''' <summary>
    ''' Copies len bytes one by one, advancing offset with each, so the cursor ends just past the
    ''' copied block.
    ''' </summary>
    Friend Function SmppBufferToByteArray(ByRef offset As Integer, ByVal len As UShort) As Byte()
        Dim i As Integer
        Dim B As Byte()

        ReDim B(len - 1)
        For i = 0 To len - 1
            B(i) = _buf(offset)
            offset += 1
        Next

        Return B
    End Function

    ''' <summary>
    ''' Appends a NUL terminator before ASCII encoding, so "AB" gives 41 42 00 and Nothing gives a
    ''' single 00.
    ''' </summary>
    Friend Shared Function CStringToSmppBuffer(ByVal S As String) As SmppBuffer
        Dim B As Byte()

        If S Is Nothing Then S = String.Empty
        S += Convert.ToChar(0)
        B = System.Text.Encoding.ASCII.GetBytes(S)

        Return New SmppBuffer(B)
    End Function

    ''' <summary>
    ''' Scans forward to the NUL terminator and decodes the bytes before it as ASCII; the offset
    ''' always ends one past the terminator. If the scan runs off the end of the array, the
    ''' exception is caught and "" is returned with the offset left one beyond the array length.
    ''' </summary>
    Friend Function SmppBufferToCString(ByRef offset As Integer) As String
        Dim start As Integer

        start = offset
        Try
            While Me._buf(offset) <> 0
                offset += 1
            End While

            If (offset > start) Then
                Dim s As String = System.Text.Encoding.ASCII.GetString(Me._buf, start, offset - start)
                offset += 1
                Return s
            Else
                offset += 1
                Return ""
            End If

        Catch ex As Exception
            offset += 1
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The offset is passed by reference, so whatever the TLV constructor advances it by carries
    ''' back to the caller.
    ''' </summary>
    Friend Function SmppBufferToTLV(ByRef offset As Integer) As TLV
        Return New TLV(Me, offset)
    End Function

    ''' <summary>
    ''' Produces exactly len bytes for a string shorter than len: the loop adds len-1-s.Length NULs
    ''' and one more follows, e.g. "AB" with len 5 gives 41 42 00 00 00. A null or empty string
    ''' gives a single 00 regardless of len, and a string of len characters or more throws.
    ''' </summary>
    Friend Shared Function FStringToSmppBuffer(ByVal s As String, ByVal len As Integer) As SmppBuffer
        Dim B As Byte()
        Dim c As Char
        Dim i As Integer

        If (len <= 0) Then Throw (New ArgumentOutOfRangeException("Len", "Must to be greater than zero"))

        If ((s Is Nothing) OrElse (s.Length = 0)) Then
            s = String.Empty + Convert.ToChar(0)
        ElseIf (s.Length < len) Then
            For i = s.Length To len - 2
                s += Convert.ToChar(0)
            Next
            s += Convert.ToChar(0)

        Else
            Throw (New ArgumentOutOfRangeException("S", "Too long"))
        End If

        B = System.Text.Encoding.ASCII.GetBytes(s)

        Return New SmppBuffer(B)
    End Function

    ''' <summary>
    ''' Decodes len bytes at offset: codepage byte 8 uses big-endian UTF-16, 4 uses code page 1251,
    ''' anything else ASCII. On success offset advances by len; if len is 0 or less, it returns ""
    ''' without moving. On any exception the offset moves by only 1.
    ''' </summary>
    Friend Function SmppBufferToFString(ByVal len As Integer, ByVal bCodepage As Byte, ByRef offset As Integer) As String
        Try
            If len > 0 Then
                Dim s As String = ""

                If (bCodepage = 8) Then
                    s = System.Text.Encoding.BigEndianUnicode.GetString(Me._buf, offset, len)
                ElseIf (bCodepage = 4) Then
                    Dim enc As Text.Encoding
                    enc = Text.Encoding.GetEncoding(1251)
                    s = enc.GetString(Me._buf, offset, len)
                Else
                    s = System.Text.Encoding.ASCII.GetString(Me._buf, offset, len)
                End If

                offset += len
                Return s
            Else
                Return ""
            End If
        Catch ex As Exception
            offset += 1
            Return ""
        End Try
    End Function

#End Region

#Region "Overloads"

    ''' <summary>
    ''' The result is sized to the sum of both lengths, with x's bytes first and y's placed starting
    ''' at x.Length, so encoded fields can be chained with + in wire order.
    ''' </summary>
    Public Shared Operator +(ByVal x As SmppBuffer, ByVal y As SmppBuffer) As SmppBuffer
        Dim SB As SmppBuffer

        SB = New SmppBuffer(x.Length + y.Length)
        If (Not x._buf Is Nothing) Then
            x._buf.CopyTo(SB._buf, 0)
        End If
        If (Not y._buf Is Nothing) Then
            y._buf.CopyTo(SB._buf, x.Length)
        End If

        Return SB
    End Operator

#End Region

#Region "Encoding"

    ''' <summary>
    ''' Each input byte contributes its low 7 bits, shifted left by 7-Shift and ORed with bits
    ''' carried from the previous byte. Its remaining high bits are carried forward. Shift falls
    ''' from 7 to 1, and when it reaches 1 the carried bits form an extra output byte, so every 7
    ''' input bytes yield 8 output bytes.
    ''' </summary>
    Friend Shared Function GSM_UnpackEightBitsToSeven(ByVal inBuf As Byte(), ByVal length As Integer) As Byte()
        Dim Shift As Integer
        Dim i As Integer
        Dim outBuf As Byte()
        Dim pos As Integer
        Dim temp As Byte


        temp = 0
        Shift = 7
        i = 0
        pos = 0
        ' Output size is length*8\7 with integer division, e.g. 7 input bytes give 8 output slots.
        ReDim outBuf(((length * 8) \ 7) - 1)
        While (i < length)
            outBuf(pos) = Convert.ToByte(CByte(CByte(((inBuf(i) And 127) << (CInt(7 - Shift) And 7)) And &HFF) Or CInt(temp)))
            temp = Convert.ToByte(CByte(inBuf(i) >> (CInt(Shift) And 7)))
            If i <> 0 OrElse Shift = 7 Then pos += 1
            i += 1
            If Shift = 1 Then
                outBuf(pos) = temp
                pos += 1
                Shift = 7
                temp = 0
            Else
                Shift -= 1

            End If
        End While

        Return outBuf

    End Function

    ''' <summary>
    ''' The first output is byte 0 shifted right by one. Each later byte is split by a mask of its
    ''' low Shift bits, which are shifted left by 7-Shift and ORed with the high bits carried from
    ''' the previous byte. When Shift reaches 0, the carry is written as its own byte. Any
    ''' exception, such as an out-of-range index, returns "".
    ''' </summary>
    Friend Shared Function SeptetToOctet(ByVal _buf As Byte()) As String
        Dim outIndex As Integer
        Dim i As Integer
        Dim outputBuffer As Byte()
        Dim Shift As Byte
        Dim temp As Byte
        Dim outIndexAdd As Integer

        outIndex = 0
        i = 0
        Shift = 7
        temp = 0
        outIndexAdd = 0


        Try
            ' Floating division then CInt rounding: 7 bytes give upper bound 7 (8 slots), and 1
            ' byte gives 0.14, rounded to 0 (one slot).
            ReDim outputBuffer(CInt(((_buf.Length * 8 / 7) - 1)))

            'first char
            outputBuffer(outIndex) = Convert.ToByte(CByte(_buf(outIndexAdd + i) >> 1))
            outIndex += 1
            i += 1
            While (i < _buf.Length)
                Dim mask As Integer
                mask = (1 << Shift) - 1
                Dim inverted_mask As Integer
                inverted_mask = &HFF Xor mask
                Dim currentChar As Byte
                currentChar = Convert.ToByte(_buf(outIndexAdd + i) And mask)
                currentChar = Convert.ToByte(CByte(CByte(currentChar << (CInt(7 - Shift) And 7)) Or CInt(temp)))
                temp = Convert.ToByte(_buf(outIndexAdd + i) And inverted_mask)
                i += 1
                temp = Convert.ToByte(CByte(temp >> (CInt(Shift) And 7)))

                Shift -= Convert.ToByte(1)
                outputBuffer(outIndex) = currentChar
                outIndex += 1
                If (Shift = 0) Then
                    outputBuffer(outIndex) = temp
                    outIndex += 1
                    Shift = 7
                    temp = 0
                End If
            End While

            outIndexAdd += i
            Return Text.Encoding.ASCII.GetString(outputBuffer)
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same unpacking as the shared overload, but it reads length bytes of this buffer from offset.
    ''' The offset advances by length only on success. A length under 1, or any exception, returns
    ''' "" and leaves offset unchanged.
    ''' </summary>
    Friend Function SeptetToOctet(ByVal length As Integer, ByRef offset As Integer) As String
        Dim outIndex As Integer
        Dim i As Integer
        Dim outputBuffer As Byte()
        Dim Shift As Byte
        Dim temp As Byte

        outIndex = 0
        i = 0
        Shift = 7
        temp = 0


        If (length < 1) Then Return ""


        Try

            ReDim outputBuffer(CInt(((length * 8 / 7) - 1)))

            'first char
            outputBuffer(outIndex) = Convert.ToByte(CByte(Me._buf(offset + i) >> 1))
            outIndex += 1
            i += 1
            While (i < length)
                Dim mask As Integer
                mask = (1 << Shift) - 1
                Dim inverted_mask As Integer
                inverted_mask = &HFF Xor mask
                Dim currentChar As Byte
                currentChar = Convert.ToByte(Me._buf(offset + i) And mask)
                currentChar = Convert.ToByte(CByte(CByte(currentChar << (CInt(7 - Shift) And 7)) Or CInt(temp)))
                temp = Convert.ToByte(Me._buf(offset + i) And inverted_mask)
                i += 1
                temp = Convert.ToByte(CByte(temp >> (CInt(Shift) And 7)))

                Shift -= Convert.ToByte(1)
                outputBuffer(outIndex) = currentChar
                outIndex += 1
                If (Shift = 0) Then
                    outputBuffer(outIndex) = temp
                    outIndex += 1
                    Shift = 7
                    temp = 0
                End If
            End While

            offset += i
            Return Text.Encoding.ASCII.GetString(outputBuffer)
        Catch
            Return ""
        End Try


    End Function

#End Region

End Class
