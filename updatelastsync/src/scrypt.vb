Imports System.Data.OleDb
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Text

Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' Legacy helpers: prefixed AES encryption with a CAPICOM fallback for decryption, random passcodes
''' and PINs from RandomNumberGenerator, and SHA hex hashing.
''' </summary>
Friend Class scrypt
Private mydebug                     As New mydebug
Private aes                         As New AesCipher


'LEGACY SCRYPT ENCRYPT
'This will not be used much, only for the batchservice to communicate with the server component
Friend Function Encrypt(ByVal sData As String, ByVal sKey As String) As String
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"

Dim sOutput                 As String

    ' The nine-character "SECRYPTV1" prefix marks AES output, and Decrypt relies on it to choose
    ' the AES path. On error the function returns Nothing.
    sOutput = "SECRYPTV1" & aes.EncryptStrStr(sData, sKey)
    Encrypt = sOutput
    Exit Function

err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "scrypt.encrypt.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    Encrypt = sOutput
           
End Function


'LEGACY SCRYPT DECRYPT
'This will not be used much, if this firsts succeeds then we assume AES is used for the data
Friend Function Decrypt(ByVal sData As String, ByVal sKey As String) As String
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"

Dim code                    As String
Dim sOutput                 As String
Dim oCapicom                As CAPICOM.EncryptedData
Dim bError                  As Boolean
     
            
    ' Text without the prefix is treated as CAPICOM data. Mid from position 10 drops exactly the
    ' nine prefix characters.
    If Left(sData, 9) = "SECRYPTV1" Then
        code = Mid(sData, 10)
        sOutput = aes.DecryptStrStr(code, sKey)
        Decrypt = sOutput
        Exit Function
    End If
    
    mydebug.message("a", sCurrent_User & "scrypt.Decrypt.Opening Object EncryptedData (CAPICOM)")

    bError = False
check:
    'error check
    On Error Resume Next
    oCapicom = New CAPICOM.EncryptedData()
    
    ' If creating the COM object fails, capicom.dll is registered silently and creation is retried
    ' once. bError stops any further retry. Shell waits for regsvr32 to finish, so the
    ' retry runs after registration completes.
    If Err.Number <> 0 And bError = False Then
        Call Shell("regsvr32 /s capicom.dll", AppWinStyle.MinimizedFocus, True)
        bError = True
        GoTo check 
    End If
    On Error GoTo err_

    ' Only the first 32 characters of the key serve as the CAPICOM password, while the AES path
    ' gets the whole key.
    oCapicom.SetSecret(Left(sKey, 32), CAPICOM.CAPICOM_SECRET_TYPE.CAPICOM_SECRET_PASSWORD)
    oCapicom.Decrypt(sData)
    
    sOutput = oCapicom.Content
    oCapicom = Nothing
    Decrypt = sOutput
    Exit Function

err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "scrypt.decrypt.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    Decrypt = sOutput

End Function


'LEGACY SCRYPT RANDOM
'This will not be used much, this function generates numbers from 0 to 9 for passcode generation
Friend Function Random(ByVal iLenght As Int16) As String
'NOTE:
'The patter is any Capital letter with 65 => 65+75 and number 0-9 where no letters or numbers are missing.
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"

'known values by function
Dim iNumber()               As Int16
Dim x                       As Int16
Dim iCurrentnumber          As Int16

'random creation values
Dim theRandomNumber()       As Byte
Dim theRandomNumberB        As String
Dim sRandomPasscodeA        As String
Dim iTempA                  As Int16
Dim isA                     As Int16
Dim dRandomPasscodeA()      As String

Dim theRandomNumberC()      As Byte
Dim theRandomNumberD        As String
Dim dRandomPasscodeB()      As String

