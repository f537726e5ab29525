Imports System.Text
Imports System.Collections.Generic

Namespace Encodings
    ''' <summary>Represents an Encoding class, which returns information on the various character set encodings</summary>
    ''' <remarks>This encoding not only supports the normal ASCII encoding, but also the GSM 7 bit encoding
    ''' that is part of the SMS setup. This encoding has a number of exceptional characters, which are not exactly
    ''' 7-bit ASCII, but something very similar, with a number of additional escape characters. Like ASCII, it
    ''' uses a single byte for each character. </remarks>
    Public Class GSMEncoding
        Inherits Encoding

        ''' <summary>
        ''' The position in this array is the 7-bit GSM code, with 128 entries for codes 0 to 127.
        ''' Reordering the entries changes every encoded byte. Code 27 is the escape, ESC_BYTE.
        ''' </summary>
        Private IsoGsmMap() As Char = New Char() {ChrW(64), ChrW(163), ChrW(36), ChrW(165), ChrW(232), _
            ChrW(233), ChrW(249), ChrW(236), ChrW(242), ChrW(199), _
            System.Convert.ToChar(10), ChrW(216), ChrW(248), System.Convert.ToChar(13), ChrW(197), _
            ChrW(229), ChrW(916), ChrW(95), ChrW(934), ChrW(915), _
            ChrW(923), ChrW(937), ChrW(928), ChrW(936), ChrW(931), _
            ChrW(920), ChrW(926), ChrW(27), ChrW(198), ChrW(230), _
            ChrW(223), ChrW(201), ChrW(32), ChrW(33), ChrW(34), _
            ChrW(35), ChrW(164), ChrW(37), ChrW(38), ChrW(39), _
            ChrW(40), ChrW(41), ChrW(42), ChrW(43), ChrW(44), _
            ChrW(45), ChrW(46), ChrW(47), ChrW(48), ChrW(49), _
            ChrW(50), ChrW(51), ChrW(52), ChrW(53), ChrW(54), _
            ChrW(55), ChrW(56), ChrW(57), ChrW(58), ChrW(59), _
            ChrW(60), ChrW(61), ChrW(62), ChrW(63), ChrW(161), _
            ChrW(65), ChrW(66), ChrW(67), ChrW(68), ChrW(69), _
            ChrW(70), ChrW(71), ChrW(72), ChrW(73), ChrW(74), _
            ChrW(75), ChrW(76), ChrW(77), ChrW(78), ChrW(79), _
            ChrW(80), ChrW(81), ChrW(82), ChrW(83), ChrW(84), _
            ChrW(85), ChrW(86), ChrW(87), ChrW(88), ChrW(89), _
            ChrW(90), ChrW(196), ChrW(214), ChrW(209), ChrW(220), _
            ChrW(167), ChrW(191), ChrW(97), ChrW(98), ChrW(99), _
            ChrW(100), ChrW(101), ChrW(102), ChrW(103), ChrW(104), _
            ChrW(105), ChrW(106), ChrW(107), ChrW(108), ChrW(109), _
            ChrW(110), ChrW(111), ChrW(112), ChrW(113), ChrW(114), _
            ChrW(115), ChrW(116), ChrW(117), ChrW(118), ChrW(119), _
            ChrW(120), ChrW(121), ChrW(122), ChrW(228), ChrW(246), _
            ChrW(241), ChrW(252), ChrW(224)}
        ''' <summary>
        ''' This is the escape prefix; the byte after it is looked up in ExtIsoGsmMap.
        ''' </summary>
        Private ESC_BYTE As Byte = 27
        ''' <summary>
        ''' The keys are the byte that follows the escape, and the values are the matching Unicode
        ''' characters.
        ''' </summary>
        Private ExtIsoGsmMap As Dictionary(Of Int16, Char)

        ''' <summary>Returns the number of encoded bytes required</summary>
        ''' <param name="chars">The data that requires encoding</param>
        ''' <param name="index">An index that specifies from which point in the data to encode from</param>
        ''' <param name="count">The number of characters to encode</param>
        ''' <returns>The number of bytes required to encode the data</returns>
        Public Overrides Function GetByteCount(ByVal chars() As Char, ByVal index As Integer, _
                ByVal count As Integer) As Integer
            ValidateParameters(chars, index, count, "GetByteCount")
            Dim requiredBytes As Integer = 0
            Dim iCharIn As Integer = index
            While iCharIn < index + count
                Dim i As Char = chars(iCharIn)
                Dim gsmChar As Int16 = GetGsmChar(i)
                ' A character in the extension table needs two bytes, escape plus code. Every
                ' other character needs one, including those that fall back to the code page. For
                ' example, "a{" needs 3 bytes.
                If gsmChar = -1 Then
                    gsmChar = GetExtGsmChar(i)
                    If gsmChar <> -1 Then
                        Math.Max(System.Threading.Interlocked.Increment(requiredBytes), requiredBytes - 1)
                    End If
                End If
                Math.Max(System.Threading.Interlocked.Increment(requiredBytes), requiredBytes - 1)
                Math.Max(System.Threading.Interlocked.Increment(iCharIn), iCharIn - 1)
            End While
            Return requiredBytes
        End Function
        ''' <summary>
        ''' The body is empty, so Trace calls do nothing, though their argument strings are still
        ''' built.
        ''' </summary>
        Public Shared Sub Trace(ByVal s As String)
        End Sub
        ''' <summary>Encodes a set of characters into bytes</summary>
        ''' <param name="chars">The data to be encoded</param>
        ''' <param name="charIndex">The index of the first character to encode</param>
        ''' <param name="charCount">The number of characters to encode</param>
        ''' <param name="bytes">Storage location for the output</param>
        ''' <param name="byteIndex">The index in the output bytes at which to begin writing.</param>
        ''' <returns>The total number of bytes written into bytes</returns>
        Public Overrides Function GetBytes(ByVal chars() As Char, ByVal charIndex As Integer, ByVal charCount As Integer, ByVal bytes() As Byte, ByVal byteIndex As Integer) As Integer
            Trace("GetBytes: Begin")
            ValidateParameters(chars, charIndex, charCount, "GetBytes")
            ValidateParameters(bytes, byteIndex, 0, "GetBytes")
            Trace("GetBytes: Validated parameters")
            Trace("GetBytes: Chars in:    " & chars.ToString())
            Trace("GetBytes: CharIndex:   " & charIndex.ToString())
            Trace("GetBytes: CharCount:   " & charCount.ToString())
            Trace("GetBytes: Bytes.length:" & bytes.Length.ToString())
            Trace("GetBytes: ByteIndex:   " & byteIndex.ToString())
            If byteIndex + charCount > bytes.Length Then
                Trace("GetBytes: Output array too short")
                Throw New ArgumentException("Byte array passed to GetBytes is too short")
            End If
            Trace("GetBytes: Output array OK")
            Dim currByte As Integer = byteIndex
            Dim currChar As Integer = charIndex
            While currChar < charIndex + charCount
                Trace("GetBytes: Loop start: " & currChar.ToString())
                Dim i As Char = CType(chars(currChar), Char)
                Trace("GetBytes: got current char")
                Dim gsmChar As Int16 = GetGsmChar(i)
                If gsmChar = -1 Then
                    Trace("GetBytes: Char not found in isoGsmMap: Looking in extended")
                    gsmChar = GetExtGsmChar(i)
                    If gsmChar <> -1 Then
                        Trace("GetBytes: Char not found in extended isoGsmMap: Escaping")
                        bytes(System.Threading.Interlocked.Increment(currByte) - 1) = ESC_BYTE
                    End If
                End If
                ' This falls back to the system default code page. If that does not give exactly
                ' one byte, -1 reaches System.Convert.ToByte below, which throws OverflowException.
                If gsmChar = -1 Then
                    Trace("GetBytes: Char not found: Using ASCII")
                    gsmChar = GetASCIIChar(i)
                Else
                    Trace("GetBytes: got gsm")
                End If
                Trace("GetBytes: writing to byte index: " & currByte.ToString())
                bytes(currByte) = System.Convert.ToByte(gsmChar)
                System.Threading.Interlocked.Increment(currByte)
                System.Threading.Interlocked.Increment(currChar)
            End While
            Trace("GetBytes: Exited loop")
            ' This is the number of bytes written, escape bytes included.
            Return currByte - byteIndex
        End Function

        ''' <summary>Returns the number of characters produced by decoding bytes</summary>
        ''' <param name="bytes">The bytes to decode</param>
        ''' <param name="index">The starting index of the bytes to decode</param>
        ''' <param name="count">The numbers of bytes to decode</param>
        ''' <returns>The number of characters required to produce a string or character array from the specified bytes</returns>
        Public Overrides Function GetCharCount(ByVal bytes() As Byte, ByVal index As Integer, _
                ByVal count As Integer) As Integer
            ValidateParameters(bytes, index, count, "GetCharCount")
            Dim reqCharCount As Integer = 0
            Dim iByte As Integer
            Dim unpackEsc As Boolean = False
            iByte = index
            While iByte < index + count
                Dim i As Short = System.Convert.ToInt16(bytes(iByte))
                Dim c As Short = -1
                ' An escape byte produces no character itself, and the byte after it produces one,
                ' so {27, x, y} counts 2.
                If i = ESC_BYTE Then
                    unpackEsc = True
                ElseIf Not unpackEsc Then
                    Math.Max(System.Threading.Interlocked.Increment(reqCharCount), reqCharCount - 1)
                Else
                    Math.Max(System.Threading.Interlocked.Increment(reqCharCount), reqCharCount - 1)
                    unpackEsc = False
                End If
                Math.Max(System.Threading.Interlocked.Increment(iByte), iByte - 1)
            End While
            Return reqCharCount
        End Function

        Public Overrides Function GetChars(ByVal bytes() As Byte, ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars() As Char, ByVal charIndex As Integer) As Integer
            ValidateParameters(bytes, byteIndex, byteCount, "GetChars")
            ValidateParameters(chars, charIndex, 0, "GetChars")
            ' An escape byte gives no character, so the array needs room for GetCharCount characters.
            If charIndex + GetCharCount(bytes, byteIndex, byteCount) > chars.Length Then
                Throw New ArgumentException("Character array passed to GetChars is too short")
            End If
            Dim currChar As Integer = charIndex
            Dim unpackEsc As Boolean = False
            Dim readByte As Integer
            readByte = byteIndex
            While readByte < byteIndex + byteCount
                Dim currByte As Short = System.Convert.ToInt16(bytes(readByte))
                Dim converted As Short = -1
                ' This only sets the flag; the next byte is then read from the extension table.
                If currByte = ESC_BYTE Then
                    unpackEsc = True
                ElseIf Not unpackEsc Then
                    ' Codes 128 and above are not in IsoGsmMap and fall back to the default code
                    ' page. A byte that fails both lookups becomes "?".
                    converted = GetIsoChar(currByte)
                    If converted >= 0 Then
                        chars(System.Threading.Interlocked.Increment(currChar) - 1) = System.Convert.ToChar(converted)
                    Else
                        converted = GetASCIIChar(currByte)
                        If converted >= 0 Then
                            chars(System.Threading.Interlocked.Increment(currChar) - 1) = System.Convert.ToChar(converted)
                        Else
                            chars(System.Threading.Interlocked.Increment(currChar) - 1) = "?"c
                        End If
                    End If
                Else
                    ' An escaped byte with no extension entry becomes "?", and the escape is used
                    ' up either way.
                    converted = GetExtIsoChar(currByte)
                    If converted >= 0 Then
                        chars(System.Threading.Interlocked.Increment(currChar) - 1) = System.Convert.ToChar(converted)
                    Else
                        chars(System.Threading.Interlocked.Increment(currChar) - 1) = "?"c
                    End If
                    unpackEsc = False
                End If
                Math.Max(System.Threading.Interlocked.Increment(readByte), readByte - 1)
            End While
            Return currChar - charIndex
        End Function

        ''' <summary>Determines the maximum number of bytes produced by encoding a given number of characters</summary>
        ''' <param name="charCount">The number of characters to encode</param>
        ''' <returns>The number of bytes required to store the resulting encoded character codes</returns>
        Public Overrides Function GetMaxByteCount(ByVal charCount As Integer) As Integer
            ' An extension character takes two bytes, the escape and its code.
            Return charCount * 2
        End Function

        ''' <summary>Determines the maximun number of encoded characters produced by decoding a given number of bytes</summary>
        ''' <param name="byteCount">The number of bytes to decode</param>
        ''' <returns>The number of characters required to store the resulting string or character array</returns>
        Public Overrides Function GetMaxCharCount(ByVal byteCount As Integer) As Integer
            ' Each byte yields at most one character.
            Return byteCount
        End Function

        '''<summary>Performs standard validation checks on arguments</summary>
        '''<remarks>It only does argument checks.</remarks>
        '''<param name="array">The array supplied to the method being validated</param>
        '''<param name="index">The index supplied to the method being validated</param>
        '''<param name="count">The count supplied to the method being validated</param>
        '''<param name="methodName">The name of the method being called</param>
        Private Shared Sub ValidateParameters(ByVal array As System.Array, ByVal index As Integer, ByVal count As Integer, ByVal methodName As String)
            ' Output arrays are checked with count 0, so only their index is bounded here.
            If array Is Nothing Then
                Throw New System.ArgumentNullException("Null array passed to " & methodName)
            ElseIf index < 0 Then
                Throw New System.ArgumentOutOfRangeException("Negative index passed to " & methodName)
            ElseIf count < 0 Then
                Throw New System.ArgumentOutOfRangeException("Negative count passed to " & methodName)
            ElseIf index + count > array.Length Then
                Throw New System.ArgumentOutOfRangeException("index+count > length in " & methodName)
            End If
        End Sub

        '''<summary>Looks up a character in the GSM Default Alphabet, and return  its corresponding byte value</summary>
        '''<param name="isoChar">A Unicode character</param>
        '''<returns>The Byte value in the GSM default alphabet, or -1 if the character isn't in the default alphabet</returns>
        Private Function GetGsmChar(ByVal isoChar As Char) As Short
            ' This is a linear search that returns -1 when the character is absent.
            Dim gsmChar As Short = -1
            Dim index As Integer = 0
            While index < IsoGsmMap.Length
                If IsoGsmMap(index) = isoChar Then
                    gsmChar = System.Convert.ToInt16(index)
                    Exit While
                End If
                Math.Max(System.Threading.Interlocked.Increment(index), index - 1)
            End While
            Return gsmChar
        End Function

        '''<summary>Gets the equivalent ASCII character for a given character</summary>
        '''<remarks>We expect the input character to be outside the GSM character space, so the 
        '''relevant ASCII characters will have a different code</remarks>
        '''<param name="isoChar">A Unicode character</param>
        '''<returns>A byte representing an ASCII character</returns>
        Private Function GetASCIIChar(ByVal isoChar As Char) As Short
            Dim aSCIIChar As Short = -1
            Dim bytes() As Byte
            ' Encoding.Default is the system ANSI code page on .NET Framework, and multi-byte
            ' results are rejected as -1.
            bytes = System.Text.Encoding.Default.GetBytes(New Char() {isoChar})
            If (Not bytes Is Nothing) AndAlso (bytes.Length = 1) Then aSCIIChar = bytes(0)
            Return aSCIIChar
        End Function
        ''' <summary>Gets the equivalent ASCII character for a given GSM character</summary>
        ''' <param name="gsmChar">A GSM character</param>
        ''' <returns>The equivalent ASCII character from the current code page</returns>
        Private Function GetASCIIChar(ByVal gsmChar As Short) As Short
            Dim isoChar As Short = -1
            Dim bytes() As Byte
            ' The code is taken as a UTF-16 code unit and then encoded in the default code page;
            ' the result is -1 unless that gives one byte.
            bytes = System.Text.Encoding.Default.GetBytes(New Char() {System.Convert.ToChar(gsmChar)})
            If (Not bytes Is Nothing) AndAlso (bytes.Length = 1) Then isoChar = bytes(0)
            Return isoChar
        End Function

        Private Function GetExtGsmChar(ByVal isoChar As Char) As Short
            Dim extGsmChar As Short = -1
            ' Searches by value to find the key, and returns -1 when the character is not in the
            ' extension table.
            For Each i As Short In ExtIsoGsmMap.Keys
                If ExtIsoGsmMap.Item(i) = isoChar Then
                    extGsmChar = i
                    Exit For
                End If
            Next
            Return extGsmChar
        End Function

        '''<summary>Returns the character in the standard GSM 7-bit default alphabet
        '''corresponding to a particular 7-bit code</summary>
        '''<param name="gsmChar">A 7-bit GSM character code</param>
        '''<returns>The corresponding Unicode character in the default GSM alphabet, or -1 if
        '''the code is outside the default GSM alphabet</returns>
        Private Function GetIsoChar(ByVal gsmChar As Short) As Short
            Dim isoChar As Short = -1
            ' Codes past the end of the table give -1. Callers pass bytes, so the index is never
            ' negative.
            If gsmChar < IsoGsmMap.Length Then
                isoChar = System.Convert.ToInt16(IsoGsmMap(gsmChar))
            End If
            Return isoChar
        End Function
        Private Function GetExtIsoChar(ByVal gsmChar As Short) As Short
            Dim isoChar As Short = -1
            ' This gives the same result as a key lookup, and -1 when the code is absent.
            For Each i As Short In ExtIsoGsmMap.Keys
                If i = gsmChar Then
                    isoChar = System.Convert.ToInt16(ExtIsoGsmMap.Item(i))
                    Exit For
                End If
            Next
            Return isoChar
        End Function

        '''<summary>Initialises the extended character map</summary>
        Public Sub New()
            MyBase.New()
            ' The entries are added once per instance, and Add throws on a duplicate key.
            ExtIsoGsmMap = New Dictionary(Of Short, Char)
            ExtIsoGsmMap.Add(&HA, System.Convert.ToChar(&HC)) ' Form-feed
            ExtIsoGsmMap.Add(&H14, "^"c)
            ExtIsoGsmMap.Add(&H28, "{"c)
            ExtIsoGsmMap.Add(&H29, "}"c)
            ExtIsoGsmMap.Add(&H2F, "\"c)
            ExtIsoGsmMap.Add(&H3C, "["c)
            ExtIsoGsmMap.Add(&H3D, "~"c)
            ExtIsoGsmMap.Add(&H3E, "]"c)
            ExtIsoGsmMap.Add(&H40, "|"c)
            ExtIsoGsmMap.Add(&H65, "€"c)
        End Sub

    End Class
End Namespace
