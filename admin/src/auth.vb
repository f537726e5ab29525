Imports System.Threading
Imports System.Security.Cryptography

Partial Friend Class Authenticator

    ''' <summary>
    ''' Each member has an explicit value, so reordering the members does not change their numbers.
    ''' </summary>
    Public Enum eMode
        ONETIME = 0
        THREECODES = 1
        DAYCODE = 2
        TemporaryPassword = 3
        STATICPW = 4
        REALTIME = 5
        SOFTTOKEN = 6
        VOICECALL = 7
        NONE = 8

    End Enum


    Private softtoken As softtoken
    Private secommon As secommon
    Private envm As EnvironmentConfig

    ''' <summary>
    ''' Used as the agent address. PushInit writes it into the time data and the audit messages
    ''' quote it as ClientIP.
    ''' </summary>
    Friend sRemoteIPAddress As String
    ''' <summary>
    ''' The directory entry whose SEB, SEC and SEF values (indexes 11, 12 and 15) carry the push
    ''' exchange.
    ''' </summary>
    Friend UserDn As String
    ''' <summary>
    ''' Used as the user's address. PushInit appends it to the random id, and the audit messages
    ''' quote it as RemoteID.
    ''' </summary>
    Friend sRemoteID As String

    Private sReturn As String
    Private sUserIDFQ As String

    ''' <summary>
    ''' Rebuilds the expected key as "SE" plus oCrypt.HashSha1 of the stored key joined with
    ''' seldap.sKey. It then compares that with the received key cut to the same length. Any error
    ''' returns False.
    ''' </summary>
    Friend Function checksessionkey(ByVal sStoredSessionKey As String, ByVal sReceivedSessionKey As String) As Boolean
        On Error GoTo failsafesessionkey


        Dim sStoredHash As String = "SE" & Me.oCrypt.HashSha1(sStoredSessionKey & Me.seldap.sKey)

        Call Me.mydebug.message("a", "auth.checksessionkey.Hash of Existing Stored SessionKey computed, length=" & Len(sStoredHash), "")

        Call Me.mydebug.message("a", "auth.checksessionkey.Received SessionKey, length=" & Len(sReceivedSessionKey), "")

        ' Characters past the expected length are dropped. A received key with trailing extra text
        ' still matches if its start is right.
        sReceivedSessionKey = Left(sReceivedSessionKey, sStoredHash.Length)

        Call Me.mydebug.message("a", "auth.checksessionkey.Received SessionKey cleaned up, length=" & Len(sReceivedSessionKey), "")

        ' When checking is disabled, every key is accepted, even after the truncation above.
        If AppEnvironment.bDisableSessionKeyChecking = False Then
            If sStoredHash <> sReceivedSessionKey Then
                Call Me.mydebug.message("a", "auth.checksessionkey.Session Key Incorrect", "")
                Call Me.log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Session Key Incorrect Passcode Must Have Been Intercepted or Tampered ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                Return False
            Else
                Call Me.mydebug.message("a", "auth.checksessionkey.Session Key OK", "")
                Return True
            End If
        Else
            Call Me.mydebug.message("a", "auth.checksessionkey.skipping session key checking", "")
            Return True
        End If

