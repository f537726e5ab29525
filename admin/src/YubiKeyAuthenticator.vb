Imports System
Imports System.Web

Imports System.IO.Ports

Imports System.Windows.Forms
Imports System.Threading 'for thread.sleep

Imports System.Xml.XPath
Imports System.Text
Imports HtmlAgilityPack
Imports System.Linq
Imports System.Security.Cryptography

''' <summary>
''' Checks a one-time passcode against five verification servers at once. One worker thread per
''' server writes its reply into shared fields, while Authenticate polls those fields, picks a
''' reply, parses it, and then checks the HMAC signature, the nonce and the echoed otp. All state
''' lives in instance fields, so one instance should serve only one Authenticate call at a time.
''' </summary>
Class YubiKeyAuthenticator
    Public mydebug As New dratavan.mydebug

    ''' <summary>
    ''' Sent as the id query parameter by every worker.
    ''' </summary>
    Dim sClientID As String = "<YUBICO_CLIENT_ID>"
    Dim sSecretKey As String = ""
    ''' <summary>
    ''' Decrypted into sSecretKey on each Authenticate call. ComputeSignature then base64-decodes it
    ''' as the HMAC key.
    ''' </summary>
    Dim sSecretKeyEnc As String = "<ENCRYPTED_API_SECRET>"
    ''' <summary>
    ''' Each of the five hosts has its own worker (ybs1 to ybs5) and its own reply slot (sResponse1
    ''' to sResponse5).
    ''' </summary>
    Dim sServer1 As String = "api.yubico.com"
    Dim sServer2 As String = "api2.yubico.com"
    Dim sServer3 As String = "api3.yubico.com"
    Dim sServer4 As String = "api4.yubico.com"
    Dim sServer5 As String = "api5.yubico.com"

    ''' <summary>
    ''' Set by Authenticate, then lowercased. The workers read it to build their URLs.
    ''' </summary>
    Friend sPasscode As String = ""

    ''' <summary>
    ''' h, t, otp, sl and status are filled from the parsed reply and are not reset at the start of
    ''' a call. A line missing from a reply therefore leaves the value from an earlier call on the
    ''' same instance.
    ''' </summary>
    Dim h As String = ""
    Dim t As String = ""
    Dim otp As String = ""
    Dim nonce As String = ""
    Dim sl As String = ""
    Dim status As String = "Error, Unknown Error"

    ''' <summary>
    ''' Serves twice: as the web request timeout, and as the number of one-second polls in
    ''' Authenticate. With 10 the wait ends after about ten seconds.
    ''' </summary>
    Dim lTimeout As Long = 10

    ''' <summary>
    ''' Holds whichever worker reply arrives first while this field is still empty. The numbered
    ''' fields each keep one server's reply.
    ''' </summary>
    Dim sResponse As String = ""

    Dim sResponse1 As String = ""
    Dim sResponse2 As String = ""
    Dim sResponse3 As String = ""
    Dim sResponse4 As String = ""
    Dim sResponse5 As String = ""


    ''' <summary>
    ''' Returns the reply's status, such as "OK", or a message starting with "Error".
    ''' </summary>
    Friend Function Authenticate(ByVal yubikeyNumber As String) As String
        sPasscode = yubikeyNumber

        dratavan.mydebug.bDebug = True

        ' Any runtime error jumps to L5, which returns "Error, " followed by the error
        ' description.
        On Error GoTo L5

        Dim sLogPrefix As String = "[" + Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim xe As String = ""

        ' Only lengths 32 to 48 go on. For example, a 44-character passcode passes, and a
        ' 30-character one returns at once.
        If sPasscode.Length < 32 Or sPasscode.Length > 48 Then
            Return "Error, Incorrect Passcode length"
        End If


        ' Lowercased before the workers send it. The later sPasscode = otp check compares this
        ' lowercased form.
        sPasscode = sPasscode.ToLower

        Dim secure As New dratavan.secure

        Dim WINKEY As String = secure.getkey2("<KEY_ID>")
        Dim aes As New dratavan.AesCipher

        ' The decryption key comes from secure.getkey2. The result must be valid base64, or
        ' ComputeSignature returns "" and every OK reply fails the hash check.
        sSecretKey = aes.DecryptStrStr(sSecretKeyEnc, WINKEY, True)

        Dim scrypt As New dratavan.scrypt

        ' A fresh nonce for each call. It is sent in every URL and must come back unchanged in the
        ' reply.
        nonce = scrypt.Random(40)

        ' Cleared before any thread starts, because each worker claims sResponse only while it is
        ' still empty.
        sResponse = ""
        sResponse1 = "" : sResponse2 = "" : sResponse3 = "" : sResponse4 = "" : sResponse5 = ""

        '***********************
        'SERVER 1
        '***********************
        Dim t1 As New System.Threading.Thread(AddressOf ybs1)
        ' Background threads do not keep the process alive if one is still waiting on its server.
        t1.IsBackground = True
        mydebug.message("a", sLogPrefix + "yubikey.auth.starting connection thread to " + sServer1, "")
        t1.Start()

        '***********************
        'SERVER 2
        '***********************
        Dim t2 As New System.Threading.Thread(AddressOf ybs2)
        t2.IsBackground = True
        mydebug.message("a", sLogPrefix + "yubikey.auth.starting connection thread to " + sServer2, "")
        t2.Start()

        '***********************
        'SERVER 3
        '***********************
        Dim t3 As New System.Threading.Thread(AddressOf ybs3)
        t3.IsBackground = True
        mydebug.message("a", sLogPrefix + "yubikey.auth.starting connection thread to " + sServer3, "")
        t3.Start()

        '***********************
        'SERVER 4
        '***********************
        Dim t4 As New System.Threading.Thread(AddressOf ybs4)
        t4.IsBackground = True
        mydebug.message("a", sLogPrefix + "yubikey.auth.starting connection thread to " + sServer4, "")
        t4.Start()

        '***********************
        'SERVER 5
        '***********************
        Dim t5 As New System.Threading.Thread(AddressOf ybs5)
        t5.IsBackground = True
        mydebug.message("a", sLogPrefix + "yubikey.auth.starting connection thread to " + sServer5, "")
        t5.Start()

        '******************************************************************
        'wait for a response or a timeout
        '******************************************************************
        Dim i As Integer
        ' Polls once a second. It stops early when any raw reply contains "OK" or when all five
        ' threads have finished. Example: server 3 answers OK after 2.3 s, so polls at 0, 1 and 2
        ' s see nothing and the poll at 3 s aborts the threads.
        For i = 1 To lTimeout
            If Not (sResponse1 + sResponse2 + sResponse3 + sResponse4 + sResponse5).Contains("OK") AndAlso (t1.IsAlive OrElse t2.IsAlive OrElse t3.IsAlive OrElse t4.IsAlive OrElse t5.IsAlive) Then
                'no ok response yet and servers still answering
                mydebug.message("a", sLogPrefix + "yubikey.auth.no response from any servers yet", "")

            Else
                'got a response from one of the servers
                mydebug.message("a", sLogPrefix + "yubikey.auth.############### we have a response, aborting all threads ###############", "")
                ' Aborting ends the workers still waiting, so their late replies cannot overwrite
                ' the slots read below.
                t1.Abort()
                t2.Abort()
                t3.Abort()
                t4.Abort()
                t5.Abort()
                Exit For
            End If
            Thread.Sleep(1000)
        Next

        '******************************************************************
        'the chances are that we will not get a response from all 5 at
        'the same time, so for ok respones we check all 5 are responses
        'we take the ok response over that of another server
        '******************************************************************
        If sResponse.Contains("OK") = False Then

            mydebug.message("a", "Response is not Ok, Checking Other Responses", "")

            If sResponse1.Contains("OK") Then
                mydebug.message("a", "Taking Response 1", "")
                sResponse = sResponse1
            Else
                If sResponse2.Contains("OK") Then
                    mydebug.message("a", "Taking Response 2", "")
                    sResponse = sResponse2
                Else
                    If sResponse3.Contains("OK") Then
                        mydebug.message("a", "Taking Response 3", "")
                        sResponse = sResponse3
                    Else
                        If sResponse4.Contains("OK") Then
                            mydebug.message("a", "Taking Response 4", "")
                            sResponse = sResponse4
                        Else
                            If sResponse5.Contains("OK") Then
                                mydebug.message("a", "Taking Response 5", "")
                                sResponse = sResponse5
                            End If
                        End If
                    End If
                End If
            End If
        End If

        mydebug.message("a", sLogPrefix + "yubikey.auth.sResponce=" + sResponse, "")

        ' Covers no reply at all and two transport failures returned as text by web.send. The 37
        ' is exactly the length of "The remote name could not be resolved".
        If sResponse = "" Or sResponse = "The operation has timed out" Or Left(sResponse, 37) = "The remote name could not be resolved" Then
            Dim sErr As String
            sErr = "Error no response from Yubico cloud, try manually browsing to https://api.yubico.com/wsapi/2.0/verify"
            Return sErr

        End If

        ' The reply is parsed as lines of key=value, split at the first "=" only. For example,
        ' "h=ab+c=" gives key "h" and value "ab+c=", so base64 padding survives.
        Dim a() As String = Split(sResponse, vbNewLine)

        For Each s As String In a
            If s <> "" Then
                If InStr(s, "=") Then
                    Dim ss0 As String = Left(s, InStr(s, "=") - 1)
                    Dim ss1 As String = Mid(s, InStr(s, "=") + 1)

                    Select Case ss0
                        Case "h"
                            h = ss1
                        Case "t"
                            t = ss1
                        Case "otp"
                            otp = ss1
                        ' The echoed nonce goes into xe, so the nonce field still holds the sent
                        ' value for the signature and the comparison.
                        Case "nonce"
                            xe = ss1
                        Case "sl"
                            sl = ss1
                        Case "status"
                            status = ss1
                    End Select
                End If
            End If
        Next

        ' Only an OK status is verified. Any other status is returned unchanged without a
        ' signature check.
        If status = "OK" Then
            '******************************************************************
            'check the nonce has not been tampered with
            'check the hash has not been tampered with
            '******************************************************************
            Dim sigdatain As String = "nonce=" + nonce + "&otp=" + otp + "&sl=" + sl + "&status=" + status + "&t=" + t

            Dim hash As String = ""
            hash = ComputeSignature(sigdatain)

            mydebug.message("a", sLogPrefix + "yubikey.auth.calulated hash=" + hash, "")

            ' The hash <> "" guard stops a failed signature computation from matching a reply that
            ' has no h line.
            If hash <> "" AndAlso hash = h Then
                mydebug.message("a", sLogPrefix + "yubikey.auth.hash checked out OK", "")
            Else
                mydebug.message("a", sLogPrefix + "yubikey.auth.the hash has been tampered with", "")
                Return "Error return message has been tampered with as hash does not match"
            End If

            If xe = nonce Then
                mydebug.message("a", sLogPrefix + "yubikey.auth.nonce checked out OK", "")
            Else
                mydebug.message("a", sLogPrefix + "yubikey.auth.the nonce has been tampered with", "")
                Return "Error nonce has been tampered with"
            End If
            'If otp in return is different to otp sent then return error
            If sPasscode = otp Then
                mydebug.message("a", sLogPrefix + "yubikey.auth.otp checked out OK", "")
            Else
                mydebug.message("a", sLogPrefix + "yubikey.auth.the otp has been tampered with", "")
                Return "Error otp has been tampered with"
            End If

        End If

        Return status

