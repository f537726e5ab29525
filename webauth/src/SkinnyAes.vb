Public Class SkinnyAes
  ''' <summary>
  ''' Pure Class: Doing AES - this is all it does
  ''' </summary>
  ''' <remarks></remarks>

  Private ReadOnly mydebug As New lorvilin.mydebug
  Private ReadOnly iv128(15) As Byte
  Private ReadOnly iv256() As Byte = {&H34, &H3F, &H12, &H1D, &H15, &H2D, &H11, &H84, &HB5, &H65, &H10, &HDA, &H4A, &HC0, &H2, &HF5}
  Private ReadOnly bUse256BitCrypto As Boolean = False
  Private sStringEncoding As String = ""
  Friend bLastDecryptWas256bit As Boolean
  Private iForceKeyLength As Integer = 0

  Public Sub New(_bUse256BitCrypto As Boolean, _sStringEncoding As String)
    Me.bUse256BitCrypto = _bUse256BitCrypto
    Me.sStringEncoding = _sStringEncoding
  End Sub

  ' ---------------------------------------------------------------------------------
  ' GetKey256
  '
  ' Converts a key from Hex to Ascii. Hex is relatively compact and allows you to use
  ' 0-255 as freely as 0-127
  ' ---------------------------------------------------------------------------------

  Private Function GetKey256(key As String) As Byte()

    On Error GoTo oops

    Dim ba(CInt(key.Length / 2 - 1)) As Byte

    Dim j As Integer = 0
    For i As Integer = 0 To CInt(key.Length / 2 - 1)
      ba(i) = CByte(CLng("&h" & key(j) & key(j + 1)))
      j = j + 2
    Next
    Return ba


oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.GetKey256.---------- WARNING ERROR " & Err.Description, "") : Return Nothing
    Return ba
  End Function

  ' ---------------------------------------------------------------------------------
  ' GetKey128
  '
  ' creates a 128 bit key from whatever key you pass in, by making a hash of it
  ' ---------------------------------------------------------------------------------

  Private Function GetKey128(key As String, Optional bTruncateKey As Boolean = True) As Byte()

    On Error GoTo oops

    ' Truncate the key from 64 bytes to 32 - this is of course throwing away 16 bytes
    ' but the old ColdFusion flaw - which is non-compatible with anyone else - kept
    ' using too many bytes in the key
    If bTruncateKey = True Then
      If key.Length > 63 Then
        Me.mydebug.message("a", "aes.GetKey128.Key truncated", "")
        key = Left(key, 32)
      End If
    End If

    Dim md5Hasher As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
    Dim inputBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(key)
    Dim hash() As Byte = md5Hasher.ComputeHash(inputBytes)
    Return hash

oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.GetKey128.---------- WARNING ERROR " & Err.Description, "") : Resume Next
    Return Nothing


  End Function

  ' ---------------------------------------------------------------------------------
  ' EncryptStreamStream(Stream, stream out, string key)
  '
  ' Do the work of AES to encrypt from stream to stream...did somebody say "stream"?
  '
  ' ---------------------------------------------------------------------------------

  Private Function EncryptStreamStream(ByRef stream_in As IO.Stream, ByRef stream_out As IO.Stream, sKey As String, Optional bTruncateKey128 As Boolean = True) As Integer

    On Error GoTo oops

    '** read my input stream into a memory buffer
    Me.mydebug.message("a", "aes.EncryptStreamStream.begin: input stream length:" & stream_in.Length.ToString & " (0x" & stream_in.Length.ToString("X").PadLeft(2, "0"c) & ")", "")

    '** Now figure out the output based on this plain text
    ' You can have my private parts, aes, with this algorithm and these
    ' initialization files (your client has to understand exactly what
    ' you have done to reverse engineer)

    Dim buf(CInt(stream_in.Length - 1)) As Byte

    Dim NumBytesRead As Integer = stream_in.Read(buf, 0, CInt(stream_in.Length))
    Me.mydebug.message("a", "aes.EncryptStreamStream.Read " & NumBytesRead.ToString() & " bytes from input stream", "")

    Dim MyCipher As New Security.Cryptography.AesCryptoServiceProvider
    MyCipher.Mode = Security.Cryptography.CipherMode.CBC

    Dim bReallyUse256 As Boolean

    Select Case iForceKeyLength
      Case 128
        bReallyUse256 = False
        Me.mydebug.message("a", "aes.EncryptStreamStream.Forced 128", "")
      Case 256
        bReallyUse256 = True
        Me.mydebug.message("a", "aes.EncryptStreamStream.Forced 256", "")
      Case Else
        bReallyUse256 = bUse256BitCrypto
    End Select

    Dim bKey() As Byte
    Dim IV() As Byte

    '** Use both a flag and the key length to calculate if we are doing 256 bit crypto
    If bReallyUse256 = True And sKey.Length > 63 Then

      MyCipher.KeySize = 256
      bKey = GetKey256(sKey)
      IV = iv256

    Else

      MyCipher.KeySize = 128
      MyCipher.Padding = Security.Cryptography.PaddingMode.PKCS7
      bKey = GetKey128(sKey, bTruncateKey128)
      IV = iv128

    End If

    Dim sw As New Security.Cryptography.CryptoStream(stream_out, MyCipher.CreateEncryptor(bKey, IV), Security.Cryptography.CryptoStreamMode.Write)

    sw.Write(buf, 0, buf.Length)
    sw.FlushFinalBlock()
    MyCipher.Clear()

    Return 1

oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.EncryptStreamStream.---------- WARNING ERROR " & Err.Description, "") : Return 0
    Return 0

  End Function

  ' ---------------------------------------------------------------------------------
  ' DecryptStreamStream(Stream, stream out, string key)
  '
  ' Do the work of AES to Decrypt from stream to stream...see above.
  '
  ' ---------------------------------------------------------------------------------

  Private Function DecryptStreamStream(ByRef stream_in As IO.Stream, ByRef stream_out As IO.Stream, sKey As String, b256 As Boolean, Optional stream_in_length As Integer = 0, Optional padding128 As Security.Cryptography.PaddingMode = Security.Cryptography.PaddingMode.PKCS7, Optional bTruncateKey128 As Boolean = True) As Integer

    On Error GoTo oops

    '** read my input stream into a memory buffer
    Me.mydebug.message("a", "aes.DecryptStreamStream.begin: input stream length:" & stream_in.Length.ToString & " (0x" & stream_in.Length.ToString("X").PadLeft(2, "0"c) & ")", "")

    If b256 = True AndAlso sKey.Length < 64 Then
      Me.mydebug.message("a", "aes.DecryptStreamStream.Key too short", "")
      Return 0
    End If

    '** Now figure out the output based on crypto streams

    Dim MyCipher As New Security.Cryptography.AesCryptoServiceProvider
    MyCipher.Mode = Security.Cryptography.CipherMode.CBC

    Dim bKey() As Byte
    Dim IV() As Byte

    If b256 = True Then
      Me.mydebug.message("a", "aes.DecryptStreamStream.Using 256 bit", "")
      MyCipher.KeySize = 256
      bKey = GetKey256(sKey)
      IV = iv256

    Else
      Me.mydebug.message("a", "aes.DecryptStreamStream.Using 128 bit", "")
      MyCipher.KeySize = 128
      MyCipher.Padding = padding128
      bKey = GetKey128(sKey, bTruncateKey128)
      IV = iv128

    End If

    Dim sr As New Security.Cryptography.CryptoStream(stream_in, MyCipher.CreateDecryptor(bKey, IV), Security.Cryptography.CryptoStreamMode.Read)


    '** When we don't specify the input length, assume the entire file
    If stream_in_length = 0 Then stream_in_length = CInt(stream_in.Length)
    Dim buf(stream_in_length - 1) As Byte

    Dim iNumBytesRead As Integer = sr.Read(buf, 0, stream_in_length)
    If iNumBytesRead > 0 Then
      stream_out.Write(buf, 0, iNumBytesRead)
    Else
      Me.mydebug.message("a", "aes.DecryptStreamStream.Read error", "")
    End If

    MyCipher.Clear()

    Return 1

oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.DecryptStreamStream.---------- WARNING ERROR " & Err.Description, "") : Resume Next
    Return 0

  End Function

  ' ---------------------------------------------------------------------------------
  ' Byte list in, byte list out, Encrypting
  '
  '  This should pass the string you pass but prefix it with "!"
  '
  '  bAddPrefixFor256 - this is normally enabled.  If it isn't, this isn't compatible
  '    with other versions.  However, some jsp libraries are generating keys two bytes
  '    shorter...this is hard to find!  "~" might have been a coincidence.
  '
  '    Hmm...it is probably when they have numbers like "&" in them, they can't put
  '    in the two byte code for some reason
  '
  ' ---------------------------------------------------------------------------------

  Private bForcePrefixFor256 As Boolean
  Private Function EncryptBinInBinOutCommon(abData() As Byte, sKey As String, bAddPrefixFor256 As Boolean, bTruncateKey128 As Boolean) As Byte()

    On Error GoTo oops

    Me.mydebug.message("a", "aes.EncryptBinInBinOutCommon.begin", "")
    If abData.Length = 0 Then Me.mydebug.message("a", "aes.EncryptBinInBinOutCommon.No data to decrypt returning null", "") : Return Nothing

    '** for 256 bit crypto, add a code char 126 to the data we are hashing.
    '    '** I'm not going to automatically switch back and forth.

    If bUse256BitCrypto = True And sKey.Length > 63 Then
      Me.mydebug.message("a", "aes.EncryptBinInBinOutCommon.Using 256 bit", "")

      If bAddPrefixFor256 = True Then

        Dim bNew(abData.Length) As Byte
        bNew(CType(0, Byte)) = 126
        abData.CopyTo(bNew, 1)
        abData = bNew

      End If

    Else
      Me.mydebug.message("a", "aes.EncryptBinInBinOutCommon.Using 128 bit", "")

    End If

    '** Define any local variables for my two streams (data in and data out)
    Dim ms_data_in As IO.MemoryStream
    Dim ms_data_out As IO.MemoryStream


    '** Get all this data into a memory stream, ready to be read
    ms_data_in = New IO.MemoryStream(abData)
    ms_data_out = New IO.MemoryStream

    ' the stream in and out is defined now so we have to do all reads and writes to the stream not the bytes
    Dim iReturn As Integer = EncryptStreamStream(ms_data_in, ms_data_out, sKey, bTruncateKey128)
    Me.mydebug.message("a", "aes.EncryptBinInBinOutCommon EncryptStreamStream returned " & iReturn, "")

    Dim PlainBinBuffer() As Byte = ms_data_out.ToArray


    ' This stuff works fine
    ms_data_in.Close() : ms_data_in.Dispose()
    ms_data_out.Close() : ms_data_out.Dispose()
    Me.mydebug.message("a", "aes.EncryptBinInBinOutCommon.end", "")
    Return PlainBinBuffer

oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.EncryptBinInBinOutCommon.---------- WARNING ERROR " & Err.Description, "") : Resume Next
    Return Nothing

  End Function

  ' ---------------------------------------------------------------------------------
  ' Byte list in, byte list out, Decrypting
  ' ---------------------------------------------------------------------------------


  Private Function DecryptBinInBinOutCommon(abData() As Byte, sKey As String, bTry256First As Boolean, bExpectPrefixFor256 As Boolean, bTruncateKey128 As Boolean) As Byte()

    On Error GoTo oops

    Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.begin", "")

    If abData.Length = 0 Then Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.no data to decrypt returning null", "") : Return Nothing


    '** We now always just try the 256 bit crypto because if the data is EmptyString (an uninitialized String object), it will
    '** return a 128 bit object eventually.
    Dim b256 As Boolean


    Dim bFirstTime As Boolean = bTry256First
    Dim bReturnVal() As Byte
    Do


      '** for me right now - assume
      If bFirstTime = True Then
        Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.trying AES 256 bit...", "")
        b256 = bExpectPrefixFor256

      Else
        Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.trying AES 128 bit...", "")
        b256 = False

      End If

      '** Define any local variables for my two streams (data in and data out)
      Dim ms_data_in As IO.MemoryStream
      Dim ms_data_out As IO.MemoryStream

      '** Get all this data into a memory stream, ready to be read
      ms_data_in = New IO.MemoryStream(abData)
      ms_data_out = New IO.MemoryStream
      bReturnVal = Nothing

      '** try the first bit
      Dim iReturn As Integer = DecryptStreamStream(ms_data_in, ms_data_out, sKey, bFirstTime, 0, Security.Cryptography.PaddingMode.PKCS7, bTruncateKey128)
      If iReturn = 1 Then
        Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.Stream out length:" & ms_data_out.Length.ToString, "")

        '** get the string data out
        If ms_data_out.Length > 0 Then bReturnVal = ms_data_out.ToArray
      End If

      '** Now if we were expecting a prefix, check for it and strip it out
      Me.bLastDecryptWas256bit = False


      If bReturnVal Is Nothing = False Then
        If b256 = True Then
          If bReturnVal(0) = 126 Then
            '** yes, optionally strip the prefix

            Dim bStripped(bReturnVal.Length - 2) As Byte
            Array.Copy(bReturnVal, 1, bStripped, 0, bStripped.Length)
            bReturnVal = bStripped
            Me.bLastDecryptWas256bit = True

          Else
            Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.Decrypt failed (did not find ~)", "")
            bReturnVal = Nothing
          End If

        Else

        End If
      Else
        Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.Decrypt failed", "")
      End If

      ms_data_in.Close() : ms_data_in.Dispose()
      ms_data_out.Close() : ms_data_out.Dispose()

      If bReturnVal Is Nothing Then
        If bFirstTime = True Then
          bFirstTime = False
        Else
          Exit Do
        End If
      Else
        Exit Do
      End If

    Loop While True


    Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.end", "")
    Return bReturnVal

oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.DecryptBinInBinOutCommon.---------- WARNING ERROR " & Err.Description, "") : Resume Next
    Return Nothing

  End Function

  Public Function EncryptBinInBinOut(abData() As Byte, sKey As String) As Byte()
    Return Me.EncryptBinInBinOutCommon(abData, sKey, True, True)
  End Function

  Public Function DecryptBinInBinOut(abData() As Byte, sKey As String) As Byte()
    Return Me.DecryptBinInBinOutCommon(abData, sKey, True, True, True)
  End Function

  ' ---------------------------------------------------------------------------------
  ' String in, string out, encrypting
  '
  '    bTruncate128 - was for working with random web services that can't take 64 byte
  '          keys (and truncate them before creating the hash).  Don't use this!
  '
  ' ---------------------------------------------------------------------------------
  Public Function EncryptStrStr(sData As String, sKey As String, Optional bTruncate128 As Boolean = True) As String

    On Error GoTo oops

    If sData = vbNullString Then Return ""
    '** for encrypting, there is no reason to handle the old two step since you shouldn't
    '   be encrypting into 128 bit
    If bUse256BitCrypto = True And sKey.Length > 63 Then


      '** This isn't very important...but I prefer UTF8 encoding
      Dim bOrig() As Byte = New System.Text.UTF8Encoding().GetBytes(sData)

      Dim bEncrypted() As Byte = Me.EncryptBinInBinOut(bOrig, sKey)

      ' Convert byte array into string
      Dim sReturn As String = Convert.ToBase64String(bEncrypted)
      Return sReturn
    Else
      Dim bOrig() As Byte = New System.Text.UnicodeEncoding().GetBytes(sData)

      Dim bEncrypted() As Byte = Me.EncryptBinInBinOutCommon(bOrig, sKey, False, bTruncate128)

      ' Convert byte array into string
      Dim sReturn As String = Convert.ToBase64String(bEncrypted)
      sReturn = sReturn.Replace(vbCr, "")
      sReturn = sReturn.Replace(vbLf, "")
      Return sReturn
    End If

oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.EncryptStrStr.---------- WARNING ERROR " & Err.Description, "") : Resume Next
    Return ""
  End Function

  ' ---------------------------------------------------------------------------------
  ' String in, string out, Decrypting
  ' ---------------------------------------------------------------------------------

  Public Function DecryptStrStr(sData As String, sKey As String, Optional bTruncate128 As Boolean = True) As String

    On Error GoTo oops

    Me.mydebug.message("a", "aes.DecryptStrStr.Begin: input length:" & sData.Length.ToString, "")
    If sData = vbNullString Then Me.mydebug.message("a", "aes.DecryptStrStr.No data to decrypt", "") : Return ""

    ' Convert Base64 Encoded string to Byte Array.
    Dim bytes() As Byte = Convert.FromBase64String(sData)
    Me.mydebug.message("a", "aes.DecryptStrStr.Base64 decoded:" & bytes.Length.ToString & " bytes", "")
    Dim sReturnString As String = ""
    Dim bUnencrypted() As Byte

    bUnencrypted = Me.DecryptBinInBinOutCommon(bytes, sKey, True, True, bTruncate128)
    If bUnencrypted Is Nothing = False Then
      '** we don't undo the prefix anymore
      If bLastDecryptWas256bit = True Then
        sReturnString = New System.Text.UTF8Encoding().GetString(bUnencrypted, 0, bUnencrypted.Length)
      Else
        sReturnString = New System.Text.UnicodeEncoding().GetString(bUnencrypted, 0, bUnencrypted.Length)

      End If

    End If

    Me.mydebug.message("a", "aes.DecryptStrStr.end ok: output length:" & sReturnString.Length.ToString, "")
    Return sReturnString

oops:
    If Err.Number <> 0 Then Me.mydebug.message("a", "aes.DecryptStrStr.---------- WARNING ERROR " & Err.Description, "") : Resume Next
    Return ""
  End Function


End Class