failsafesessionkey:
        If Err.Number <> 0 Then
            Call Me.mydebug.message("a", "auth.checksessionkey.---------- WARNING ERROR " & Err.Description, "")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Starts a push approval. It loads token info, writes a fresh challenge (SEB), an empty SEC
    ''' and a timestamp (SEF) for UserDn, reads the push data and sends the push. It returns False
    ''' when the user has no phone type or push data.
    ''' </summary>
    Friend Function PushInit(ByRef sPasscodes As String) As Boolean
        On Error GoTo failsafeonlinepushinit
        'calling this will send push notice to users phone
        Call Me.mydebug.message("a", "auth.PushInit.----------------- called -------------------", "")

        Me.softtoken.sPasscodes = sPasscodes
        ' Reset before GetInfo, so the None check below sees only what GetInfo sets for this user.
        Me.softtoken.OneSwipeOnline = softtoken.PhoneType.None
        Dim Status As String = Me.softtoken.GetInfo
        If Left(Status, 3) = "ERR" Then
            Call Me.mydebug.message("a", "auth.PushInit.error geting one swipe online phone type skipping one swipe online", "")
            Return False ' send back false so we do not execute the error in the html and we still use the passcodes on the account
        End If

        If Me.softtoken.OneSwipeOnline = softtoken.PhoneType.None Then
            Call Me.mydebug.message("a", "auth.PushInit.This user has no phone type set skipping one swipe online", "")
            Return False
        End If

        'generates 16 bytes random token
        Dim bytSEBData As Byte() = New Byte(15) {}
        ' Sixteen random non-zero bytes form the challenge id that PushCheck later reads back from
        ' SEB.
        RandomNumberGenerator.Create().GetNonZeroBytes(bytSEBData)

        'SEB data 2 is going to have the random id followed by the remote ip address
        '         16 bytes for random id and 4 bytes for ip address

        Call Me.mydebug.message("a", "auth.PushInit.Remote User IP Address=" & sRemoteID, "")

        If InStr(sRemoteID, ".") > 0 Then
            Dim tmp As String() = Split(sRemoteID, ".")
            If UBound(tmp) <> 3 Then
                Call Me.mydebug.message("a", "auth.PushInit.invalid remote users IP Address data, doesn't have 3 dots ignoring", "")
            Else
                ReDim Preserve bytSEBData(19)
                bytSEBData(16) = tmp(0)
                bytSEBData(17) = tmp(1)
                bytSEBData(18) = tmp(2)
                bytSEBData(19) = tmp(3)
            End If

        Else
            Call Me.mydebug.message("a", "auth.PushInit.invalid or no remote user IP address, not appending it", "")

        End If

        Dim sSEBData_base64 As String = Convert.ToBase64String(bytSEBData)
        Call Me.mydebug.message("a", "auth.PushInit.SEB Data=" & sSEBData_base64, "")

        ' SEByteTimeCreate encodes the current UTC time. PushCheckTimeout decodes it again with
        ' SEByteTimeGet.
        Dim bytSEFData As Byte() = Me.secommon.SEByteTimeCreate(DateTime.UtcNow)
        'This time should also have the remote users ip address so the agent can validate they are logged in
        'from the same location where the challange was performed based on IP address.
        Call Me.mydebug.message("a", "auth.PushInit.Agent (RADIUS) IP Address=" & sRemoteIPAddress, "")

        If InStr(sRemoteIPAddress, ".") > 0 Then
            Dim tmp As String() = Split(sRemoteIPAddress, ".")
            If UBound(tmp) <> 3 Then
                Call Me.mydebug.message("a", "auth.PushInit.invalid agent client address data, doesn't have 3 dots ignoring", "")
            Else
                ' Resizing to 8 bytes puts the agent address octets at indexes 4 to 7.
                ReDim Preserve bytSEFData(7)
                bytSEFData(4) = tmp(0)
                bytSEFData(5) = tmp(1)
                bytSEFData(6) = tmp(2)
                bytSEFData(7) = tmp(3)
            End If

        Else
            Call Me.mydebug.message("a", "auth.PushInit.invalid or no agent IP address, not appending it", "")

        End If

        Dim sSEFData_base64 As String = Convert.ToBase64String(bytSEFData)

        Call Me.mydebug.message("a", "auth.PushInit.SEF Data=" & sSEFData_base64, "")

        Call Me.mydebug.message("a", "auth.PushInit.writing push challange data to SEB and SEF, clearing SEC", "")

        ' Writes SEB (11) and SEF (15) and clears SEC (12) in one call. PushCheck treats a
        ' non-empty SEC as the answer, so clearing it here drops any earlier reply.
        Me.seldap.setthreepropertymulti(UserDn, seldap.sLdapAttribute2, 11, sSEBData_base64, False, 12, "", False, 15, sSEFData_base64, True)

        'get the push data
        Dim bCompress As Boolean = Me.softtoken.bCompressPushData
        ' Reads from seldap.sDN, not UserDn, so both must name the same user.
        Dim sReturnB As String = Me.seldap.getpushdata(Me.seldap.sDN, bCompress)

        Call Me.mydebug.message("a", "auth.PushInit.push user_data:" & sReturnB, "")

        If sReturnB.Length = 0 Then
            Call Me.mydebug.message("a", "auth.PushInit.This user no push data", "")
            Return False
        End If

        ' The push goes out only when the seed hash is non-empty, but the method still returns
        ' True either way.
        Dim totp_id As String = lorvilin.softtoken.GenerateSeedHash(Me.softtoken.bytSeed, "", -1, -1)
        Call Me.mydebug.message("a", "auth.PushInit.token id:" & sReturnB, "")

        If totp_id.Length > 0 Then
            Call sendauthpush(Me.softtoken.OneSwipeOnline, sReturnB, totp_id)
        End If
        Return True


' Resume Next continues after the failing statement, so later steps still run after an error.
failsafeonlinepushinit:

        If Err.Number <> 0 Then
            Call Me.mydebug.message("a", "auth.PushInit.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Waits for the phone's answer in SEC, then checks its age and verifies the passcode against
    ''' the challenge. It returns True only on acceptance. bTimedOut is set when no answer arrives
    ''' or the push has expired.
    ''' </summary>
    Friend Function PushCheck(ByRef sPasscodes As String, ByRef bTimedOut As Boolean) As Boolean
        On Error GoTo failsafeonlinepushcheck
        'calling it will check if the push has arrived
        Dim sData As String = ""

        Dim i As Integer
        Dim bHasPushData As Boolean = False
        ' Polls twice per unit of iOneSwipeOnlineTimeout at 500 ms each. A value of 30 gives 60
        ' polls, about 30 seconds.
        For i = 1 To Me.envm.iOneSwipeOnlineTimeout * 2
            Call Me.mydebug.message("a", "auth.PushCheck.checking for push data", "")
            Dim sLDAP_RETURN As String = ""
            ' Cleared before each read, so a value left from an earlier read is not taken as the
            ' phone's answer.
            Me.seldap.LDAPValue = ""
            ' Reads SEC (12) into LDAPValue and SEF (15) into LDAPValue2. Both are used below.
            sLDAP_RETURN = Me.seldap.gettwopropertymulti(UserDn, seldap.sLdapAttribute2, 12, True, 15, True)
            Call Me.mydebug.message("a", "auth.PushCheck.SEC returned " & sLDAP_RETURN, "")
            If sLDAP_RETURN = "OK" AndAlso Me.seldap.LDAPValue <> "" Then
                Call Me.mydebug.message("a", "auth.PushCheck.----- DATA FOUND -----", "")
                sData = Me.seldap.LDAPValue
                bHasPushData = True
                Exit For
            Else
                Call Me.mydebug.message("a", "auth.PushCheck.sleeping for 500 miliseconds", "")
                Thread.Sleep(500) 'Sleeps server side for 500 miliseconds, sleep in client side is implemented by returning false.
            End If
        Next

        If bHasPushData = True Then


            Call Me.mydebug.message("a", "auth.PushCheck.Push Data=" & sData, "")


            ' A deny answer clears all three values, so a later check starts with no pending push.
            If Left(sData, 4) = "DENY" Then
                Call Me.mydebug.message("a", "auth.PushCheck.DENY button pressed", "")
                Call Me.log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Oneswipe Online Push Deny Button Pressed From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                Call Me.mydebug.message("a", "auth.PushCheck.clearing SEB SEC and SEF", "")
                Me.seldap.setthreepropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False, 15, "", False)
                Return False
            End If

            'The stored SEC data has the session id followed by a space and the seed_id
            Dim sLdapReceivedSessionID As String = Left(sData, (InStr(sData, " ") - 1)) ' we do not even touch this it has to match on next call 
            Dim sSeedHash As String = Mid(sData, InStr(sData, " ") + 1) 'seed hash is used to find the account to use when more than one account is associated to the hash

            If Me.seldap.LDAPValue2 = "" Then
                Call Me.mydebug.message("a", "auth.PushCheck.softtoken returned error " & sReturn, "")
                Call Me.log.Add(AuditLog.MessageType.Fatal, sUserIDFQ, "ERROR No OneSwipe Online Push Sent Time Found", AuditLog.AlertType.None)
                Return False 'if we do not have an error token fail
            End If
            ' Expiry is measured from the sent time in SEF, not from the start of this poll.
            If Me.PushCheckTimeout(UserDn, Me.seldap.LDAPValue2) = False Then
                'time out happened
                bTimedOut = True
                Return False
            End If

            'clear the push data, this is not ldap_value2
            Me.seldap.LDAPValue = ""
            ' Reads SEB (11), the challenge that PushInit wrote, into LDAPValue.
            sReturn = Me.seldap.getonepropertymulti(UserDn, seldap.sLdapAttribute2, 11, False)
            'erase PUSH data
            Dim BytRandomIDfromtPCBytea As Byte() = Convert.FromBase64String(Me.seldap.LDAPValue)
            'Clear the seed_id_hash data and just leave the random id
            ReDim Preserve BytRandomIDfromtPCBytea(15)

            'keep in mind the challage has expanded to 16 bytes.
            Me.softtoken.bIncludeChallange = True
            ' The challenge and the next-token permission must be set before GetInfo and
            ' checkpasscode, which use them.
            Me.softtoken.bytChallange = BytRandomIDfromtPCBytea
            Me.softtoken.bAllowNextToken = True
            Me.softtoken.sPasscodes = sPasscodes
            sReturn = Me.softtoken.GetInfo()
            If Left(sReturn, 2) <> "OK" Then
                Call Me.mydebug.message("a", "auth.PushCheck.softtoken returned error " & sReturn, "")
                ' The softtoken error is kept in sStatus so the caller can see it, such as a
                ' next-token request.
                sStatus = sReturn 'we need to return sReturn so the html in the client can detect next token
                Return False
            End If

            sReturn = ""

            ' The session id from the answer is checked as the passcode. A result not starting
            ' with "OK" returns False without clearing the three values.
            sReturn = Me.softtoken.checkpasscode(sLdapReceivedSessionID)
            If Left(sReturn, 2) <> "OK" Then
                Call Me.mydebug.message("a", "auth.PushCheck.softtoken returned error " & sReturn, "")
                Return False
            End If
            If sReturn = "OK,Accepted" Then
                Call Me.mydebug.message("a", "auth.PushCheck.Passcode OK", "")
                Call Me.log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted from Oneswipe Online Push ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)

                Call Me.mydebug.message("a", "auth.PushCheck.clearing SEB SEC and SEF", "")
                Me.seldap.setthreepropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False, 15, "", False)

                Return True
            End If


            ' checknexttoken receives the seed hash from the answer. Every outcome of this branch
            ' clears the three values.
            If sReturn = "OK,NextToken" Then
                Call Me.mydebug.message("a", "auth.PushCheck.Next Token Required", "")

                sReturn = ""
                sReturn = Me.softtoken.checknexttoken(sSeedHash)
                If Left(sReturn, 2) <> "OK" Then
                    Call Me.mydebug.message("a", "auth.PushCheck.softtoken returned error " & sReturn, "")
                    Return False
                End If
                If sReturn = "OK,Accepted" Then
                    Call Me.mydebug.message("a", "auth.PushCheck.Passcode OK", "")
                    Call Me.log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted from Oneswipe Online Push ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    Call Me.mydebug.message("a", "auth.PushCheck.clearing SEB SEC and SEF", "")
                    Me.seldap.setthreepropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False, 15, "", False)
                    Return True
                Else
                    Call Me.mydebug.message("a", "auth.PushCheck.Next Token Code Incorrect", "")
                    Call Me.log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Next Token Code from Oneswipe Online Push Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    Call Me.mydebug.message("a", "auth.PushCheck.clearing SEB SEC and SEF", "")
                    Me.seldap.setthreepropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False, 15, "", False)
                    Return False
                End If
            End If

            If sReturn = "OK,Denied,AlreadyUsed" Then
                Call Me.mydebug.message("a", "auth.PushCheck.One Time Passcode Already Used", "")
                Call Me.log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Oneswipe Online Push Code Already Used Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                Call Me.mydebug.message("a", "auth.PushCheck.clearing SEB SEC and SEF", "")
                Me.seldap.setthreepropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False, 15, "", False)
                Return False
            End If

            ' Any other OK result, apart from those handled above, counts as a wrong code.
            Call Me.mydebug.message("a", "auth.PushCheck.One Time Passcode Bad", "")
            Call Me.log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Online Push Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
            Call Me.mydebug.message("a", "auth.PushCheck.clearing SEB SEC and SEF", "")
            Me.seldap.setthreepropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False, 15, "", False)
            Return False
        Else
            Call Me.mydebug.message("a", "auth.PushCheck.timed out returning False", "")
            bTimedOut = True
            Return False
        End If

