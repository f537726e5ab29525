' Provides the program's string cryptography helpers: AES encryption with a marker prefix and the
' matching decryption, random passcode and PIN generation, and uppercase hex SHA-1 and SHA-256
' digests. Encrypt tags its AES output with a marker that Decrypt checks for. Text without the
' marker is passed to an external secapicom.exe helper on a command line built with QuoteArgument,
' and the helper's standard output becomes the result. Each Friend method sends runtime errors to
' an L0 handler that logs through mydebug and resumes at the next statement, so a failure usually
' gives Nothing or a partial string rather than an exception.
Imports System.Text
Imports System.Web

Class scrypt
    ''' <summary>
    ''' Logger used by every error handler and by Decrypt, which also passes its debug flag and file
    ''' path to the helper process.
    ''' </summary>
    Dim mydebug As New mydebug
    ''' <summary>
    ''' AES implementation behind the marker-prefixed format shared by Encrypt and Decrypt.
    ''' </summary>
    Dim aes As New AesCipher
    Dim env As New AppEnvironment

    Friend Function Encrypt(ByVal sData As String, ByVal sKey As String) As String


        On Error GoTo L0

        ' The 9-character marker lets Decrypt recognise this format. If this line fails, the
        ' handler resumes at Exit Function, so the result is Nothing.
        Encrypt = "SECRYPTV1" & aes.EncryptStrStr(sData, sKey, True)
        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "scrypt.Encrypt.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    Friend Function Decrypt(ByVal sData As String, ByVal sKey As String) As String


        On Error GoTo L0

        Dim sData2 As String

        If Left$(sData, 9) = "SECRYPTV1" Then
            ' Mid$ from position 10 drops exactly the 9 marker characters before AES decryption
            ' with the same key.
            sData2 = Mid$(sData, 10)
            Decrypt = aes.DecryptStrStr(sData2, sKey, True)
        Else

            Dim encoded As String, sAppPath As String, sFileInCurrentFolder As String, sArguments As String
            Dim sResult As String
            ' URL-encoding turns spaces into + and quotes into %22, so the data is always one
            ' plain argument. Only the key and the debug file path need QuoteArgument. The helper
            ' folder name is appended directly to sInstallDirFromEnv.
            encoded = HttpUtility.UrlEncode(sData, System.Text.Encoding.UTF8)
            sAppPath = AppEnvironment.sInstallDirFromEnv & "SECAPICOM"
            sFileInCurrentFolder = sAppPath & "\" & "secapicom.exe"
            sArguments = encoded & " " & QuoteArgument(sKey) & " " & CStr(mydebug.bDebug) & " " & QuoteArgument(mydebug.sDebugFile)
            sResult = ""

            Dim newProcess As New System.Diagnostics.Process
            Dim info As System.Diagnostics.ProcessStartInfo
            Dim sr As System.IO.StreamReader

            info = New System.Diagnostics.ProcessStartInfo(sFileInCurrentFolder, sArguments)
            ' Shell execute must be off for RedirectStandardOutput to work, and the helper's
            ' standard output is read back as the plaintext.
            info.UseShellExecute = False
            info.CreateNoWindow = True
            info.RedirectStandardOutput = True
            newProcess.StartInfo = info

            mydebug.message("a", "scrypt.decrypt.Starting process " & sFileInCurrentFolder, "")

            ' Errors from Start are caught here instead of in L0, so a missing executable returns
            ' a readable error string to the caller rather than Nothing.
            On Error Resume Next
            newProcess.Start()
            If Err.Number <> 0 Then
                On Error GoTo L0
                mydebug.message("a", "scrypt.decrypt.Error Starting secapicom.exe, file not found", "")
                Decrypt = "ERROR, secapicom.exe program not found"
                Exit Function
            End If

            On Error GoTo L0
            ' If the helper is still running after 8 seconds, execution carries on anyway, and
            ' ReadToEnd then waits until the helper closes its output.
            newProcess.WaitForExit(8000) 'wait till process exit, max 8 secs.
            sr = newProcess.StandardOutput
            sResult = sr.ReadToEnd
            newProcess.Close()

            ' TrimEnd strips trailing whitespace, such as a final line break, from the helper
            ' output.
            Decrypt = sResult.TrimEnd

        End If

        Exit Function

L0:
        If Err.Number <> 0 Then
            ' Resume Next continues after the failing statement, so a failure in the helper path
            ' can still return an empty or partial value.
            mydebug.message("a", "scrypt.Decrypt.---------- WARNING ERROR " & Err.Number.ToString("x") & ":" & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Quotes one argument so that a Windows command-line parser splits it back to the same text.
    ''' Non-empty text without spaces, tabs, line breaks or quotes passes unchanged. Otherwise it is
    ''' wrapped in quotes, and each quote gets its preceding backslashes doubled plus one escaping
    ''' backslash. Example: a\"b becomes "a\\\"b", and an empty or Nothing argument becomes "" so it
    ''' is not dropped.
    ''' </summary>
    Private Function QuoteArgument(ByVal sArg As String) As String
        If sArg Is Nothing Then sArg = ""
        If sArg.Length > 0 AndAlso sArg.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, ControlChars.VerticalTab, """"c}) < 0 Then
            Return sArg
        End If
        Dim sb As New StringBuilder
        Dim iSlashes As Integer = 0
        sb.Append(""""c)
        For Each c As Char In sArg
            If c = "\"c Then
                iSlashes += 1
            Else
                If c = """"c Then
                    sb.Append("\"c, iSlashes * 2 + 1)
                Else
                    sb.Append("\"c, iSlashes)
                End If
                sb.Append(c)
                iSlashes = 0
            End If
        Next
        ' Trailing backslashes are doubled so the last one does not escape the closing quote.
        ' Example: my dir\ becomes "my dir\\".
        sb.Append("\"c, iSlashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds an iLenght-character passcode. iLenght*5 random bytes give 10*iLenght hex characters,
    ''' which are cut into ten slices of iLenght characters each (sfasi(1) to sfasi(10), with index
    ''' 0 unused). Output position x combines the x-th character of all ten slices.
    ''' </summary>
    Friend Function Random(ByVal iLenght As Short) As String


        On Error GoTo L0

        Dim x As Short
        Dim rand As String, temp As String, slenght As String, sfasi(10) As String, iPos As Short
        Dim count2 As Integer
        Dim iVal(10) As Short, total As Short

        Dim bytes(iLenght * 5 - 1) As Byte
        Dim gen As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RNGCryptoServiceProvider.Create()
        gen.GetNonZeroBytes(bytes)

        temp = BitConverter.ToString(bytes).Replace("-", "")
        slenght = temp.Length

        For x = 1 To 10
            sfasi(x) = temp.Substring(x * iLenght - iLenght, iLenght)
        Next

        count2 = 0
        rand = ""

        For x = 1 To iLenght
            '---crea random alfanumerico (secure randomize)---
            If AppEnvironment.bUseAlphanumericPasscodes = True Then
                ' Alphanumeric mode draws a fresh random buffer for every output character. Each
                ' slice's hex digit is paired with one from this buffer, forming a two-digit hex
                ' value from 0 to 255.
                Dim bytesAlfanumeric(iLenght * 5 - 1) As Byte
                Dim genAlfanumeric As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RNGCryptoServiceProvider.Create()
                genAlfanumeric.GetNonZeroBytes(bytesAlfanumeric)
                Dim tempAlfanumeric As String = BitConverter.ToString(bytesAlfanumeric).Replace("-", "")
                Dim sfasiAlfanumeric(10) As String
                For xx As Short = 1 To 10
                    sfasiAlfanumeric(xx) = tempAlfanumeric.Substring(xx * iLenght - iLenght, iLenght)
                Next
                total = 0
                For iPos = 1 To 10
                    Dim sVal As String = Mid$(sfasi(iPos), x, 1)
                    sVal = sVal & Mid$(sfasiAlfanumeric(iPos), x, 1)
                    iVal(iPos) = CType("&H" & sVal, Integer)
                    ' Repeated subtraction reduces the value to 0-54, e.g. C8 = 200 -> 145 -> 90
                    ' -> 35. The running total stays in 0-54 through one subtraction, since two
                    ' values in that range sum to at most 108.
                    While iVal(iPos) >= 55
                        iVal(iPos) = iVal(iPos) - 55 'DA AZ09A 0-35 PIU numeri 0:35-> 0-9 A-Z
                    End While
                    total = total + iVal(iPos)
                    If total > 54 Then total = total - 55
                Next
                ' Maps 0-54 onto 55 characters: 0 -> '2', 7 -> '9', 8 -> 'A', 54 -> 'z'. Each
                ' later step pushes the value past a gap, skipping punctuation, '0', '1', 'I',
                ' 'O', 'i', 'l' and 'o'. That leaves 8 digits, 24 uppercase and 23 lowercase
                ' letters.
                total = total + 50 ' shift ascii 0-54 per aumentare il casuale (es, abc = abc e' anomalo).
                If total > 57 Then total = total + 7
                If total > 72 Then total = total + 1
                If total > 78 Then total = total + 1
                If total > 90 Then total = total + 6
                If total > 104 Then total = total + 1
                If total > 107 Then total = total + 1
                If total > 110 Then total = total + 1
                rand = rand & Chr(total)
            Else
                '---crea random numerico---
                total = 0
                ' Numeric mode turns each hex digit into 0-9. '0'-'9' keep their value, and
                ' 'A'-'F' give Asc - 66 + iPos, reduced by 10 once: 'C' in slice 3 gives 67 - 66 +
                ' 3 = 4. The ten values are summed modulo 10 and appended as one digit.
                For iPos = 1 To 10
                    iVal(iPos) = CType(Asc(Mid$(sfasi(iPos), x, 1)), Short)
                    If iVal(iPos) < 65 Then iVal(iPos) = iVal(iPos) - 48 Else iVal(iPos) = iVal(iPos) - 66 + iPos 'DA AZ09A 0-35
                    If iVal(iPos) > 9 Then iVal(iPos) = iVal(iPos) - 10
                    total = total + iVal(iPos)
                    If total > 9 Then total = total - 10
                Next
                rand = rand & total
            End If
        Next

        Random = rand

        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "scrypt.Random.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Builds a PIN from one random byte per character; GetNonZeroBytes makes each byte 1-255. The
    ''' first iPinUpper positions are uppercase letters, the next iPinLower are lowercase letters,
    ''' and the rest are digits. If the two counts reach iLenght, no digits appear.
    ''' </summary>
    Friend Function RandomPin(ByVal iLenght As Short, ByVal iPinUpper As Short, ByVal iPinLower As Short) As String

        On Error GoTo L0

        Dim x As Short
        Dim sRand As String, temp As String

        sRand = ""

        Dim bytes(iLenght - 1) As Byte
        Dim gen As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RNGCryptoServiceProvider.Create()
        gen.GetNonZeroBytes(bytes)

        temp = BitConverter.ToString(bytes).Replace("-", "")
        Dim app As String
        Dim randValue As Short
        For x = 1 To iLenght
            app = temp.Substring(x * 2 - 2, 2)
            randValue = CType("&H" & app, Integer)
            If iPinUpper > 0 Then
                ' The division gives a Double that is rounded when stored in the Short. Byte 200
                ' gives 20 + 65 = 85 'U', and byte 255 gives 90.5, which rounds to 90 'Z'. 'I' and
                ' 'O' move to the next letter.
                randValue = (randValue / 10) + 65
                If randValue > 90 Then randValue = 65
                If randValue = 79 Then randValue = randValue + 1
                If randValue = 73 Then randValue = randValue + 1
                iPinUpper = iPinUpper - 1
            Else
                If iPinLower > 0 Then
                    ' Lowercase uses the same scale starting at 'a', moving 'i' to 'j' and 'o' to
                    ' 'p'.
                    randValue = (randValue / 10) + 97
                    If randValue > 122 Then randValue = 97
                    If randValue = 105 Then randValue = randValue + 1
                    If randValue = 111 Then randValue = randValue + 1
                    iPinLower = iPinLower - 1
                Else
                    ' Digits scale the byte by 25.6. Byte 128 gives 5 + 48 = '5', and byte 255
                    ' gives 57.96, which rounds to 58 and is capped to '9'.
                    randValue = (randValue / (256 / 10)) + 48
                    If randValue > 57 Then randValue = 57
                End If
            End If
            sRand = sRand & Chr(randValue)
        Next

        RandomPin = sRand

        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "scrypt.RandomPin.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Returns the SHA-1 digest as 40 uppercase hex characters. The input bytes come from the
    ''' configured sStringEncoding, so the same text can hash differently if that setting changes.
    ''' </summary>
    Friend Function HashSha1(ByVal sData As String) As String


        On Error GoTo L0

        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim enc As System.Text.Encoding
        Dim input() As Byte
        Dim hash() As Byte
        Dim sResult As String

        enc = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        input = enc.GetBytes(sData)
        hash = sha1.ComputeHash(input)

        sResult = ""
        For Each b As Byte In hash
            ' x2 pads each byte to two digits, so 0x0A becomes 0a before the final ToUpper.
            sResult &= b.ToString("x2")
        Next b

        HashSha1 = sResult.ToUpper

        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "scrypt.HashSha1.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Same steps as HashSha1 but with SHA-256, giving 64 uppercase hex characters under the same
    ''' encoding setting.
    ''' </summary>
    Friend Function HashSha256(ByVal sData As String) As String


        On Error GoTo L0

        Dim sha256 As New System.Security.Cryptography.SHA256CryptoServiceProvider
        Dim enc As System.Text.Encoding
        Dim input() As Byte
        Dim hash() As Byte
        Dim sResult As String

        enc = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        input = enc.GetBytes(sData)
        hash = sha256.ComputeHash(input)

        sResult = ""
        For Each b As Byte In hash
            sResult &= b.ToString("x2")
        Next b

        HashSha256 = sResult.ToUpper

        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "scrypt.HashSha256.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

End Class