Dim theRandomNumberAC       As String
Dim iTempB                  As Int16
Dim sOutput                 As String

    sOutput = ""
    
    '************ Gen Pin Creation Start of

    'Create RPC and mod 10 and add 48
    'The concept here is to make a random number 4,3,6,1,0,8,9,5,7,2 then mod 10 to get 0-9
    ReDim theRandomNumber(iLenght * 5 - 1)
    ' iLenght*5 bytes give iLenght*10 hex characters, exactly ten slices of iLenght characters.
    ' For iLenght 6 that is 30 bytes, 60 hex characters and ten 6-character slices. Non-zero bytes
    ' never give the pair "00", though a single 0 digit still occurs.
    RandomNumberGenerator.Create.GetNonZeroBytes(theRandomNumber)
    theRandomNumberB = BitConverter.ToString(theRandomNumber)
    theRandomNumberB = theRandomNumberB.Replace("-", "")
    sRandomPasscodeA = CStr(theRandomNumberB.Length)

    ' Only indexes 1 to 10 are used, so index 0 stays empty.
    ReDim dRandomPasscodeA(10)
    For isA = 1 To 10
        dRandomPasscodeA(isA) = theRandomNumberB.Substring((isA * iLenght) - iLenght, iLenght)
    Next

    iTempA = 0
    sOutput = ""
    ReDim iNumber(10)
    ' With iLenght 0 the buffers are empty, no position is read and the result is "".
    For x = 1 To iLenght 'Read each possition 123456' <<<< number length
    
        If AppSettings.bUseAlphanumericPasscodes = True Then
        
            ' Each output position draws a fresh second buffer and pairs it with the shared first
            ' one.
            ReDim theRandomNumberC(iLenght * 5 - 1)
            RandomNumberGenerator.Create.GetNonZeroBytes(theRandomNumberC)
            theRandomNumberD = BitConverter.ToString(theRandomNumberC)
            theRandomNumberD = theRandomNumberD.Replace("-", "")
            
            ReDim dRandomPasscodeB(10)
            For isA = 1 To 10
                dRandomPasscodeB(isA) = theRandomNumberD.Substring((isA * iLenght) - iLenght, iLenght)
            Next
    
            iTempB = 0
            
            For iCurrentnumber = 1 To 10     ': Read each number in the RPC
                theRandomNumberAC = Mid(dRandomPasscodeA(iCurrentnumber), x, 1)
                theRandomNumberAC = theRandomNumberAC & CStr(Mid(dRandomPasscodeB(iCurrentnumber), x, 1))
                ' Two hex digits, one from each buffer at position x, give 0..255. The loop below
                ' reduces that to 0..54.
                iNumber(iCurrentnumber) = CInt("&H" & theRandomNumberAC)
                
                While iNumber(iCurrentnumber) >= 55
                    iNumber(iCurrentnumber) = iNumber(iCurrentnumber) - 55
                End While
                
                ' Running sum modulo 55. Both terms are at most 54, so one subtraction keeps it in
                ' 0..54.
                iTempB = iTempB + iNumber(iCurrentnumber)
                If iTempB > 54 Then
                    iTempB = iTempB - 55
                End If
            Next
            ' Maps 0..54 onto 55 characters: '2' to '9', then letters, with each step below moving
            ' past a gap. Punctuation between the ranges and 0, 1, I, O, i, l and o are never
            ' produced. For example, 0 gives '2', 8 gives 'A' and 54 gives 'z'.
            iTempB = iTempB + 50
      
            If iTempB > 57 Then    'ship :
                iTempB = iTempB + 7
            End If
            If iTempB > 72 Then    'ship H
                iTempB = iTempB + 1
            End If
            If iTempB > 78 Then    'ship N
                iTempB = iTempB + 1
            End If
            If iTempB > 90 Then    'ship Z
                iTempB = iTempB + 6
            End If
            If iTempB > 104 Then    'ship h
                iTempB = iTempB + 1
            End If
            If iTempB > 107 Then    'ship k
                iTempB = iTempB + 1
            End If
            If iTempB > 110 Then    'ship n
                iTempB = iTempB + 1
            End If
    
            sOutput = sOutput & CStr(Chr(iTempB)) '4,3,6,1,0,8,9,5,7,2 then mod 10 to get 0-9

        Else
            iTempA = 0
            For iCurrentnumber = 1 To 10     ': Read each number in the RPC
                'Read the first two letter of the number and pass it to int
                iNumber(iCurrentnumber) = CInt(Asc(Mid(dRandomPasscodeA(iCurrentnumber), x, 1)))
                
                'If the number has been getting too big then make it a number 0-9
                'also if a number matches a letter of another number make if 0-9
                If iNumber(iCurrentnumber) < 65 Then    '        Asc("A")
                    ' Hex digits '0'-'9' give 0..9. Letters 'A'-'F' give the char code minus 66
                    ' plus the slice index, so 0..14, and the one subtraction of 10 below brings
                    ' that to 0..9.
                    iNumber(iCurrentnumber) = iNumber(iCurrentnumber) - 48
                Else
                    iNumber(iCurrentnumber) = iNumber(iCurrentnumber) - 66 + iCurrentnumber
                End If
                
                If iNumber(iCurrentnumber) > 9 Then
                    iNumber(iCurrentnumber) = iNumber(iCurrentnumber) - 10
                End If
                
                ' The sum modulo 10 of the ten values at position x becomes one digit. If all ten
                ' values are 1, the total wraps from 9 to 0 and the digit is 0.
                iTempA = iTempA + iNumber(iCurrentnumber)
                If iTempA > 9 Then
                    iTempA = iTempA - 10
                End If
            Next
            sOutput = sOutput & CStr(iTempA)
        End If
    Next
    '************ Gen Pin Creation End

    Random = sOutput
    Exit Function

err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "scrypt.Random.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    Random = sOutput
    