failsafeonlinepushcheck:
        If Err.Number <> 0 Then
            Call Me.mydebug.message("a", "auth.PushCheck.---------- WARNING ERROR " & Err.Description, "")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True while now is before the SEF time plus iOneSwipeOnlineExpire minutes. Example:
    ''' sent at 10:00 with expire 2 gives True at 10:01:59, and False with all three values cleared
    ''' at exactly 10:02:00. Bad base64 or decoding errors return False.
    ''' </summary>
    Friend Function PushCheckTimeout(ByRef dn As String, ByRef SEF As String) As Boolean
        On Error GoTo failsafeonlinepushchecktimeout
        'used to check if the push has timed out

        Call Me.mydebug.message("a", "auth.PushCheckTimeout.begin: dn:" & dn, "")

        Dim bytSEF As Byte() = Convert.FromBase64String(SEF)
        Call Me.mydebug.message("a", "auth.PushCheckTimeout.ldap bytes: len:" & bytSEF.Length.ToString & " data:" & BitConverter.ToString(bytSEF), "")

        Dim tPushSentUTC As DateTime
        tPushSentUTC = Me.secommon.SEByteTimeGet(bytSEF)
        Call Me.mydebug.message("a", "auth.PushCheckTimeout.Push Sent Time=" & tPushSentUTC.ToString, "")

        'compute new date and time
        Dim tPushSentUTCPlusTimeOut As DateTime = tPushSentUTC.AddMinutes(Me.envm.iOneSwipeOnlineExpire)
        Call Me.mydebug.message("a", "auth.PushCheckTimeout.Stored Time Plus Timeout=" & tPushSentUTCPlusTimeOut.ToString, "")

        Dim tNowUTC As DateTime = DateTime.UtcNow
        Call Me.mydebug.message("a", "auth.PushCheckTimeout.Current Time=" & tNowUTC.ToString, "")

        If Date.Compare(tNowUTC, tPushSentUTCPlusTimeOut) < 0 Then
            Call Me.mydebug.message("a", "auth.PushCheckTimeout.OneSwipe Push has not expired", "")
        Else
            Call Me.mydebug.message("a", "auth.PushCheckTimeout.OneSwipe Push Expired", "")
            Call Me.log.Add(AuditLog.MessageType.Warning, sUserIDFQ, "OneSwipe Online Push Expired From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)

            Call Me.mydebug.message("a", "auth.PushCheckTimeout.clearing SEB SEC and SEF", "")
            Me.seldap.setthreepropertymulti(dn, seldap.sLdapAttribute2, 11, "", False, 12, "", False, 15, "", False)
            Call Me.mydebug.message("a", "auth.PushCheckTimeout.end: False", "")
            Return False
        End If
        Call Me.mydebug.message("a", "auth.PushCheckTimeout.end: True", "")
        Return True

failsafeonlinepushchecktimeout:
        If Err.Number <> 0 Then
            Call Me.mydebug.message("a", "auth.PushCheckTimeout.---------- WARNING ERROR " & Err.Description, "")
            Return False
        End If

    End Function

End Class

Public Class byteutils

    Friend Enum ByteOrder
        LittleEndian
        BigEndian
    End Enum


    ''' <summary>
    ''' Turns an even-length hex string into bytes. For example, "0AFF" gives {10, 255}. Empty,
    ''' odd-length, non-hex or null input returns Nothing.
    ''' </summary>
    Friend Shared Function HexStringToByteArray(str As String) As Byte()
        Try
            If str.Length <> 0 AndAlso str.Length Mod 2 = 0 Then

                ' The length is even, so the division gives a whole number before it converts to
                ' Integer.
                Dim halfLength As Integer = str.Length / 2
                Dim toReturn As Byte() = New Byte(halfLength - 1) {}
                Dim i As Integer = 0

                While i < halfLength
                    toReturn(i) = CByte(Byte.Parse(str.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber))
                    ' Interlocked.Increment adds one to i. The Math.Max result is discarded.
                    Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
                End While

                Return toReturn
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes two hex digits per byte and uppercases the result. For example, {10, 255} gives
    ''' "0AFF", which HexStringToByteArray reverses.
    ''' </summary>
    Friend Shared Function ByteArrayToHexString(ByRef buffer As Byte()) As String
        Dim bufferString As String = ""
        Dim b As Byte

        For Each b In buffer
            bufferString += b.ToString("x2")
        Next
        ' Make the string simple to compare against expected value
        bufferString = bufferString.ToUpper()

        Return bufferString
    End Function

    ''' <summary>
    ''' Each byte becomes the character with the same code, 0 to 255. For example, {72, 105} gives
    ''' "Hi".
    ''' </summary>
    Friend Shared Function ba_to_str(ba As Byte()) As String
        'Translates an array of bytes to a normal string that can be appended
        Dim s As String = ""
        Dim l As Integer = ba.Length
        Dim i As Integer = 0
        While i < ba.Length
            s += ChrW(ba(i + 0))
            i += 1
        End While
        Return s
    End Function


    ''' <summary>
    ''' Reverses the platform bytes only when their order differs from the one requested. For
    ''' example, 0x1234 as BigEndian gives {0x12, 0x34}, and as LittleEndian gives {0x34, 0x12}.
    ''' </summary>
    Friend Shared Function UInt16ToByteArray(ByVal n As UInt16, ByVal bo As ByteOrder) As Byte()
        Dim bytes() As Byte
        bytes = BitConverter.GetBytes(n)

        Select Case bo
            Case ByteOrder.LittleEndian
                If (Not BitConverter.IsLittleEndian) Then
                    Array.Reverse(bytes)
                End If
                Exit Select
            Case ByteOrder.BigEndian
                If (BitConverter.IsLittleEndian) Then
                    Array.Reverse(bytes)
                End If
                Exit Select
        End Select

        Return bytes
    End Function

    ''' <summary>
    ''' Same rule on four bytes. For example, 1 as BigEndian gives {0, 0, 0, 1}.
    ''' </summary>
    Friend Shared Function UInt32ToByteArray(ByVal n As UInt32, ByVal bo As ByteOrder) As Byte()
        Dim bytes() As Byte
        bytes = BitConverter.GetBytes(n)

        Select Case bo
            Case ByteOrder.LittleEndian
                If (Not BitConverter.IsLittleEndian) Then
                    Array.Reverse(bytes)
                End If
                Exit Select
            Case ByteOrder.BigEndian
                If (BitConverter.IsLittleEndian) Then
                    Array.Reverse(bytes)
                End If
                Exit Select
        End Select

        Return bytes
    End Function

End Class
