Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Checks a one-time passcode against five verification servers queried in parallel. It takes the
''' first usable reply, then accepts it only when the reply's HMAC signature matches the shared
''' secret, the nonce echoes the one sent and the otp echoes the passcode.
''' </summary>
Class yubikey

    Public mydebug As New mydebug
    Private sClientID As String = "YOUR_CLIENT_ID"
    Private sSecretKey As String = ""
    ''' <summary>
    ''' Encrypted form of the shared secret; auth decrypts it into sSecretKey on every call, and
    ''' calcHmac expects that decrypted text to be base64.
    ''' </summary>
    Private sSecretKeyEnc As String = "ENCRYPTED_SECRET_KEY_PLACEHOLDER"
    ''' <summary>
    ''' One host per worker thread: ybs1 queries sServer1, ybs2 queries sServer2, and so on up to
    ''' ybs5.
    ''' </summary>
    Dim sServer1 As String = "api.yubico.com"
    Dim sServer2 As String = "api2.yubico.com"
    Dim sServer3 As String = "api3.yubico.com"
    Dim sServer4 As String = "api4.yubico.com"
    Dim sServer5 As String = "api5.yubico.com"
    ''' <summary>
    ''' Set by auth before the workers start, because ybs1 to ybs5 read it to build their query
    ''' URLs.
    ''' </summary>
    Friend sPasscode As String = ""
    ''' <summary>
    ''' h, t, otp and sl are filled from the reply; nonce holds the value generated by auth, while
    ''' the echoed nonce goes into the local sNonce.
    ''' </summary>
    Dim h As String = ""
    Dim t As String = ""
    Dim otp As String = ""
    Dim nonce As String = ""
    Dim sl As String = ""
    ''' <summary>
    ''' Returned as is when a parsed reply has no status line; because fields persist on the
    ''' instance, it keeps whatever an earlier call set.
    ''' </summary>
    Dim status As String = "Error, Unknown Error"
    ''' <summary>
    ''' Used twice: as the timeout of each web request and as the number of one-second polling
    ''' rounds in auth, so auth waits about 10 seconds at most.
    ''' </summary>
    Dim lTimeout As Long = 10
    ''' <summary>
    ''' Holds whichever worker reply arrived first, while sResponse1 to sResponse5 each hold one
    ''' server's reply.
    ''' </summary>
    Dim sResponse As String = ""
    Dim sResponse1 As String = ""
    Dim sResponse2 As String = ""
    Dim sResponse3 As String = ""
    Dim sResponse4 As String = ""
    Dim sResponse5 As String = ""

    Friend Function auth(yubikeyNumber As String) As String

        sPasscode = yubikeyNumber
        ' Debug output is forced on for every call.
        mydebug.bDebug = True
        ' Any runtime error from here on jumps to ErrorHandler, which returns "Error, " followed
        ' by the error description.
        On Error GoTo ErrorHandler
        Dim sTag = "[" & Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim sNonce As String = ""
        ' Accepts 32 to 48 characters, so a 44-character passcode passes and a 31-character one is
        ' rejected before any network call.
        If sPasscode.Length < 32 OrElse sPasscode.Length > 48 Then
            Return "Error, Incorrect Passcode length"
        End If
        ' Lowercased because it is later compared ordinally with the otp echoed in the reply.
        sPasscode = sPasscode.ToLower()

        'get the Key
        Dim oSecure As New secure
        ' The key returned here decrypts sSecretKeyEnc; if decryption yields something that is not
        ' base64, calcHmac returns Nothing and the hash check fails.
        Dim sKey = oSecure.getkey2("KEY_SEED_PLACEHOLDER")
        Dim oAes As New AesCrypto
        sSecretKey = oAes.DecryptStrStr(sSecretKeyEnc, sKey, True)

        'create nonce
        Dim oScrypt As New scrypt
        ' Stored in a field so all five workers send the same nonce and the echoed value can be
        ' checked against it.
        nonce = oScrypt.Random(40)

        ' Cleared before the threads start, because the polling loop and the workers treat an
        ' empty string as "no reply yet".
        sResponse = ""
        sResponse1 = "" : sResponse2 = "" : sResponse3 = "" : sResponse4 = "" : sResponse5 = ""
        ' Background threads do not keep the process alive if auth returns while a request is
        ' still pending.
        Dim t1 As New Threading.Thread(AddressOf ybs1)
        t1.IsBackground = True
        mydebug.message("a", sTag & "yubikey.auth.starting connection thread to " & sServer1, "")
        t1.Start()
        Dim t2 As New Threading.Thread(AddressOf ybs2)
        t2.IsBackground = True
        mydebug.message("a", sTag & "yubikey.auth.starting connection thread to " & sServer2, "")
        t2.Start()
        Dim t3 As New Threading.Thread(AddressOf ybs3)
        t3.IsBackground = True
        mydebug.message("a", sTag & "yubikey.auth.starting connection thread to " & sServer3, "")
        t3.Start()
        Dim t4 As New Threading.Thread(AddressOf ybs4)
        t4.IsBackground = True
        mydebug.message("a", sTag & "yubikey.auth.starting connection thread to " & sServer4, "")
        t4.Start()
        Dim t5 As New Threading.Thread(AddressOf ybs5)
        t5.IsBackground = True
        mydebug.message("a", sTag & "yubikey.auth.starting connection thread to " & sServer5, "")
        t5.Start()

        'now aggregate the results
        For i = 1 To CInt(lTimeout)
            ' Keeps waiting while no reply contains "OK" and at least one server is still silent.
            ' For example, if only server 2 has answered "status=BAD_OTP", the loop waits; once
            ' any reply contains OK, or all five have answered, it stops.
            If Not (sResponse1.Contains("OK") OrElse sResponse2.Contains("OK") OrElse sResponse3.Contains("OK") OrElse sResponse4.Contains("OK") OrElse sResponse5.Contains("OK")) AndAlso (sResponse1 = "" OrElse sResponse2 = "" OrElse sResponse3 = "" OrElse sResponse4 = "" OrElse sResponse5 = "") Then
                mydebug.message("a", sTag & "yubikey.auth.no response from any servers yet", "")
            Else
                'we have a response
                mydebug.message("a", sTag & "yubikey.auth.############### we have a response, aborting all threads ###############", "")
                ' The remaining workers are aborted once a decision can be made.
                t1.Abort()
                t2.Abort()
                t3.Abort()
                t4.Abort()
                t5.Abort()
                Exit For
            End If
            ' One-second pause per round; after lTimeout rounds the loop ends even if nothing has
            ' arrived.
            Threading.Thread.Sleep(1000)
        Next
        ' If the first reply is not OK, the lowest-numbered server reply that contains OK is taken
        ' instead.
        If sResponse.Contains("OK") = False Then
            mydebug.message("a", "Response is not Ok, Checking Other Responses", "")
            If sResponse1.Contains("OK") Then
                mydebug.message("a", "Taking Response 1", "")
                sResponse = sResponse1
            ElseIf sResponse2.Contains("OK") Then
                mydebug.message("a", "Taking Response 2", "")
                sResponse = sResponse2
            ElseIf sResponse3.Contains("OK") Then
                mydebug.message("a", "Taking Response 3", "")
                sResponse = sResponse3
            ElseIf sResponse4.Contains("OK") Then
                mydebug.message("a", "Taking Response 4", "")
                sResponse = sResponse4
            ElseIf sResponse5.Contains("OK") Then
                mydebug.message("a", "Taking Response 5", "")
                sResponse = sResponse5
            End If
        End If
        mydebug.message("a", sTag & "yubikey.auth.sResponce=" & sResponse, "")
        ' These values are treated as no reply at all; Left(..., 37) matches the error text by its
        ' prefix.
        If sResponse = "" OrElse sResponse = "The operation has timed out" OrElse Left(sResponse, 37) = "The remote name could not be resolved" Then
            auth = "Error no response from Yubico cloud, try manually browsing to https://api.yubico.com/wsapi/2.0/verify"
            Exit Function
        End If
        ' Each reply line is key=value; splitting at the first "=" keeps later "=" in the value,
        ' so "h=abc=" gives key "h" and data "abc=".
        Dim sReturnvars() = Split(sResponse, vbCrLf)
        For Each sLine In sReturnvars
            If sLine <> "" Then
                If InStr(sLine, "=") Then
                    Dim sKeyword = Left(sLine, InStr(sLine, "=") - 1)
                    Dim sData = Mid(sLine, InStr(sLine, "=") + 1)
                    ' Keys not listed here are ignored.
                    Select Case sKeyword
                        Case "h"
                            h = sData
                        Case "t"
                            t = sData
                        Case "otp"
                            otp = sData
                        Case "nonce"
                            sNonce = sData
                        Case "sl"
                            sl = sData
                        Case "status"
                            status = sData
                    End Select
                End If
            End If
        Next

        'do verifiation checks here
        If status = "OK" Then
            'verify the secretkey

            Dim WholeMessage = "nonce=" & nonce & "&otp=" & otp & "&sl=" & sl & "&status=" & status & "&t=" & t
            ' The signed message is nonce, otp, sl, status and t as key=value pairs in that order,
            ' joined by "&". It uses the nonce this call generated, not the echoed one.
            Dim base64 As String = calcHmac(WholeMessage)
            mydebug.message("a", sTag & "yubikey.auth.calulated hash=" & base64, "")
            ' A Nothing result from calcHmac always fails this check, and the comparison is
            ' ordinal, so case matters.
            If base64 IsNot Nothing AndAlso String.Equals(base64, h, StringComparison.Ordinal) Then
                mydebug.message("a", sTag & "yubikey.auth.hash checked out OK", "")
            Else
                mydebug.message("a", sTag & "yubikey.auth.the hash has been tampered with", "")
                auth = "Error return message has been tampered with as hash does not match"
                Exit Function
            End If
            'verify nonce
            If Not String.IsNullOrEmpty(nonce) AndAlso String.Equals(sNonce, nonce, StringComparison.Ordinal) Then
                ' Reached only when a nonce was generated and the reply echoed exactly that value.
                mydebug.message("a", sTag & "yubikey.auth.nonce checked out OK", "")
            Else
                mydebug.message("a", sTag & "yubikey.auth.the nonce has been tampered with", "")
                auth = "Error nonce has been tampered with"
                Exit Function
            End If
            ' The echoed otp must equal the lowercased passcode exactly.
            If Not String.IsNullOrEmpty(otp) AndAlso String.Equals(sPasscode, otp, StringComparison.Ordinal) Then
                mydebug.message("a", sTag & "yubikey.auth.otp checked out OK", "")
            Else
                mydebug.message("a", sTag & "yubikey.auth.the otp has been tampered with", "")
                auth = "Error otp has been tampered with"
                Exit Function
            End If

        End If

        ' If status was anything other than OK, none of the checks above ran and that status is
        ' returned unchanged.
        auth = status
        Exit Function

ErrorHandler:
        ' Returns the error text only when an error number is set.
        If Err.Number Then
            mydebug.message("a", sTag & "yubikey.auth.---------- WARNING ERROR " & Err.Description, "")
            auth = "Error, " & Err.Description
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Base64-decodes the secret, computes HMAC-SHA1 over the ASCII bytes of the message, and
    ''' returns the result as base64. It returns Nothing for an empty key or for any exception, such
    ''' as invalid base64.
    ''' </summary>
    Private Function calcHmac(sMessage As String) As String
        Try
            Dim secretDecoded = Convert.FromBase64String(sSecretKey)
            If secretDecoded.Length = 0 Then
                Return Nothing
            End If
            Using hash As New HMACSHA1(secretDecoded)
                Return Convert.ToBase64String(hash.ComputeHash(Encoding.ASCII.GetBytes(sMessage)))
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends a GET with id, otp and nonce to its server. It writes sResponse only if no other
    ''' worker has filled it yet, and always writes its own slot; ybs2 to ybs5 follow the same
    ''' pattern.
    ''' </summary>
    Private Sub ybs1()
        Dim oWeb As New lorvilin.web
        oWeb.lTimeout = lTimeout
        oWeb.sGetPost = "GET"
        oWeb.sURL = "https://" & sServer1 & "/wsapi/2.0/verify?id=" & sClientID & "&otp=" & sPasscode & "&nonce=" & nonce
        Dim sTemp = oWeb.send(Nothing)
        If sResponse = "" Then
            sResponse = sTemp
        End If
        sResponse1 = sTemp
    End Sub
    Private Sub ybs2()
        Dim oWeb As New lorvilin.web
        oWeb.lTimeout = lTimeout
        oWeb.sGetPost = "GET"
        oWeb.sURL = "https://" & sServer2 & "/wsapi/2.0/verify?id=" & sClientID & "&otp=" & sPasscode & "&nonce=" & nonce
        Dim sTemp = oWeb.send(Nothing)
        If sResponse = "" Then
            sResponse = sTemp
        End If
        sResponse2 = sTemp
    End Sub
    Private Sub ybs3()
        Dim oWeb As New lorvilin.web
        oWeb.lTimeout = lTimeout
        oWeb.sGetPost = "GET"
        oWeb.sURL = "https://" & sServer3 & "/wsapi/2.0/verify?id=" & sClientID & "&otp=" & sPasscode & "&nonce=" & nonce
        Dim sTemp = oWeb.send(Nothing)
        If sResponse = "" Then
            sResponse = sTemp
        End If
        sResponse3 = sTemp
    End Sub
    Private Sub ybs4()
        Dim oWeb As New lorvilin.web
        oWeb.lTimeout = lTimeout
        oWeb.sGetPost = "GET"
        oWeb.sURL = "https://" & sServer4 & "/wsapi/2.0/verify?id=" & sClientID & "&otp=" & sPasscode & "&nonce=" & nonce
        Dim sTemp = oWeb.send(Nothing)
        If sResponse = "" Then
            sResponse = sTemp
        End If
        sResponse4 = sTemp
    End Sub
    Private Sub ybs5()
        Dim oWeb As New lorvilin.web
        oWeb.lTimeout = lTimeout
        oWeb.sGetPost = "GET"
        oWeb.sURL = "https://" & sServer5 & "/wsapi/2.0/verify?id=" & sClientID & "&otp=" & sPasscode & "&nonce=" & nonce
        Dim sTemp = oWeb.send(Nothing)
        If sResponse = "" Then
            sResponse = sTemp
        End If
        sResponse5 = sTemp
    End Sub
    ''' <summary>
    ''' Maps each character through the table to one hex digit, skips characters that are not
    ''' listed, and then converts the hex string to a decimal string. For example, "cccccbcd"
    ''' becomes "00000102", which gives "258".
    ''' </summary>
    Friend Function modHexDecoding(serialNumber As String) As String
        modHexDecoding = ""
        ' Empty input returns an empty string.
        If serialNumber.Length = 0 Then
            modHexDecoding = ""
            Exit Function
        End If
        For i = 1 To serialNumber.Length
            Select Case Mid(serialNumber, i, 1)
                Case "c"
                    modHexDecoding &= "0"
                Case "b"
                    modHexDecoding &= "1"
                Case "d"
                    modHexDecoding &= "2"
                Case "e"
                    modHexDecoding &= "3"
                Case "f"
                    modHexDecoding &= "4"
                Case "g"
                    modHexDecoding &= "5"
                Case "h"
                    modHexDecoding &= "6"
                Case "i"
                    modHexDecoding &= "7"
                Case "j"
                    modHexDecoding &= "8"
                Case "k"
                    modHexDecoding &= "9"
                Case "l"
                    modHexDecoding &= "A"
                Case "n"
                    modHexDecoding &= "B"
                Case "r"
                    modHexDecoding &= "C"
                Case "t"
                    modHexDecoding &= "D"
                Case "u"
                    modHexDecoding &= "E"
                Case "v"
                    modHexDecoding &= "F"
            End Select
        Next
        ' If no character matched, the result stays empty. Up to 16 digits parse as Int64, and 16
        ' digits starting at 8 or above give a negative number.
        If modHexDecoding <> "" Then modHexDecoding = Convert.ToInt64(modHexDecoding, 16).ToString()
    End Function

End Class