' Control reaches this label only through On Error, since every path above ends in Return.
L5:
        If Err.Number <> 0 Then
            mydebug.message("a", sLogPrefix + "yubikey.auth.---------- WARNING ERROR " + Err.Description, "")
            Return "Error, " + Err.Description
        End If

        Return Authenticate
    End Function

    ''' <summary>
    ''' Computes HMAC-SHA1 over the ASCII bytes of the text, keyed with the base64-decoded
    ''' sSecretKey, and returns it in base64 to compare with h. Any exception, such as a key that is
    ''' not base64, gives "".
    ''' </summary>
    Private Function ComputeSignature(ByVal sigdatain As String) As String
        Try
            Using mySHA1 As New HMACSHA1(Convert.FromBase64String(sSecretKey))
                Dim data() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(sigdatain)
                Return Convert.ToBase64String(mySHA1.ComputeHash(data))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Sends one GET verify request to server 1 with id, otp and nonce. It stores the reply in
    ''' sResponse1 and also in sResponse if no reply has arrived yet. ybs2 to ybs5 do the same for
    ''' their own host and slot.
    ''' </summary>
    Private Sub ybs1()
        Dim web As New web
        web.lTimeout = lTimeout
        web.sGetPost = "GET"
        web.sURL = "https://" + sServer1 + "/wsapi/2.0/verify?id=" + sClientID + "&otp=" + sPasscode + "&nonce=" + nonce
        Dim s As String = web.send(Nothing)

        'send 1st response, set to global, we dont have a default yet
        If sResponse = "" Then
            sResponse = s
        End If

        sResponse1 = s
    End Sub

    ''' <summary>
    ''' Same as ybs1, for server 2 and sResponse2.
    ''' </summary>
    Private Sub ybs2()
        Dim web As New web
        web.lTimeout = lTimeout
        web.sGetPost = "GET"
        web.sURL = "https://" + sServer2 + "/wsapi/2.0/verify?id=" + sClientID + "&otp=" + sPasscode + "&nonce=" + nonce
        Dim s As String = web.send(Nothing)

        'send 1st response, set to global, we dont have a default yet
        If sResponse = "" Then
            sResponse = s
        End If

        sResponse2 = s
    End Sub

    ''' <summary>
    ''' Same as ybs1, for server 3 and sResponse3.
    ''' </summary>
    Private Sub ybs3()
        Dim web As New web
        web.lTimeout = lTimeout
        web.sGetPost = "GET"
        web.sURL = "https://" + sServer3 + "/wsapi/2.0/verify?id=" + sClientID + "&otp=" + sPasscode + "&nonce=" + nonce
        Dim s As String = web.send(Nothing)

        'send 1st response, set to global, we dont have a default yet
        If sResponse = "" Then
            sResponse = s
        End If

        sResponse3 = s
    End Sub

    ''' <summary>
    ''' Same as ybs1, for server 4 and sResponse4.
    ''' </summary>
    Private Sub ybs4()
        Dim web As New web
        web.lTimeout = lTimeout
        web.sGetPost = "GET"
        web.sURL = "https://" + sServer4 + "/wsapi/2.0/verify?id=" + sClientID + "&otp=" + sPasscode + "&nonce=" + nonce
        Dim s As String = web.send(Nothing)

        'send 1st response, set to global, we dont have a default yet
        If sResponse = "" Then
            sResponse = s
        End If

        sResponse4 = s
    End Sub

    ''' <summary>
    ''' Same as ybs1, for server 5 and sResponse5.
    ''' </summary>
    Private Sub ybs5()
        Dim web As New web
        web.lTimeout = lTimeout
        web.sGetPost = "GET"
        web.sURL = "https://" + sServer5 + "/wsapi/2.0/verify?id=" + sClientID + "&otp=" + sPasscode + "&nonce=" + nonce
        Dim s As String = web.send(Nothing)

        'send 1st response, set to global, we dont have a default yet
        If sResponse = "" Then
            sResponse = s
        End If

        sResponse5 = s
    End Sub

    ''' <summary>
    ''' Maps each character through the table below to a hex digit, then returns the hex number as a
    ''' decimal string. Example: "cbdf" becomes "0124", which is 0x124, giving "292".
    ''' </summary>
    Friend Function modHexDecoding(ByVal serialNumber As String) As String
        Dim finalSerialNumber As String
        finalSerialNumber = ""

        If serialNumber.Length = 0 Then Return ""
        Dim stLen As Integer = serialNumber.Length

        'convert each string charecter to a number
        For i = 1 To stLen
            ' Matching is case-sensitive. Characters missing from the table, uppercase letters
            ' included, are dropped without a digit.
            Select Case Mid(serialNumber, i, 1)
                Case "c"
                    finalSerialNumber = finalSerialNumber + "0"
                Case "b"
                    finalSerialNumber = finalSerialNumber + "1"
                Case "d"
                    finalSerialNumber = finalSerialNumber + "2"
                Case "e"
                    finalSerialNumber = finalSerialNumber + "3"
                Case "f"
                    finalSerialNumber = finalSerialNumber + "4"
                Case "g"
                    finalSerialNumber = finalSerialNumber + "5"
                Case "h"
                    finalSerialNumber = finalSerialNumber + "6"
                Case "i"
                    finalSerialNumber = finalSerialNumber + "7"
                Case "j"
                    finalSerialNumber = finalSerialNumber + "8"
                Case "k"
                    finalSerialNumber = finalSerialNumber + "9"
                Case "l"
                    finalSerialNumber = finalSerialNumber + "A"
                Case "n"
                    finalSerialNumber = finalSerialNumber + "B"
                Case "r"
                    finalSerialNumber = finalSerialNumber + "C"
                Case "t"
                    finalSerialNumber = finalSerialNumber + "D"
                Case "u"
                    finalSerialNumber = finalSerialNumber + "E"
                Case "v"
                    finalSerialNumber = finalSerialNumber + "F"
            End Select

        Next

        ' Empty input, or input with no mapped characters, returns "".
        If finalSerialNumber = "" Then Return ""
        ' More than 16 hex digits overflow Int64 and throw.
        Return Convert.ToInt64(finalSerialNumber, 16).ToString()
    End Function
End Class
