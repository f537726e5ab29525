' Provides string encryption, random code generation and hashing. Encrypt marks the aes output
' with a fixed nine-character prefix, and Decrypt checks for that prefix to choose between aes and
' a CAPICOM EncryptedData object. Random and RandomPin turn cryptographic random bytes into codes,
' and the hash methods return uppercase hex. Each method logs errors through mydebug and resumes
' at the next statement instead of throwing.
Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Class scrypt
    Private mydebug As mydebug = New mydebug
    Private aes As aes = New aes
    Friend Function Encrypt(ByVal sData As String, ByVal sKey As String) As String
        On Error GoTo L0
        Dim logprefix As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim stmp As String
        ' The prefix lets Decrypt recognise this format and send it to aes instead of CAPICOM.
        stmp = "SECRYPTV1" & aes.EncryptStrStr(sData, sKey)
        Return stmp
' This is reached only after an error: the error is logged, and Resume Next continues after the
' failing statement, so the caller can get Nothing or a partial value.
L0:
        If (Err.Number <> 0) Then
            mydebug.message("a", logprefix & "scrypt.encrypt.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
        Return stmp
    End Function

    Friend Function Decrypt(ByVal sData As String, ByVal sKey As String) As String
        On Error GoTo L0
        Dim logprefix As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim stmp As String
        If (Microsoft.VisualBasic.Left$(sData, 9) = "SECRYPTV1") Then
            Dim sData2 As String
            ' Mid$ is 1-based, so starting at 10 drops exactly the nine prefix characters.
            sData2 = Microsoft.VisualBasic.Mid$(sData, 10)
            stmp = aes.DecryptStrStr(sData2, sKey)
            Return stmp
        End If
        mydebug.message("a", logprefix & "scrypt.Decrypt.Opening Object EncryptedData (CAPICOM)")
        Dim e As CAPICOM.EncryptedData
        Dim bDllAttempt As [Boolean] = False
        ' Tries to create the COM object at most twice: after the first failure it registers
        ' capicom.dll silently with regsvr32, waits for it to finish, and retries; either success
        ' or a second failure leaves the loop.
        Do
            On Error Resume Next
            e = New CAPICOM.EncryptedData
            If (Err.Number <> 0) And (Not bDllAttempt) Then
                Shell("regsvr32 /s capicom.dll", AppWinStyle.MinimizedFocus, True)
                bDllAttempt = True
            Else
                Exit Do
            End If
        Loop
        ' Restores the L0 handler so that later failures are logged instead of silently skipped.
        On Error GoTo L0
        ' Only the first 32 characters of the key become the CAPICOM password secret.
        e.SetSecret(Microsoft.VisualBasic.Left$(sKey, 32), CAPICOM.CAPICOM_SECRET_TYPE.CAPICOM_SECRET_PASSWORD)
        e.Decrypt((sData))
        stmp = e.Content()
        e = Nothing
        Return stmp
L0:
        If (Err.Number <> 0) Then
            mydebug.message("a", logprefix & "scrypt.decrypt.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
        Return stmp
    End Function

    ''' <summary>
    ''' Builds an iLenght-character code. iLenght*5 non-zero random bytes give iLenght*10 hex
    ''' characters, which are cut into slices n(1) to n(10) (index 0 is unused). Output position i
    ''' combines the i-th character of all ten slices. For iLenght 6: 30 bytes give 60 characters,
    ''' n(1) holds characters 1-6 and n(10) holds 55-60.
    ''' </summary>
    Friend Function Random(ByVal iLenght As Short) As String
        On Error GoTo L0
        Dim logprefix As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim i As Short
        Dim t As Short
        Dim iCheckSum As Short
        Dim aBuffer(iLenght * 5 - 1) As Byte
        Dim Crypto As RandomNumberGenerator
        Dim n(10) As String
        Dim RepTmp(10) As Short
        Dim sRnd As String
        Dim sbuf As String
        Dim sTmp As String
        Dim stmp2 As String
        Crypto = RandomNumberGenerator.Create()
        Crypto.GetNonZeroBytes(aBuffer)
        sbuf = BitConverter.ToString(aBuffer).Replace("-", "")
        stmp2 = sbuf.Length
        For i = 1 To 10
            n(i) = sbuf.Substring((i * iLenght) - iLenght, iLenght)
        Next i
        t = 0
        sTmp = ""
        For i = 1 To iLenght
            If (env.bUseAlphanumericPasscodes) Then
                ' Each position draws ten fresh slices, so pairing n with n2 makes every term a
                ' full random byte.
                Dim aBuffer2(iLenght * 5 - 1) As Byte
                Dim Crypto2 As RandomNumberGenerator
                Dim n2(10) As String
                Dim sRandAlphaNum As String
                Crypto2 = RandomNumberGenerator.Create()
                Crypto2.GetNonZeroBytes(aBuffer2)
                sRandAlphaNum = BitConverter.ToString(aBuffer2).Replace("-", "")
                For t = 1 To 10
                    n2(t) = sRandAlphaNum.Substring((t * iLenght) - iLenght, iLenght)
                Next t
                iCheckSum = 0
                For t = 1 To 10
                    Dim v As String = Microsoft.VisualBasic.Mid$(n(t), i, 1) + Microsoft.VisualBasic.Mid$(n2(t), i, 1)
                    ' Two hex characters give 0-255, and the loop reduces this modulo 55; one
                    ' subtraction keeps the running sum in 0-54 because both terms are below 55.
                    RepTmp(t) = CInt("&H" & v)
                    Do While RepTmp(t) >= 55
                        RepTmp(t) = RepTmp(t) - 55
                    Loop
                    iCheckSum = iCheckSum + RepTmp(t)
                    If iCheckSum > 54 Then iCheckSum = iCheckSum - 55
                Next t
                iCheckSum = iCheckSum + 50
                If iCheckSum > 57 Then iCheckSum = iCheckSum + 7
                If iCheckSum > 72 Then iCheckSum = iCheckSum + 1
                If iCheckSum > 78 Then iCheckSum = iCheckSum + 1
                If iCheckSum > 90 Then iCheckSum = iCheckSum + 6
                If iCheckSum > 104 Then iCheckSum = iCheckSum + 1
                If iCheckSum > 107 Then iCheckSum = iCheckSum + 1
                If iCheckSum > 110 Then iCheckSum = iCheckSum + 1
                sTmp = sTmp & Chr(iCheckSum)
            Else
                iCheckSum = 0
                For t = 1 To 10
                    ' Digits keep their value, and A-F become Asc-66+t, shifted by slice number;
                    ' one subtraction folds 10-14 back to 0-4. For example, C in slice 9 gives 10,
                    ' then 0. The sum is kept modulo 10.
                    RepTmp(t) = Asc(Microsoft.VisualBasic.Mid$(n(t), i, 1))
                    If RepTmp(t) < 65 Then
                        RepTmp(t) = RepTmp(t) - 48
                    Else
                        RepTmp(t) = RepTmp(t) - 66 + t
                    End If
                    If RepTmp(t) > 9 Then RepTmp(t) = RepTmp(t) - 10
                    iCheckSum = iCheckSum + RepTmp(t)
                    If iCheckSum > 9 Then iCheckSum = iCheckSum - 10

                Next t
                ' Concatenating the Short appends its single decimal digit.
                sTmp = sTmp & iCheckSum
            End If
        Next i
        sRnd = sTmp
        Return sRnd
L0:
        If (Err.Number <> 0) Then
            mydebug.message("a", logprefix & "scrypt.Random.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
        Return sRnd
    End Function

    ''' <summary>
    ''' Each position reads one non-zero random byte (1-255) back from its two hex characters. The
    ''' first iPinUpper positions are uppercase letters, the next iPinLower are lowercase letters,
    ''' and the rest are digits; the counts are ByVal, so decrementing them leaves the caller's
    ''' values unchanged.
    ''' </summary>
    Friend Function RandomPin(ByVal iLenght As Short, ByVal iPinUpper As Short, ByVal iPinLower As Short) As String
        On Error GoTo L0
        Dim logprefix As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim iCheckSum As Short
        Dim aBuffer(iLenght - 1) As Byte
        Dim Crypto As RandomNumberGenerator
        Dim sRandAlphaNum As String
        Dim buffer As String
        Dim i As Short
        Dim sPinTmp As String
        sPinTmp = ""
        Crypto = RandomNumberGenerator.Create()
        Crypto.GetNonZeroBytes(aBuffer)
        sRandAlphaNum = BitConverter.ToString(aBuffer).Replace("-", "")
        For i = 1 To iLenght
            buffer = sRandAlphaNum.Substring((i * 2) - 2, 2)
            iCheckSum = CInt("&H" & buffer)
            If iPinUpper > 0 Then
                iCheckSum = CInt((iCheckSum / 10) + 65)
                If iCheckSum > 90 Then iCheckSum = 65
                If iCheckSum = 79 Then iCheckSum = iCheckSum + 1
                If iCheckSum = 73 Then iCheckSum = iCheckSum + 1
                iPinUpper = iPinUpper - 1
            ElseIf iPinLower > 0 Then
                ' The same scaling from 97 gives a-z, with i and o moved to the next letter.
                iCheckSum = CInt((iCheckSum / 10) + 97)
                If iCheckSum > 122 Then iCheckSum = 97
                If iCheckSum = 105 Then iCheckSum = iCheckSum + 1
                If iCheckSum = 111 Then iCheckSum = iCheckSum + 1
                iPinLower = iPinLower - 1
            Else
                ' Dividing by 25.5 spreads 1-255 over 0-10, and the clamp turns 10 into 9. For
                ' example, byte 128 gives 53.02, which rounds to 53, the digit 5.
                iCheckSum = CInt((iCheckSum / 25.5) + 48)
                If iCheckSum > 57 Then iCheckSum = 57
            End If
            sPinTmp = sPinTmp & Chr(iCheckSum)
        Next i
        Dim sRand As String
        sRand = sPinTmp
        Return sRand
L0:
        If (Err.Number <> 0) Then
            mydebug.message("a", logprefix & "scrypt.RandomPin.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
        Return sRand
    End Function

    ''' <summary>
    ''' Hashes the text as encoded by env.sStringEncoding and returns 40 uppercase hex characters,
    ''' so changing that setting changes the hash of non-ASCII input.
    ''' </summary>
    Friend Function HashSha1(ByVal sData As String) As String
        On Error GoTo L0
        Dim logprefix As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim hash() As Byte
        Dim encoder As System.Text.Encoding
        Dim cryproServiceProvider As New SHA1CryptoServiceProvider
        encoder = Encoding.GetEncoding(env.sStringEncoding)
        hash = encoder.GetBytes(sData)
        hash = cryproServiceProvider.ComputeHash(hash)
        Dim result As String = ""
        For Each Value As Byte In hash
            result += Value.ToString("x2")
        Next
        Dim sOut As String = result.ToUpper
        Return sOut
L0:
        If (Err.Number <> 0) Then
            mydebug.message("a", logprefix & "scrypt.HashSha1.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Uses the same steps as HashSha1 with SHA-256, giving 64 uppercase hex characters.
    ''' </summary>
    Friend Function HashSha256(ByVal sData As String) As String
        On Error GoTo L0
        Dim logprefix As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim hash() As Byte
        Dim encoder As System.Text.Encoding
        Dim cryproServiceProvider As New SHA256CryptoServiceProvider
        encoder = Encoding.GetEncoding(env.sStringEncoding)
        hash = encoder.GetBytes(sData)
        hash = cryproServiceProvider.ComputeHash(hash)
        Dim result As String = ""
        For Each Value As Byte In hash
            result += Value.ToString("x2")
        Next
        Dim sOut As String = result.ToUpper
        Return sOut
L0:
        If (Err.Number <> 0) Then
            mydebug.message("a", logprefix & "scrypt.HashSha256.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
        Return sOut
    End Function

End Class