End Function
        
        
'LEGACY SCRYPT RANDOM PIN
'This will not be used much, and is just used for the Token Seed
Friend Function RandomPin(ByVal iLenght As Int16, ByVal iPinUpper As Int16, ByVal iPinLower As Int16) As String
'NOTE:
'The patter is any Capital letter with 65 => 65+75 and number 0-9 where no letters or numbers are missing.
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"


Dim iPCount                 As Int16
Dim theRandomNumber()       As Byte

Dim iNumber                 As Int16
Dim sPasscode               As String
Dim theRandomNumberB        As String
Dim sNumbersIn              As String
Dim sOutput                 As String

    sOutput = ""
   
    sPasscode = ""
    ReDim theRandomNumber(iLenght - 1)
    
    RandomNumberGenerator.Create.GetNonZeroBytes(theRandomNumber)
    theRandomNumberB = BitConverter.ToString(theRandomNumber)
    theRandomNumberB = theRandomNumberB.Replace("-", "")
        
    ' Uses one random byte (two hex characters) per output character. The first iPinUpper
    ' characters are uppercase, the next iPinLower lowercase and the rest digits, and counts
    ' beyond iLenght are ignored. Both counters are ByVal, so decrementing them leaves the
    ' caller's values unchanged.
    For iPCount = 1 To iLenght
        sNumbersIn = theRandomNumberB.Substring(iPCount * 2 - 2, 2)
        iNumber = CInt("&H" & sNumbersIn)
        
        If iPinUpper > 0 Then
            iNumber = (iNumber / 10) + 65
            
            If iNumber > 90 Then iNumber = 65
            If iNumber = 79 Then iNumber = iNumber + 1
            If iNumber = 73 Then iNumber = iNumber + 1
                    
            iPinUpper = iPinUpper - 1
            sPasscode = sPasscode & Chr(iNumber)
        
        ElseIf iPinLower > 0 Then
            ' Uses the same mapping for lowercase: 97..123, with 123 wrapping to 'a' and i and o
            ' moving to j and p.
            iNumber = (iNumber / 10) + 97
                   
            If iNumber > 122 Then iNumber = 97
            If iNumber = 105 Then iNumber = iNumber + 1
            If iNumber = 111 Then iNumber = iNumber + 1
        
            iPinLower = iPinLower - 1
            sPasscode = sPasscode & Chr(iNumber)
        
        Else
            ' Byte/25.5 spans 0..10, so the code is 48..58, and 58 (byte 255) is clamped to '9'.
            ' Byte 128 gives 5.02, rounded to 5, so '5'.
            iNumber = (iNumber / 25.5) + 48

            If iNumber > 57 Then iNumber = 57
              
            sPasscode = sPasscode & Chr(iNumber)
        End If
    Next
    
    RandomPin = sPasscode
    Exit Function

err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "scrypt.RandomPin.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    RandomPin = sOutput

End Function


Friend Function HashSha1(ByVal sData As String) As String
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"

Dim sOutput                 As String
Dim toenBytes()             As Byte
Dim enc                     As System.Text.Encoding
Dim keyGen                  As SHA1CryptoServiceProvider
Dim hashOutput              As String
Dim hashByte                As Byte

    
    keyGen = New SHA1CryptoServiceProvider
    
    ' The encoding name comes from AppSettings.sStringEncoding, so changing that setting can
    ' change the hash of the same text. The output is uppercase hex, 40 characters for SHA-1.
    enc = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
    toenBytes = enc.GetBytes(sData)
    toenBytes = keyGen.ComputeHash(toenBytes)
   
    hashOutput = ""
    For Each hashByte In toenBytes
        hashOutput = hashOutput & hashByte.ToString("x2")
    Next
    
    sOutput = hashOutput.ToUpper
    HashSha1 = sOutput
    Exit Function
    
err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "scrypt.HashSha1.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    HashSha1 = sOutput

End Function


Friend Function HashSha256(ByVal sData As String) As String
On Error GoTo err_

'DEBUG INFO
Dim sCurrent_User           As String = "[" & CStr(Thread.CurrentThread.ManagedThreadId) & "]"

Dim sOutput                 As String
Dim toenBytes()             As Byte
Dim enc                     As System.Text.Encoding
Dim keyGen                  As SHA256CryptoServiceProvider
Dim hashOutput              As String
Dim hashByte                As Byte

    keyGen = New SHA256CryptoServiceProvider
    
    ' Follows the same encoding rule as HashSha1. SHA-256 gives 64 uppercase hex characters.
    enc = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
    toenBytes = enc.GetBytes(sData)
    toenBytes = keyGen.ComputeHash(toenBytes)
   
    hashOutput = ""
    For Each hashByte In toenBytes
        hashOutput = hashOutput & hashByte.ToString("x2")
    Next
    
    sOutput = hashOutput.ToUpper
    HashSha256 = sOutput
    Exit Function
    
err_:
    If Err.Number <> 0 Then
        mydebug.message("a", sCurrent_User & "scrypt.HashSha256.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End If
    HashSha256 = sOutput

End Function


End Class
