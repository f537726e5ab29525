Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Wraps AES in CBC mode for byte arrays, strings and files. Each call uses one of two key schemes.
''' The 128-bit scheme takes the MD5 hash of the key text as the key and uses iv128. The 256-bit
''' scheme parses the key as hex and uses iv256. Encryption picks 256 bits only when the global flag
''' is set and the key has at least 64 characters. Decryption tries 256 bits first and then 128
''' bits.
''' </summary>
Class AesCrypto

    Private mydebug As New mydebug

    ''' <summary>
    ''' New Byte(15) gives 16 bytes left at their default values. This one array is the IV for every
    ''' 128-bit encrypt and decrypt, so both sides always match without storing an IV.
    ''' </summary>
    Dim iv128 As Byte() = New Byte(15) {}
    ''' <summary>
    ''' Fixed 16-byte IV for every 256-bit operation unless SetIV256 replaces it. Ciphertext made
    ''' with one IV cannot be decrypted with another, so the same value must be set before
    ''' encrypting and before decrypting.
    ''' </summary>
    Dim iv256 As Byte() = {&H34, &H3F, &H12, &H1D, &H15, &H2D, &H11, &H84, &HB5, &H65, &H10, &HDA, &H4A, &HC0, &H2, &HF5}


    ''' <summary>
    ''' Written by each pass of DecryptBinInBinOutCommon. It is True only when the 256-bit attempt
    ''' worked and its leading '~' was found and stripped. DecryptStrStr reads it right after
    ''' decrypting to choose UTF-8 or UTF-16, so it must be read before another decrypt on this
    ''' instance.
    ''' </summary>
    Friend bLastDecryptWas256bit As Boolean

    ''' <summary>
    ''' 0 lets EncryptStreamStream follow AppEnvironment.bUse256BitCrypto, while 128 or 256
    ''' overrides it. Only EncryptOfflineSeed sets it, and it puts it back to 0 afterwards.
    ''' </summary>
    Private iForceKeyLength As Integer = 0

    Sub New()

    End Sub

    ''' <summary>
    ''' Stores the caller's array reference itself. Changing that array afterwards changes the IV
    ''' used by later 256-bit calls.
    ''' </summary>
    Sub SetIV256(ByVal iv As Byte())
        iv256 = iv
    End Sub

    ''' <summary>
    ''' Turns a hex key string into raw key bytes, two characters per byte. Callers only reach it
    ''' with keys of 64 or more characters, so a 64-character key gives 32 bytes, the AES-256 key
    ''' size.
    ''' </summary>
    Private Function GetKey256(ByVal key As String) As Byte()
        On Error GoTo localerror

        ' Upper bound of the byte array: for a 64-character key, 64 / 2 - 1 = 31, so RealKey has
        ' 32 elements.
        Dim iCharLen As Integer = CInt((key.Length / 2) - 1)
        Dim RealKey(iCharLen) As Byte
        Dim i As Integer = 0

        For n As Integer = 0 To iCharLen
            ' Builds a VB hex literal from the next two characters; for example "3F" becomes
            ' "&h3F", which CByte turns into 63.
            RealKey(n) = CByte("&h" & key(i) & key(i + 1))
            i = i + 2
        Next

        Return RealKey
localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.GetKey256.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Derives a 16-byte key by taking the MD5 hash of the UTF-8 bytes of the key text. That length
    ''' is exactly an AES-128 key, whatever the length of the input.
    ''' </summary>
    Private Function GetKey128(ByVal key As String, Optional ByVal bTruncateKey As Boolean = True) As Byte()

        On Error GoTo localerror

        Dim md5 As MD5
        Dim byteInput() As Byte
        Dim byteResult() As Byte

        If bTruncateKey Then

            ' With truncation on, a key of 64 or more characters is cut to its first 32 characters
            ' before hashing. Keys of 33 to 63 characters are hashed whole. Encrypt and decrypt
            ' must pass the same flag, or they derive different keys.
            If key.Length > 63 Then
                mydebug.message("a", "aes.GetKey128.Key truncated", "")
                key = Left(key, 32)
            End If
        End If

        md5 = System.Security.Cryptography.MD5.Create()

        byteInput = System.Text.Encoding.UTF8.GetBytes(key)
        byteResult = md5.ComputeHash(byteInput)

        Return byteResult

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.GetKey128.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Overwrites a file with random bytes and then deletes it. It makes 4 passes, or 2 passes for
    ''' files over 5,000,000 bytes. After the passes it cuts the file to zero length, sets all
    ''' timestamps to one fixed value and deletes the file. If the file does not exist, nothing
    ''' happens.
    ''' </summary>
    Friend Sub WipeFile(sFileToDelete As String)
        On Error GoTo localerror

        Dim iPasses As Integer = 4

        If File.Exists(sFileToDelete) Then

            ' Clears attributes such as read-only, so that the FileStream can open the file for
            ' writing and File.Delete can remove it.
            File.SetAttributes(sFileToDelete, FileAttributes.Normal)

            Dim fi As New FileInfo(sFileToDelete)

            If fi.Length > 5000000 Then iPasses = 2

            ' Whole 512-byte blocks are written, rounded up. For example, a 1000-byte file gives
            ' Ceiling(1000 / 512) = 2 blocks, so each pass writes 1024 bytes and the file can grow
            ' up to the next multiple of 512.
            Dim BuffSize As Integer = 512, BlockCount As Double = Math.Ceiling(fi.Length / 512)
            Dim abBuffer(BuffSize - 1) As Byte
            Dim rng As New Security.Cryptography.RNGCryptoServiceProvider
            Dim fs As New FileStream(sFileToDelete, FileMode.Open)
            Dim i As Integer
            Dim n As Integer

            For i = 0 To iPasses - 1

                'rewind to start
                fs.Position = 0

                ' Each block gets a fresh random buffer, so no two blocks or passes write the same
                ' content.
                For n = 0 To CInt(BlockCount - 1)
                    rng.GetBytes(abBuffer)
                    fs.Write(abBuffer, 0, abBuffer.Length)
                Next
            Next
            ' Truncates while the handle is still open, so the file is already empty before its
            ' timestamps are reset and it is deleted.
            fs.SetLength(0)
            fs.Close()

            ' The same fixed stamp is written as the creation, last-access and last-write time of
            ' the file just before it is removed.
            Dim dtStamp As DateTime = New DateTime(2037, 1, 1, 0, 0, 0)

            File.SetCreationTime(sFileToDelete, dtStamp)
            File.SetLastAccessTime(sFileToDelete, dtStamp)
            File.SetLastWriteTime(sFileToDelete, dtStamp)
            File.Delete(sFileToDelete)

        End If

        Exit Sub


' Any error is logged and execution resumes at the next statement, so the later steps of the wipe
' are still tried.
localerror:
        If Err.Number <> 0 Then
            mydebug.message("a", "aes.WipeFile.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub


    ''' <summary>
    ''' Encrypts all of stream_in into stream_out and returns 1, or returns 0 if an error occurs,
    ''' because this handler returns instead of resuming. The input is read in one Read call sized
    ''' by Length, so stream_in is expected to be at position 0. stream_out is left open for the
    ''' caller to close.
    ''' </summary>
    Private Function EncryptStreamStream(ByRef stream_in As Stream, ByRef stream_out As Stream, ByVal sKey As String _
                                         , Optional ByVal bTruncateKey128 As Boolean = True _
                                         ) As Integer

        On Error GoTo localerror

        mydebug.message("a", "aes.EncryptStreamStream.begin: input stream length:" & stream_in.Length.ToString & " (0x" & stream_in.Length.ToString("X").PadLeft(2, "0"c) & ")", "")
        ' The buffer is sized to the whole stream. A zero-length input gives an upper bound of -1,
        ' which is an empty array.
        Dim abObjectToEncrpt(CInt((stream_in.Length) - 1)) As Byte

        Dim ilen As Integer
        ilen = stream_in.Read(abObjectToEncrpt, 0, CInt(stream_in.Length))
        mydebug.message("a", "aes.EncryptStreamStream.Read " & ilen.ToString & " bytes from input stream", "")

        Dim RMCrypto As New AesCryptoServiceProvider

        RMCrypto.Mode = CipherMode.CBC
        Dim b256 As Boolean

        ' A forced key length overrides the global setting. Forcing 256 still falls back to 128
        ' below when the key is shorter than 64 characters.
        Select Case iForceKeyLength
            Case 128
                b256 = False
                mydebug.message("a", "aes.EncryptStreamStream.Forced 128", "")
            Case 256
                b256 = True
                mydebug.message("a", "aes.EncryptStreamStream.Forced 256", "")
            Case Else
                b256 = AppEnvironment.bUse256BitCrypto

        End Select

        Dim key() As Byte
        Dim iv() As Byte

        ' The 256-bit path needs both the setting and a key of at least 64 characters, enough for
        ' 32 bytes of hex. Otherwise the 128-bit path runs even when 256 bits were asked for. The
        ' 256-bit branch keeps the provider's default padding, which is PKCS7.
        If b256 And sKey.Length > 63 Then
            RMCrypto.KeySize = 256
            key = GetKey256(sKey)
            iv = iv256
        Else
            RMCrypto.KeySize = 128
            RMCrypto.Padding = Security.Cryptography.PaddingMode.PKCS7
            key = GetKey128(sKey, bTruncateKey128)
            iv = iv128
        End If

        ' The CryptoStream writes ciphertext straight into stream_out as plaintext is written into
        ' it. Its encryptor is built from the key and IV chosen above.
        Dim objMemStreamOut As New CryptoStream(stream_out, RMCrypto.CreateEncryptor(key, iv), CryptoStreamMode.Write)

        objMemStreamOut.Write(abObjectToEncrpt, 0, abObjectToEncrpt.Length)
        ' Writes the final padded block. Without this the last partial block would never reach
        ' stream_out. With PKCS7, 5 input bytes give 16 output bytes, and 16 input bytes give 32.
        objMemStreamOut.FlushFinalBlock()

        RMCrypto.Clear()

        Return 1

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptStreamStream.---------- WARNING ERROR " & Err.Description, "")
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Decrypts stream_in into stream_out. The key length is chosen by the caller's b256, not by
    ''' the global setting. It returns 1 when no error is raised and 0 on an error, such as a PKCS7
    ''' padding check that fails because the key is wrong. stream_in_length caps how many plaintext
    ''' bytes are read.
    ''' </summary>
    Private Function DecryptStreamStream(ByRef stream_in As Stream, ByRef stream_out As Stream, ByVal sKey As String _
                                         , ByVal b256 As Boolean _
                                         , Optional ByVal stream_in_length As Integer = 0 _
                                         , Optional ByVal padding128 As Security.Cryptography.PaddingMode = PaddingMode.PKCS7 _
                                         , Optional ByVal bTruncateKey128 As Boolean = True _
                                         ) As Integer

        On Error GoTo localerror

        mydebug.message("a", "aes.DecryptStreamStream.begin: input stream length:" & stream_in.Length.ToString & " (0x" & stream_in.Length.ToString("X").PadLeft(2, "0"c) & ")", "")

        ' A 256-bit key needs 64 hex characters, so a shorter key fails at once instead of parsing
        ' a short key.
        If b256 AndAlso sKey.Length < 64 Then
            mydebug.message("a", "aes.DecryptStreamStream.Key too short", "")
            Return 0
        End If

        Dim RMCrypto As New AesCryptoServiceProvider
        Dim key() As Byte
        Dim iv() As Byte

        RMCrypto.Mode = CipherMode.CBC

        If b256 Then
            mydebug.message("a", "aes.DecryptStreamStream.Using 256 bit", "")
            RMCrypto.KeySize = 256
            key = GetKey256(sKey)
            iv = iv256
        Else
            mydebug.message("a", "aes.DecryptStreamStream.Using 128 bit", "")
            RMCrypto.KeySize = 128
            RMCrypto.Padding = padding128
            key = GetKey128(sKey, bTruncateKey128)
            iv = iv128
        End If


        Dim objMemStreamIn As New CryptoStream(stream_in, RMCrypto.CreateDecryptor(key, iv), CryptoStreamMode.Read)

        ' Plaintext is never longer than its ciphertext, so a buffer the size of the whole input
        ' is always big enough.
        If stream_in_length = 0 Then stream_in_length = CInt(stream_in.Length) 'caller doesn't know length, assume all


        Dim abStreamDataIn(stream_in_length - 1) As Byte

        Dim Numbytes As Integer

        Numbytes = objMemStreamIn.Read(abStreamDataIn, 0, stream_in_length)
        If Numbytes > 0 Then
            ' A read of zero bytes writes nothing but still returns 1. DecryptBinInBinOutCommon
            ' treats the resulting empty output as a failure.
            stream_out.Write(abStreamDataIn, 0, Numbytes)
        Else
            mydebug.message("a", "aes.DecryptStreamStream.Read error", "")
        End If

        RMCrypto.Clear()

        Return 1

localerror:
        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptStreamStream.---------- WARNING ERROR " & Err.Description, "")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Encrypts a byte array in memory and returns the ciphertext. It returns Nothing for empty
    ''' input. When the 256-bit path will be used and bAddPrefixFor256 is set, a '~' byte is put in
    ''' front of the data. The decrypt side checks that byte to confirm the 256-bit attempt really
    ''' worked.
    ''' </summary>
    Private Function EncryptBinInBinOutCommon(ByVal abData As Byte() _
                                              , ByVal sKey As String _
                                              , ByVal bAddPrefixFor256 As Boolean _
                                              , ByVal bTruncateKey128 As Boolean _
                                              ) As Byte()
        On Error GoTo localerror

        mydebug.message("a", "aes.EncryptBinInBinOutCommon.begin", "")

        If abData.Length = 0 Then
            mydebug.message("a", "aes.EncryptBinInBinOutCommon.No data to decrypt returning null", "")
            Return Nothing
        End If


        Dim b256 As Boolean
        b256 = AppEnvironment.bUse256BitCrypto

        ' Makes the same choice EncryptStreamStream makes when iForceKeyLength is 0. That way the
        ' prefix is added exactly when 256-bit encryption follows.
        If b256 And sKey.Length > 63 Then
            mydebug.message("a", "aes.EncryptBinInBinOutCommon.Using 256 bit", "")

            If bAddPrefixFor256 Then
                ' abTemp gets one more element than abData. For example, 3 data bytes become 4
                ' bytes: '~' followed by the original 3.
                Dim abTemp(abData.Length) As Byte
                abTemp(0) = CByte(AscW("~"))
                abData.CopyTo(abTemp, 1)
                abData = abTemp
            End If
        Else
            mydebug.message("a", "aes.EncryptBinInBinOutCommon.Using 128 bit", "")
        End If

        Dim objMemStreamIn As New MemoryStream(abData)
        Dim objMemStreamOut As New MemoryStream     'in var "stream_out" just declare it

        ' The result code is not checked here. A failed encryption shows up as an empty or short
        ' array, which EncryptFile tests for by comparing lengths.
        EncryptStreamStream(objMemStreamIn, objMemStreamOut, sKey, bTruncateKey128)


        Dim abEncryptedData() As Byte

        'this is like convert to byte array
        abEncryptedData = objMemStreamOut.ToArray

        objMemStreamIn.Close()
        objMemStreamIn.Dispose()

        objMemStreamOut.Close()
        objMemStreamOut.Dispose()

        mydebug.message("a", "aes.EncryptBinInBinOutCommon.end", "")

        Return abEncryptedData

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptBinInBinOutCommon.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Decrypts a byte array in at most two passes. The first pass uses 256 bits when bTry256First
    ''' is set, and the second uses 128 bits. It returns the plaintext, or Nothing if every attempt
    ''' fails or the input is empty. It also sets bLastDecryptWas256bit for the caller.
    ''' </summary>
    Private Function DecryptBinInBinOutCommon(ByVal abData As Byte() _
                                                    , ByVal sKey As String _
                                                    , ByVal bTry256First As Boolean _
                                                    , ByVal bExpectPrefixFor256 As Boolean _
                                                    , ByVal bTruncateKey128 As Boolean _
                                                    ) As Byte()
        On Error GoTo localerror

        mydebug.message("a", "aes.DecryptBinInBinOutCommon.begin", "")

        If abData.Length = 0 Then
            mydebug.message("a", "aes.DecryptBinInBinOutCommon.no data to decrypt returning null", "")
            Return Nothing
        End If
        Dim b256 As Boolean
        Dim bPrefixCheck As Boolean
        Dim abObjectToDecrpt() As Byte

        b256 = bTry256First

        While True

            If b256 Then
                mydebug.message("a", "aes.DecryptBinInBinOutCommon.trying AES 256 bit...", "")
                ' Only the 256-bit pass looks for the '~' marker. 128-bit ciphertext never carries
                ' one.
                bPrefixCheck = bExpectPrefixFor256
            Else
                mydebug.message("a", "aes.DecryptBinInBinOutCommon.trying AES 128 bit...", "")
                bPrefixCheck = False
            End If

            Dim objMemStreamIn As New MemoryStream(abData)
            Dim objMemStreamOut As New MemoryStream

            Dim iRes As Integer
            abObjectToDecrpt = Nothing
            ' The two skipped arguments keep their defaults: length 0 reads the whole input, and
            ' padding is PKCS7. bTruncateKey128 must match the flag used when encrypting.
            iRes = DecryptStreamStream(objMemStreamIn, objMemStreamOut, sKey, b256, , , bTruncateKey128)

            If iRes = 1 Then

                mydebug.message("a", "aes.DecryptBinInBinOutCommon.Stream out length:" & objMemStreamOut.Length.ToString, "")

                ' An empty output counts as failure, so abObjectToDecrpt stays Nothing and the
                ' next pass, if any, runs.
                If objMemStreamOut.Length > 0 Then

                    abObjectToDecrpt = objMemStreamOut.ToArray

                End If
            End If

            ' Reset on every pass, so a 128-bit result or a failure never keeps the value from an
            ' earlier pass.
            bLastDecryptWas256bit = False

            If abObjectToDecrpt IsNot Nothing Then

                If bPrefixCheck Then
                    ' A wrong 256-bit key usually fails the padding check. If padding passes by
                    ' chance, the plaintext is unlikely to start with '~', so the result is
                    ' dropped and the 128-bit pass runs instead.
                    If abObjectToDecrpt(0) = CByte(AscW("~")) Then
                        ' Upper bound Length - 2 gives Length - 1 elements, which drops only the
                        ' marker byte. For example, 4 decrypted bytes become 3.
                        Dim abTemp(abObjectToDecrpt.Length - 2) As Byte
                        Array.Copy(abObjectToDecrpt, 1, abTemp, 0, abTemp.Length)
                        abObjectToDecrpt = abTemp
                        bLastDecryptWas256bit = True
                    Else
                        mydebug.message("a", "aes.DecryptBinInBinOutCommon.Decrypt failed (did not find ~)", "")
                        abObjectToDecrpt = Nothing
                    End If
                End If

            Else
                mydebug.message("a", "aes.DecryptBinInBinOutCommon.Decrypt failed", "")
            End If

            objMemStreamIn.Close()
            objMemStreamIn.Dispose()

            objMemStreamOut.Close()
            objMemStreamOut.Dispose()

            ' A failed 256-bit pass switches to 128 bits and loops again. A failed 128-bit pass,
            ' or any success, ends the loop.
            If abObjectToDecrpt Is Nothing Then
                If b256 Then
                    b256 = False
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
        End While

        mydebug.message("a", "aes.DecryptBinInBinOutCommon.end", "")
        Return abObjectToDecrpt

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptBinInBinOutCommon.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' General byte encryptor: it adds the '~' prefix on the 256-bit path and truncates long keys
    ''' on the 128-bit path. DecryptBinInBinOut reverses it.
    ''' </summary>
    Function EncryptBinInBinOut(ByVal abData As Byte() _
                                , ByVal sKey As String _
                                ) As Byte()
        Return EncryptBinInBinOutCommon(abData, sKey, True, True)
    End Function

    ''' <summary>
    ''' Tries 256 bits with the prefix check and then 128 bits, so it reads output from
    ''' EncryptBinInBinOut at either key length.
    ''' </summary>
    Function DecryptBinInBinOut(ByVal abData As Byte() _
                                , ByVal sKey As String _
                                ) As Byte()
        Return DecryptBinInBinOutCommon(abData, sKey, True, True, True)
    End Function

    ''' <summary>
    ''' Always encrypts with a 128-bit key derived from the full, untruncated key text, and adds no
    ''' prefix. The override lives in an instance field, so calls on the same instance must not
    ''' overlap while it is set.
    ''' </summary>
    Function EncryptOfflineSeed(ByVal abData As Byte() _
                                , ByVal sKey As String _
                                ) As Byte()

        iForceKeyLength = 128

        Dim abEncryptedData() As Byte = EncryptBinInBinOutCommon(abData, sKey, False, False)

        ' Put back to 0 so later encryptions on this instance follow the global setting again.
        iForceKeyLength = 0

        Return abEncryptedData
    End Function

    'really just for short passwords
    Function EncryptStrStr(ByVal sData As String _
                           , ByVal sKey As String _
                           , Optional ByVal bTruncate128 As Boolean = True _
                           ) As String

        On Error GoTo localerror

        If sData = "" Then
            Return ""
        End If

        Dim b256 As Boolean
        b256 = AppEnvironment.bUse256BitCrypto

        Dim ab() As Byte
        Dim abEnc() As Byte
        Dim sEnc As String

        If b256 And sKey.Length > 63 Then
            ab = New UTF8Encoding().GetBytes(sData)
            abEnc = EncryptBinInBinOut(ab, sKey)
            sEnc = Convert.ToBase64String(abEnc)
        Else
            ab = New UnicodeEncoding().GetBytes(sData)
            ' With no prefix, the 256-bit attempt of a later decrypt cannot match, so
            ' DecryptStrStr ends up on the 128-bit pass and decodes UTF-16. bTruncate128 must be
            ' the same on both sides.
            abEnc = EncryptBinInBinOutCommon(ab, sKey, False, bTruncate128)
            sEnc = Convert.ToBase64String(abEnc)
            ' there are bugs depending on the decoding text box opaque property. remove the line feeds for easy to read string, otherwise we get losta w/s
            sEnc = sEnc.Replace(vbCr, "")
            sEnc = sEnc.Replace(vbLf, "")
        End If

        Return sEnc

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptStrStr.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Decodes the Base64 text, decrypts it by trying 256 bits and then 128 bits, and turns the
    ''' bytes back into text. It returns "" for empty input.
    ''' </summary>
    Function DecryptStrStr(ByVal sData As String _
                           , ByVal sKey As String _
                           , Optional ByVal bTruncate128 As Boolean = True _
                           ) As String

        On Error GoTo localerror
        Dim sDecrypt As String

        mydebug.message("a", "aes.DecryptStrStr.Begin: input length:" & sData.Length.ToString, "")

        If sData = "" Then
            mydebug.message("a", "aes.DecryptStrStr.No data to decrypt", "")
            Return ""
        End If

        Dim abSource() As Byte
        abSource = System.Convert.FromBase64String(sData)

        mydebug.message("a", "aes.DecryptStrStr.Base64 decoded:" & abSource.Length.ToString & " bytes", "")

        Dim abDecrypt() As Byte
        sDecrypt = Nothing

        ' The first True tries 256 bits first, and the second True expects the '~' marker that
        ' EncryptBinInBinOut adds on that path.
        abDecrypt = DecryptBinInBinOutCommon(abSource, sKey, True, True, bTruncate128)
        If abDecrypt IsNot Nothing Then

            ' Relies on the flag set by the decrypt call just above. UTF-8 pairs with the 256-bit
            ' encrypt path and UTF-16 with the 128-bit path.
            If bLastDecryptWas256bit Then
                sDecrypt = New UTF8Encoding().GetString(abDecrypt, 0, abDecrypt.Length)
            Else
                sDecrypt = New UnicodeEncoding().GetString(abDecrypt, 0, abDecrypt.Length)
            End If
        End If

        mydebug.message("a", "aes.DecryptStrStr.end ok: output length:" & sDecrypt.Length.ToString, "")

        ' Nothing when neither key length decrypts the data.
        Return sDecrypt

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptStrStr.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Encodes the text with the encoding named in AppEnvironment.sStringEncoding, whatever that
    ''' setting holds, then encrypts it with EncryptBinInBinOut and returns Base64. DecryptISO88591
    ''' must read the same setting to get the text back.
    ''' </summary>
    Function EncryptISO88591(ByVal sData As String _
                             , ByVal sKey As String _
                             ) As String

        On Error GoTo localerror

        If sData = "" Then
            Return ""
        End If

        Dim b256 As Boolean
        b256 = AppEnvironment.bUse256BitCrypto

        Dim sStringEncoding As String = AppEnvironment.sStringEncoding

        Dim textConverter As Text.Encoding = Text.Encoding.GetEncoding(sStringEncoding)

        Dim ab() As Byte = textConverter.GetBytes(sData)
        Dim abEnc() As Byte = EncryptBinInBinOut(ab, sKey)
        Dim sEnc As String = Convert.ToBase64String(abEnc)

        If b256 And sKey.Length > 32 Then
            'feeling lucky? also no support on client side for 256 yet
        Else
            ' there are bugs depending on the decoding text box opaque property. remove the line feeds for easy to read string, otherwise we get losta w/s
            sEnc = sEnc.Replace(vbCr, "")
            sEnc = sEnc.Replace(vbLf, "")
        End If

        Return sEnc

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptISO88591.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Reverses EncryptISO88591: it decodes the Base64, decrypts at either key length and decodes
    ''' the bytes with the configured encoding. It returns "" for empty input and Nothing if
    ''' decryption fails.
    ''' </summary>
    Function DecryptISO88591(ByVal sData As String _
                             , ByVal sKey As String _
                             ) As String

        On Error GoTo localerror

        If sData = "" Then
            mydebug.message("a", "aes.DecryptISO88591.No Data to Decrypt", "")
            Return ""
        End If

        Dim abSource() As Byte = System.Convert.FromBase64String(sData)

        Dim s As String = Nothing

        Dim sStringEncoding As String = AppEnvironment.sStringEncoding

        Dim abDecrypt() As Byte = DecryptBinInBinOut(abSource, sKey)
        If abDecrypt IsNot Nothing Then
            Dim textConverter As Text.Encoding = Text.Encoding.GetEncoding(sStringEncoding)
            s = textConverter.GetString(abDecrypt)
        End If

        Return s

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptISO88591.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Encodes the text as ASCII and encrypts it with EncryptBinInBinOut. ASCIIEncoding turns
    ''' characters above 127 into '?', so such text does not come back unchanged. It returns Nothing
    ''' for an empty string.
    ''' </summary>
    Function EncryptASCII7BinOut(ByVal sData As String _
                                 , ByVal sKey As String _
                                 ) As Byte()

        On Error GoTo localerror

        mydebug.message("a", "aes.EncryptASCII7BinOut.begin", "")

        If sData = "" Then
            mydebug.message("a", "aes.EncryptASCII7BinOut.No data to encrypt", "")

            Return Nothing

        End If

        Dim aby As Byte()
        Dim abyEnc As Byte()

        aby = New ASCIIEncoding().GetBytes(sData)
        abyEnc = EncryptBinInBinOut(aby, sKey)

        mydebug.message("a", "aes.EncryptASCII7BinOut.end", "")

        Return abyEnc

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptASCII7BinOut.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If


    End Function

    ''' <summary>
    ''' Decrypts bytes made by EncryptASCII7BinOut and decodes them as ASCII. It returns "" for
    ''' empty input and Nothing if both key lengths fail.
    ''' </summary>
    Public Function DecryptASCII7BinIn(ByVal abData As Byte() _
                                       , ByVal sKey As String _
                                       ) As String

        On Error GoTo localerror

        mydebug.message("a", "aes.DecryptASCII7BinIn.begin", "")

        If abData.Length = 0 Then
            mydebug.message("a", "aes.DecryptASCII7BinIn.No data to decrypt", "")
            Return ""
        End If

        Dim s As String
        Dim abDecrypt As Byte()

        s = Nothing

        abDecrypt = DecryptBinInBinOut(abData, sKey)

        If abDecrypt IsNot Nothing Then
            s = New ASCIIEncoding().GetString(abDecrypt, 0, abDecrypt.Length)
        End If

        mydebug.message("a", "aes.DecryptASCII7BinIn.end", "")

        Return s

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptASCII7BinIn.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Encrypts raw bytes, with no text encoding step, and returns the ciphertext as Base64. It
    ''' returns Nothing for an empty array.
    ''' </summary>
    Public Function EncryptASCII7BinIn(ByVal abData As Byte() _
                                       , ByVal sKey As String _
                                       ) As String
        On Error GoTo localerror

        mydebug.message("a", "aes.EncryptASCII7BinIn.begin", "")

        If abData.Length = 0 Then
            mydebug.message("a", "aes.EncryptASCII7BinIn.No data to encrypt", "")
            Return Nothing
        End If

        Dim abyEnc As Byte()
        Dim sEnc As String

        abyEnc = EncryptBinInBinOut(abData, sKey)
        sEnc = Convert.ToBase64String(abyEnc)

        mydebug.message("a", "aes.EncryptASCII7BinIn.end", "")

        Return sEnc

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptASCII7BinIn.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Decodes Base64 and decrypts it to raw bytes at either key length. It returns Nothing for
    ''' empty input or a failed decrypt.
    ''' </summary>
    Function DecryptASCII7BinOut(ByVal sData As String _
                                 , ByVal sKey As String _
           ) As Byte()

        On Error GoTo localerror

        mydebug.message("a", "aes.DecryptASCII7BinOut.begin", "")

        If sData = "" Then
            mydebug.message("a", "aes.DecryptASCII7BinOut.No Data to Decrypt", "")
            Return Nothing
        End If

        Dim abSource() As Byte
        abSource = System.Convert.FromBase64String(sData)

        Dim abDecrypt As Byte()


        abDecrypt = DecryptBinInBinOut(abSource, sKey)

        mydebug.message("a", "aes.DecryptASCII7BinOut.end", "")

        Return abDecrypt

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptASCII7BinOut.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Base64 form of EncryptASCII7BinOut. DecryptASCII7 reverses it.
    ''' </summary>
    Function EncryptASCII7(ByVal sData As String _
                           , ByVal sKey As String _
                           ) As String

        On Error GoTo localerror

        mydebug.message("a", "aes.EncryptASCII7.begin", "")

        If sData = "" Then
            mydebug.message("a", "aes.EncryptASCII7.No data to decrypt", "")
            Return Nothing
        End If

        Dim sEnc As String
        Dim abyEnc() As Byte

        abyEnc = EncryptASCII7BinOut(sData, sKey)
        sEnc = Convert.ToBase64String(abyEnc)

        Dim b256 As Boolean
        b256 = AppEnvironment.bUse256BitCrypto

        ' Trims CR and LF only from the end of the 256-bit result, while the other branch removes
        ' them everywhere.
        If b256 And sKey.Length > 32 Then
            sEnc = sEnc.TrimEnd(New Char() {ControlChars.Cr, ControlChars.Lf})
        Else
            ' there are bugs depending on the decoding text box opaque property. remove the line feeds for easy to read string, otherwise we get losta w/s
            sEnc = sEnc.Replace(vbCr, "")
            sEnc = sEnc.Replace(vbLf, "")

        End If

        mydebug.message("a", "aes.EncryptASCII7.end", "")

        Return sEnc

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptASCII7.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function


    ''' <summary>
    ''' Decodes Base64 and passes the bytes to DecryptASCII7BinIn. Empty input returns "".
    ''' </summary>
    Function DecryptASCII7(ByVal sData As String _
                                 , ByVal sKey As String _
           ) As String

        On Error GoTo localerror

        mydebug.message("a", "aes.DecryptASCII7.Begin: Input length:" & sData.Length.ToString, "")

        If sData = "" Then
            mydebug.message("a", "aes.DecryptASCII7.No data to decrypt", "")
            Return ""
        End If

        ' Restores '=' padding that may have been stripped, because FromBase64String needs a
        ' length that is a multiple of 4. For example, 22 characters get two '=' added, giving 24.
        While sData.Length Mod 4 <> 0
            mydebug.message("a", "aes.DecryptASCII7.Input padded", "")
            sData &= "="
        End While

        Dim abSource() As Byte
        abSource = System.Convert.FromBase64String(sData)

        mydebug.message("a", "aes.DecryptASCII7.End", "")

        Return DecryptASCII7BinIn(abSource, sKey)

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptASCII7.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Encrypts a file and returns 1 on success or 0 on failure. The 256-bit path writes the
    ''' ciphertext to a sibling file with "_SECRYPT" appended and then wipes the original. The
    ''' 128-bit path wipes the original and rewrites the same file as 24 zero bytes followed by the
    ''' ciphertext. DecryptFile tells the two apart by whether the "_SECRYPT" file exists.
    ''' </summary>
    Function EncryptFile(ByVal sFileName As String _
                        , ByVal sKey As String _
                        ) As Long

        On Error GoTo localerror

        mydebug.message("a", "aes.EncryptFile.Begin", "")

        Dim fsi As FileStream, fso As FileStream

        fsi = New FileStream(sFileName, FileMode.Open, FileAccess.Read)

        Dim b256 As Boolean
        b256 = AppEnvironment.bUse256BitCrypto


        If b256 And sKey.Length > 63 Then

            mydebug.message("a", "aes.EncryptFile.Using AES 256", "")

            'save it, then encrypt that way
            Dim sOutFile As String
            ' The existence of this sibling file is what makes DecryptFile choose 256-bit
            ' decryption.
            sOutFile = sFileName & "_SECRYPT"

            If File.Exists(sOutFile) Then
                mydebug.message("a", "aes.EncryptFile.Output file exists, deleting...", "")
                ' A leftover output file is wiped first. FileMode.OpenOrCreate below does not
                ' truncate, so old bytes past the new ciphertext would otherwise stay in the file.
                WipeFile(sOutFile)
            End If

            fso = New FileStream(sOutFile, FileMode.OpenOrCreate, FileAccess.Write)

            ' Calls EncryptStreamStream directly, so no '~' prefix is added to files. DecryptFile
            ' reads them back with DecryptStreamStream and does no prefix check.
            Dim iEnc As Integer = EncryptStreamStream(fsi, fso, sKey)

            fsi.Close()
            fso.Close()

            ' On failure the partial output is deleted and the original file is left untouched.
            If iEnc <> 1 Then
                File.Delete(sOutFile)
                Return 0
            End If

            WipeFile(sFileName)

        Else
            ' ----------------- AES 128 WAY --------------------------------
            'old way w small PAD in 128 crypto
            ' ---------------------------------------------------------------
            mydebug.message("a", "aes.EncryptFile.Using AES 128", "")

            mydebug.message("a", "aes.EncryptFile.Reading " & sFileName & " ...", "")
            Dim fileByteArray As Byte()
            Dim fsEncrypt As FileStream

            Dim iRead As Integer

            ' A zero-length file gives an empty array, and EncryptBinInBinOutCommon returns
            ' Nothing for it, so the check below returns 0.
            ReDim fileByteArray(CInt(fsi.Length - 1))

            iRead = fsi.Read(fileByteArray, 0, fileByteArray.Length)

            fsi.Close()

            mydebug.message("a", "aes.EncryptFile.Encrypting ...", "")

            Dim abEnc() As Byte = EncryptBinInBinOutCommon(fileByteArray, sKey, False, True)

            ' PKCS7 always adds at least one byte, so real ciphertext is longer than its input. A
            ' result that is Nothing or not longer than the input means encryption failed, and the
            ' original is kept.
            If abEnc Is Nothing OrElse abEnc.Length <= fileByteArray.Length Then Return 0

            mydebug.message("a", "aes.EncryptFile.Deleting " & sFileName & " ...", "")

            WipeFile(sFileName)

            mydebug.message("a", "aes.EncryptFile.Writing " & sFileName & " ...", "")

            ' The file was just wiped, so OpenOrCreate starts a new, empty file.
            fsEncrypt = New FileStream(sFileName, FileMode.OpenOrCreate, FileAccess.Write)

            'write the pad to force decode out
            Dim i As Integer

            ' Writes a 24-byte header of zeros. DecryptFile skips these 24 bytes and reads bytes
            ' 12 to 15 as the payload length. Because they are zero, it decrypts the whole payload
            ' with PKCS7.
            For i = 0 To 23
                fsEncrypt.WriteByte(0)
            Next

            fsEncrypt.Write(abEnc, 0, abEnc.Length)
            fsEncrypt.Close()

        End If

        mydebug.message("a", "aes.EncryptFile.End", "")

        Return 1

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.EncryptFile.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Decrypts a file made by EncryptFile into sDecryptFileName and returns 1 on success, 0
    ''' otherwise. In the 128-bit branch the two names may be the same file.
    ''' </summary>
    Function DecryptFile(ByVal sEncryptFileName As String _
                         , ByVal sDecryptFileName As String _
                         , ByVal sKey As String _
                         ) As Long
        On Error GoTo localerror

        mydebug.message("a", "aes.DecryptFile.Begin", "")

        Dim fsi As FileStream, fso As FileStream
        Dim iRes As Integer = 0

        ' A "_SECRYPT" sibling selects the 256-bit route, so the key must have at least 64
        ' characters. This branch leaves the encrypted file in place.
        If File.Exists(sEncryptFileName & "_SECRYPT") = True Then
            mydebug.message("a", "aes.DecryptFile.Using AES 256: '" & sEncryptFileName & " -> " & sDecryptFileName, "")

            sEncryptFileName &= "_SECRYPT"

            If File.Exists(sDecryptFileName) Then
                mydebug.message("a", "aes.EncryptFile.Output file exists, deleting...", "")
                ' A file that already exists is wiped because OpenOrCreate does not truncate it.
                WipeFile(sDecryptFileName)
            End If

            fsi = New FileStream(sEncryptFileName, FileMode.Open, FileAccess.Read)
            fso = New FileStream(sDecryptFileName, FileMode.OpenOrCreate, FileAccess.Write)

            ' Length 0 means the whole input stream is decrypted.
            iRes = DecryptStreamStream(fsi, fso, sKey, True, 0, , True)

            fsi.Close()
            fso.Close()
        Else
            mydebug.message("a", "aes.DecryptFile.Using AES 128: '" & sEncryptFileName & " -> " & sDecryptFileName, "")

            mydebug.message("a", "aes.DecryptFile.Reading " & sEncryptFileName & " ...", "")

            Dim iRead As Integer
            fsi = New FileStream(sEncryptFileName, FileMode.Open, FileAccess.Read)

            ' Only files longer than the 24-byte header can hold any ciphertext. Anything shorter
            ' returns 0.
            If fsi.Length > 24 Then

                ' STEP 2 chilkat put 24 bytes on the front, read and discard it

                Dim abPad As Byte()
                ReDim abPad(23)
                fsi.Read(abPad, 0, abPad.Length)
                'IBSH2 is not stored in the file to make room in the file for the CHILKAT header it seems to pad the front by 24 bytes

                mydebug.message("a", "aes.DecryptFile.Chilkat header: " & BitConverter.ToString(abPad), "")

                ' STEP 1 determine encrypted payload length
                'chilkat header on file is :BD B3 54 03 38 4C 50 00 00 00 00 C2 5B 45 29 54 23 73 A3 07 D7 EA 6B FA 11

                Dim unLen As UInteger
                unLen = 0
                ' Combines header bytes 12 to 15 into unLen. Files written by EncryptFile have
                ' zeros there, so unLen is 0.
                unLen += CUInt(abPad(12) << 24)
                unLen += CUInt(abPad(13) << 16)
                unLen += CUInt(abPad(14) << 8)
                unLen += CUInt(abPad(15))

                mydebug.message("a", "aes.DecryptFile.Payload length " & unLen.ToString, "")

                ' SETP 3 read padded encrypted message

                Dim abFile() As Byte

                ' Reads everything after the 24-byte header as the ciphertext.
                ReDim abFile(CInt(fsi.Length - 24 - 1))
                iRead = fsi.Read(abFile, 0, abFile.Length)
                fsi.Close()

                mydebug.message("a", "aes.DecryptFile.Encrypted payload:" & BitConverter.ToString(abFile), "")

                ' STEP 4 Decrypt + remove padding

                Dim msi As New MemoryStream(abFile)
                Dim mso As New MemoryStream

                Dim pd As PaddingMode
                ' With a length of 0, PKCS7 padding decides where the plaintext ends. A non-zero
                ' length uses no padding and reads exactly unLen bytes.
                If unLen = 0 Then
                    pd = PaddingMode.PKCS7
                Else
                    'padding is not in the Chilkat source, but probably precise padding is possible as an option
                    pd = PaddingMode.None
                End If


                ' Always 128-bit, with the key truncated the same way EncryptFile's call through
                ' EncryptBinInBinOutCommon does it. CInt(unLen) of 0 means read the whole payload.
                iRes = DecryptStreamStream(msi, mso, sKey, False, CInt(unLen), pd, True)

                Dim abData As Byte()

                abData = mso.ToArray

                ' A file decrypted in place is only overwritten when the decryption worked.
                Dim bInPlace As Boolean = String.Equals(sEncryptFileName, sDecryptFileName, StringComparison.OrdinalIgnoreCase)
                ' A separate output file is always written, even when empty after a failure. An
                ' in-place target is overwritten only when iRes is 1.
                If iRes = 1 OrElse Not bInPlace Then
                    ' FileMode.Create truncates any existing file, so no old bytes remain after
                    ' the plaintext.
                    fso = New FileStream(sDecryptFileName, FileMode.Create, FileAccess.Write)
                    fso.Write(abData, 0, abData.Length)
                    fso.Close()
                    fso.Dispose()
                End If

                ' Success also needs non-empty plaintext and a file on disk whose size equals it.
                ' Only then is a separate encrypted file deleted. Any other case returns 0.
                If iRes = 1 AndAlso abData.Length > 0 AndAlso FileLen(sDecryptFileName) = abData.Length Then
                    If Not bInPlace Then File.Delete(sEncryptFileName)
                Else
                    iRes = 0
                End If
            Else
                mydebug.message("a", "aes.DecryptFile.File length too short", "")
                fsi.Close()
            End If
        End If

        Return iRes

localerror:

        If Err.Number <> 0 Then
            mydebug.message("a", "aes.DecryptFile.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If


    End Function
End Class
