Imports System.Text
Imports System.Security.Cryptography

Public Class softtoken

    ''' <summary>
    ''' Helper used for Base32 and 6-bit character encoding; the constructor builds it from the same
    ''' environment config.
    ''' </summary>
    Private secommon As secommon
    Private envm As EnvironmentConfig
    ''' <summary>
    ''' Packed 24-character token record: "S", one mode character, 16 Base64 characters holding the
    ''' seed and a count or drift, and 6 Base64 characters holding the last accepted counter.
    ''' GetInfo reads it into the fields and SetInfo writes it back.
    ''' </summary>
    Friend sPasscodes As String
    ''' <summary>
    ''' Ten-byte (80-bit) HMAC key. enrolcode replaces its low 20 bits, and ComputeOtp may append
    ''' the challenge to it.
    ''' </summary>
    Friend bytSeed(9) As Byte
    ''' <summary>
    ''' Sixteen challenge bytes that ComputeOtp appends to the key when bIncludeChallange is set.
    ''' </summary>
    Friend bytChallange(15) As Byte
    Friend bIncludeChallange As Boolean
    ''' <summary>
    ''' Both values share seed-record bytes 10 and 11: iCount is the HOTP counter and iDrift is the
    ''' signed TOTP step offset.
    ''' </summary>
    Friend iCount As UInt16
    Friend iDrift As Int16
    Friend bTOTP As Boolean = True
    Friend b60seconds As Boolean
    Friend b8DigitCode As Boolean
    Friend _useSha256 As Boolean
    Friend bResync As Boolean
    ''' <summary>
    ''' When set, ComputeOtp uses ulLastAuthCount + 1 instead of the clock; checknexttoken sets it
    ''' and nothing in this class clears it.
    ''' </summary>
    Friend bNextToken As Boolean
    Friend bAllowNextToken As Boolean
    Friend bEnrolTokenCheck As Boolean
    ''' <summary>
    ''' Time step of the last accepted passcode; a match whose step is not greater than this is
    ''' reported as AlreadyUsed.
    ''' </summary>
    Friend ulLastAuthCount As UInteger
    Friend OneSwipeOnline As PhoneType = PhoneType.None
    ''' <summary>
    ''' Counter from the most recent ComputeOtp. SetInfo persists it as the last accepted step, so
    ''' SetInfo must follow the ComputeOtp that matched.
    ''' </summary>
    Private ulCount As ULong
    Shared mydebug As New mydebug

    ''' <summary>
    ''' Instances built with Nothing, as GenerateSeedHash does, can still call ComputeOtp because it
    ''' never reads envm.
    ''' </summary>
    Public Sub New(ByRef envm As EnvironmentConfig)
        Me.envm = envm
        secommon = New secommon(envm)
    End Sub


    Friend Function GetInfo() As String
        ' Any runtime error is logged and execution resumes at the statement after the one that
        ' failed.
        On Error GoTo eH

        If Left(sPasscodes, 1) <> "S" Then
            mydebug.message("softtoken.GetInfo.ERROR Bad SoftToken Data Found")
            Return "ERROR, Bad SoftToken Data Found"
        End If

        If Len(sPasscodes) <> 24 Then
            mydebug.message("softtoken.GetInfo.ERROR Incorrect SoftToken Data Length")
            Return "ERROR, Incorrect SoftToken Data Length"
        End If

        'SOftToken Mode is stored in five bits bmmll so Mode is a 6 bit encoded character
        Dim sMode As String = sPasscodes.Substring(1, 1)
        ' Bits 0-2 of the decoded mode are flags and bits 3 and up are the phone type; for
        ' example, 13 = 1 + 4 + 8 means TOTP, 30-second steps, 8 digits and phone type 1 (iOS).
        Dim iMode As Integer = secommon.Number64Decode(sMode)
        mydebug.message("softtoken.GetInfo.iMode=" & iMode)

        '1 = TOTP else HOTP
        If (iMode And 1) Then
            bTOTP = True
        Else
            bTOTP = False
        End If

        '2 = count by 60 seconds
        If (iMode And 2) Then
            b60seconds = True
        Else
            b60seconds = False
        End If

        '4 = 8 digit code
        If (iMode And 4) Then
            b8DigitCode = True
        Else
            b8DigitCode = False
        End If

        ' Shifting right by 3 drops the three flag bits, so a mode of 17 gives phone type 2
        ' (Android).
        Dim bytePhone As Byte = CByte(iMode)
        bytePhone >>= 3
        OneSwipeOnline = CType(bytePhone, Short)
        mydebug.message("softtoken.GetInfo.OneSwipeOnline=" & OneSwipeOnline.ToString)

        'Get Seed record from passcodes
        Dim sSeed As String = sPasscodes.Substring(2, 16)
        mydebug.message("softtoken.GetInfo.Base64 seed record loaded")
        Dim bytseedandcount As Byte() = Convert.FromBase64String(sSeed)

        'Load seed
        bytSeed = New Byte(9) {}
        For i As Integer = 0 To 9
            Me.bytSeed(i) = bytseedandcount(i)
        Next
        mydebug.message("softtoken.GetInfo.Base32 seed record loaded")

        'Load count/offset
        Dim bytcount() As Byte = New Byte(1) {}
        bytcount(0) = bytseedandcount(10)
        bytcount(1) = bytseedandcount(11)
        ' The two bytes are read in BitConverter order, the same order SetInfo writes them. HOTP
        ' reads them as an unsigned count and TOTP as a signed drift.
        If bTOTP = False Then
            iCount = BitConverter.ToUInt16(bytcount, 0)
            mydebug.message("softtoken.GetInfo.HOTP Count=" & iCount)
        Else
            iDrift = BitConverter.ToInt16(bytcount, 0)
            mydebug.message("softtoken.GetInfo.TOTP Drift offset=" & iDrift)
        End If

        ' The last 6 characters plus "==" make 8 Base64 characters, which decode to 4 bytes: 3
        ' from the first group and 1 from the padded group. That is exactly the low 32 bits
        ' SetInfo keeps.
        Dim sCounter As String = Mid(sPasscodes, 19)
        Dim bytes As Byte() = Convert.FromBase64String(String.Concat(sCounter, "=="))
        ulLastAuthCount = BitConverter.ToUInt32(bytes, 0)
        mydebug.message("softtoken.GetInfo.Last Auth Count=" & ulLastAuthCount)

        Return "OK"

eH:
        If Err.Number Then
            mydebug.message("softtoken.GetInfo.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Inverse of GetInfo. It rebuilds sPasscodes from the mode flags, seed, count or drift, and
    ''' ulCount, which must already hold the counter being saved.
    ''' </summary>
    Friend Function SetInfo() As String
        On Error GoTo eH
        'ulCount should be set before calling this function

        Dim iMode As Int16 = 0

        'Set OATHSoftToken Mode
        If bTOTP Then iMode += 1

        '2 = count by 60 seconds
        If b60seconds Then iMode += 2

        '4 = 8 digit code
        If b8DigitCode Then iMode += 4

        mydebug.message("softtoken.SetInfo.iMode before phone type=" & iMode)

        ' The phone type moves above the flag bits; for example, TOTP with 60-second steps (3) on
        ' Android (2 << 3 = 16) gives 19.
        iMode = iMode Or (OneSwipeOnline << 3)

        Dim sMode As String = secommon.Number64Encode(iMode)
        mydebug.message("softtoken.SetInfo.sMode after phone type=" & sMode)
        mydebug.message("softtoken.SetInfo.Base32 seed record set")

        'Create seed and count
        Dim byteSeedandCount(11) As Byte
        Dim bSeedSet As Boolean = False
        ' A seed of all zero bytes is refused, and sPasscodes is left unchanged.
        For i As Integer = 0 To 9
            byteSeedandCount(i) = bytSeed(i)
            If byteSeedandCount(i) Then bSeedSet = True
        Next
        If bSeedSet = False Then
            mydebug.message("softtoken.SetInfo.Error Seed record is not set")
            SetInfo = "ERROR, Seed record is not set"
            Exit Function
        End If

        Dim bytcount() As Byte = New Byte(1) {}
        If bTOTP = False Then
            ' GetBytes on the 16-bit count or drift gives exactly the 2 bytes stored at
            ' seed-record positions 10 and 11.
            bytcount = BitConverter.GetBytes(iCount)
            mydebug.message("softtoken.SetInfo.Count=" & iCount)
        Else
            bytcount = BitConverter.GetBytes(iDrift)
            mydebug.message("softtoken.SetInfo.Clock Drift=" & iDrift)
        End If
        byteSeedandCount(10) = (bytcount(0))
        byteSeedandCount(11) = (bytcount(1))
        ' Twelve bytes encode to 16 Base64 characters with no padding, matching the fixed slice
        ' GetInfo reads.
        Dim sSeed As String = Convert.ToBase64String(byteSeedandCount)

        mydebug.message("softtoken.SetInfo.Last Auth Count=" & ulCount)
        ' Recording this step as the last accepted one makes any later match on the same or an
        ' earlier step return AlreadyUsed.
        ulLastAuthCount = CUInt(ulCount)
        ' The 8-byte counter encodes to 12 Base64 characters. The first 6 cover 36 bits, enough
        ' for the low 4 bytes, which GetInfo recovers.
        Dim bytLastAuthCount As Byte() = BitConverter.GetBytes(ulCount)
        Dim sLastAuthCount As String = Convert.ToBase64String(bytLastAuthCount)
        sLastAuthCount = Left(sLastAuthCount, 6)

        'S + SMode(1) + Seed(16) + LastAuth(6) = 24 Bytes
        sPasscodes = "S" & sMode & sSeed & sLastAuthCount
        mydebug.message("softtoken.SetInfo.sPasscodes set")

        Return "OK"

eH:
        If Err.Number Then
            mydebug.message("softtoken.SetInfo.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Accepts only the passcode for the step right after the last accepted one, because bNextToken
    ''' makes ComputeOtp use ulLastAuthCount + 1. On a match it recomputes the drift from that step
    ''' and saves the record.
    ''' </summary>
    Friend Function checknexttoken(sNextPasscodeToCheck As String) As String
        On Error GoTo eH

        Dim iTokenPeriod As Integer = 30
        If b60seconds Then iTokenPeriod = 60

        bNextToken = True
        If String.IsNullOrEmpty(sNextPasscodeToCheck) Then Return "OK,Denied"
        Dim PasscodeToCheck As String = sNextPasscodeToCheck
        mydebug.message("softtoken.checknexttoken.checking passcode")
        If ComputeOtp() = sNextPasscodeToCheck Then
            mydebug.message("softtoken.checknexttoken.passcode authenticated OK")
            Dim ts As TimeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1)
            ' Drift becomes the matched step minus the current clock step; for example, clock step
            ' 1000 and ulCount 1005 give iDrift 5.
            iDrift = -(Math.Floor(ts.TotalSeconds / iTokenPeriod) - ulCount)
            mydebug.message("softtoken.checknexttoken.drift set to " & iDrift)
            SetInfo()
            Return "OK,Accepted"
        Else
            Return "OK,Denied"
        End If

eH:
        If Err.Number Then
            mydebug.message("softtoken.checknexttoken.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the first 20 bits of the 5-byte code packed by GenerateSeedHash: byte 0 &lt;&lt;
    ''' 12, byte 1 &lt;&lt; 4 and the high nibble of byte 2. For example, 0x01 0x23 0x45 gives
    ''' 0x1234 = 4660, which becomes "004660".
    ''' </summary>
    Friend Function GetPasscodeFromEnrolCode(Response As Byte()) As String
        Dim pass As Integer = 0
        Dim x As Integer = 0

        'Convert Response to pass
        x = (Response(0))
        pass = x << 12
        x = (Response(1))
        pass = pass Or (x << 4)
        x = (Response(2)) And 240
        pass = pass Or x >> 4

        Dim sPass As String = pass

        ' Left-pads with zeros to 6 digits; a 6-digit passcode (under 1,000,000) always fits in 20
        ' bits.
        If sPass.Length < 6 Then
            For i As Integer = sPass.Length To 5
                sPass = "0" & sPass
            Next
        End If

        Return sPass
    End Function

    ''' <summary>
    ''' Performs the same seed merge as enrolcode on Base32 strings. The root keeps its high nibble
    ''' of byte 7, and the check code's low 20 bits fill the low nibble of byte 7 and bytes 8 and 9.
    ''' </summary>
    Friend Shared Function GetFullSeed(sSeedRoot As String, sCheckCode As String) As String
        Dim secommon As New secommon(Nothing)
        Dim RootBytes() As Byte = secommon.Base32Decode(sSeedRoot)
        Dim CodeBytes() As Byte = secommon.Base32Decode(sCheckCode)

        ReDim Preserve RootBytes(10)
        ' In VB, And binds tighter than Or, so this is (root And 240) Or (code And 15).
        RootBytes(7) = RootBytes(7) And 240 Or CodeBytes(2) And 15
        RootBytes(8) = CodeBytes(3)
        RootBytes(9) = CodeBytes(4)

        Return secommon.Base32Encode(RootBytes)
    End Function

    ''' <summary>
    ''' Outside Google mode, an 8-character Base32 code (5 bytes) carries both a 6-digit passcode
    ''' and the last 20 bits of the seed. Google mode checks the entered code directly.
    ''' </summary>
    Friend Function enrolcode(sEnrolCode As String) As String
        On Error GoTo eH

        If envm.bSoftTokenGoogle = False Then

            If sEnrolCode.Length <> 8 Then
                mydebug.message("softtoken.enrolcode.code length is not 8 digits")
                Return "ERROR, code length is not 8 digits"
            End If

            ' Switching to Resume Next lets Err be inspected right after the decode instead of
            ' jumping to the handler.
            On Error Resume Next
            Dim bytEnrolCode As Byte() = secommon.Base32Decode(sEnrolCode)
            mydebug.message("softtoken.enrolcode.base32 decoded to 5 bytes")

            If Err.Number Then
                Dim sError As String = Err.Description
                mydebug.message("softtoken.enrolcode.base32 decode failed with " & sError)
                Return "ERROR, incorrect entered code " & sError
            End If

            ' Completes the seed with the code's low 20 bits (the second value packed by
            ' GenerateSeedHash), keeping the top nibble of byte 7.
            ReDim Preserve bytSeed(10)
            bytSeed(7) = bytSeed(7) And 240 Or bytEnrolCode(2) And 15
            bytSeed(8) = bytEnrolCode(3)
            bytSeed(9) = bytEnrolCode(4)
            mydebug.message("softtoken.enrolcode.updated 80 bit seed")
            Dim sPasscode As String = GetPasscodeFromEnrolCode(bytEnrolCode)
            mydebug.message("softtoken.enrolcode.first 20 bits extracted to passcode")
            ' The passcode taken from the code has 6 digits, so the check must compare 6-digit
            ' values.
            b8DigitCode = False
            Dim sRes As String = checkpasscode(sPasscode)

            If sRes = "ERROR, entered passcode length is not 6 digits" Then
                sRes = "ERROR, incorrect code entered"
            End If

            enrolcode = sRes
        Else
            ' In Google mode, the entered code is an ordinary passcode.
            enrolcode = checkpasscode(sEnrolCode)
        End If
        Exit Function

eH:
        If Err.Number Then
            mydebug.message("softtoken.enrolcode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Searches for a TOTP match in a fixed order. It tries the stored drift, then ±10 steps around
    ''' it, then a wide window (if bAllowNextToken, returning NextToken), then a wide window with no
    ''' replay check (if bEnrolTokenCheck). Each match saves the record through SetInfo.
    ''' </summary>
    Friend Function checkpasscode(sPasscodeToCheck As String) As String

        On Error GoTo eH

        Dim iStep As Integer = 10
        ' Sets the wide window to 1560 steps either side. At 60-second steps it is halved to 780,
        ' so both cover 13 hours.
        Dim iTotp As Integer = 60 * 26
        If b60seconds Then iTotp = iTotp / 2
        mydebug.message("softtoken.checkpasscode.called with PasscodeToCheck=" & sPasscodeToCheck)

        ' A wrong length is a plain denial, not an error.
        If b8DigitCode Then
            If sPasscodeToCheck.Length <> 8 Then
                mydebug.message("softtoken.checkpasscode.passcode length is not 8 digits")
                Return "OK,Denied"
            End If
        Else
            If sPasscodeToCheck.Length <> 6 Then
                mydebug.message("softtoken.checkpasscode.passcode length is not 6 digits")
                Return "OK,Denied"
            End If
        End If

        If bTOTP Then

            ' The saved drift anchors the ±10 window. iDrift is left at the last offset tried
            ' however the search ends, and on a match SetInfo stores it.
            Dim iOriginalDrift As Int16 = iDrift
            Dim PasscodeToCheck As String = sPasscodeToCheck
            mydebug.message("softtoken.checkpasscode.checking current passcode")

            'Check current passcode
            If ComputeOtp() = sPasscodeToCheck Then

                'Passcode can not be used more than once
                If ulCount <= ulLastAuthCount Then
                    mydebug.message("softtoken.checkpasscode.passcode found but already used")
                    Return "OK,Denied,AlreadyUsed"
                End If

                'Setting new count
                SetInfo()
                mydebug.message("softtoken.checkpasscode.passcode authenticated OK")
                Return "OK,Accepted"
            End If

            'Counter drift .... check within a few spaces of the current drift
            mydebug.message("softtoken.checkpasscode.checking small window of +/-" & iStep & " of current drift")
            ' Tries 21 offsets from -10 to +10 around the original drift, including the unchanged
            ' drift again.
            For i As Integer = -iStep To iStep
                iDrift = iOriginalDrift + i
                If ComputeOtp() = sPasscodeToCheck Then

                    'Passcode can not be used more than once
                    If ulCount <= ulLastAuthCount Then
                        mydebug.message("softtoken.checkpasscode.passcode found but already used")
                        Return "OK,Denied,AlreadyUsed"
                    End If

                    'Setting new count
                    SetInfo()
                    mydebug.message("softtoken.checkpasscode.passcode authenticated OK")
                    Return "OK,Accepted"
                End If
            Next ' i

            'Used to resync the passcode window
            If bAllowNextToken Then
                mydebug.message("softtoken.checkpasscode.checking large window of +/-" & iTotp & " of UCT")
                ' Alternates -i and +i so nearer offsets are tried first; i = 0 is computed twice.
                For i As Integer = 0 To iTotp
                    iDrift = -i
                    If ComputeOtp() = sPasscodeToCheck Then

                        'Passcode can not be used more than once
                        If ulCount <= ulLastAuthCount Then
                            mydebug.message("softtoken.checkpasscode.passcode found but already used")
                            Return "OK,Denied,AlreadyUsed"
                        End If

                        'Setting new count
                        SetInfo()
                        mydebug.message("softtoken.checkpasscode.passcode authenticated OK next passcode required")
                        ' A match found only in the wide window returns NextToken so the caller
                        ' can confirm with the following passcode through checknexttoken.
                        Return "OK,NextToken"
                    End If ' Passcode PCtest match

                    iDrift = i
                    If ComputeOtp() = sPasscodeToCheck Then

                        'Passcode can not be used more than once
                        If ulCount <= ulLastAuthCount Then
                            mydebug.message("softtoken.checkpasscode.passcode found but already used")
                            Return "OK,Denied,AlreadyUsed"
                        End If

                        'Setting new count
                        SetInfo()
                        mydebug.message("softtoken.checkpasscode.passcode authenticated OK next passcode required")
                        Return "OK,NextToken"
                    End If
                Next 'test
            End If

            'Enrol token check looks for any match
            If bEnrolTokenCheck Then
                mydebug.message("softtoken.checkpasscode.checking large window of +/-" & iTotp)
                ' Same wide search as above, but with no replay check, so a reused passcode is
                ' still accepted.
                For i As Integer = 0 To iTotp
                    iDrift = -i
                    If ComputeOtp() = sPasscodeToCheck Then
                        ' Don't return an error if the number has been seen before.
                        'Setting new count
                        SetInfo()
                        Return "OK,Accepted"
                    End If

                    iDrift = i
                    If ComputeOtp() = sPasscodeToCheck Then
                        ' Don't return an error if the number has been seen before.
                        'Setting new count
                        SetInfo()
                        Return "OK,Accepted"
                    End If
                Next 'Enrol token
            End If

            Return "OK,Denied"
        Else
            Return "ERROR, HOTP tokens are not supported in this release"
        End If

eH:
        If Err.Number Then
            mydebug.message("softtoken.checkpasscode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Resynchronises by finding an offset, searched outward up to 1560 steps, where the first
    ''' passcode matches and the second matches the very next step. For example, a first match at
    ''' drift -40 requires the second to match at -39, and that drift is saved.
    ''' </summary>
    Friend Function resync(sFirstPasscode As String, sSecondPasscode As String) As String
        On Error GoTo eH
        mydebug.message("softtoken.resync.called with first passcode=" & sFirstPasscode & " and second passcode=" & sSecondPasscode)
        If String.IsNullOrEmpty(sFirstPasscode) OrElse String.IsNullOrEmpty(sSecondPasscode) Then
            mydebug.message("softtoken.resync.passcodes not found returning False")
            Return "OK,False"
        End If
        If bTOTP Then
            mydebug.message("softtoken.resync.checking very large window of +/- " & 60 * 26)

            For i As Integer = 0 To 60 * 26

                iDrift = -i
                If ComputeOtp() = sFirstPasscode Then
                    mydebug.message("softtoken.resync.first passcode found")
                    ' Moving to the next step leaves ulCount at the second passcode's step, which
                    ' SetInfo records as the last accepted one.
                    iDrift = iDrift + 1

                    If ComputeOtp() = sSecondPasscode Then
                        mydebug.message("softtoken.resync.second passcode found")

                        'Setting new count
                        SetInfo()

                        mydebug.message("softtoken.resync.returning True")
                        Return "OK,True"
                    Else
                        mydebug.message("softtoken.resync.second passcode did not match!!!")
                    End If

                End If

                iDrift = i
                If ComputeOtp() = sFirstPasscode Then
                    mydebug.message("softtoken.resync.first passcode found")
                    iDrift = iDrift + 1

                    If ComputeOtp() = sSecondPasscode Then
                        mydebug.message("softtoken.resync.second passcode found")

                        'Setting new count
                        SetInfo()

                        mydebug.message("softtoken.resync.returning True")
                        Return "OK,True"
                    End If
                End If
            Next ' i

            mydebug.message("softtoken.resync.passcodes not found returning False")
            Return "OK,False"
        Else
            mydebug.message("softtoken.resync.ERROR Resync can only be used with time based tokens")
            Return "ERROR, Resync can only be used with time based tokens"
        End If

eH:
        If Err.Number Then
            mydebug.message("softtoken.resync.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Picks the counter and then computes an HOTP value from it. The counter is the next step
    ''' after the last accepted one, the clock step plus drift, or iCount for HOTP.
    ''' </summary>
    Friend Function ComputeOtp() As String
        On Error GoTo eH

        Dim iTokenPeriod As Integer = 30
        If b60seconds Then iTokenPeriod = 60

        If bTOTP Then

            If bNextToken Then
                'Increment the CURRENT count
                ulCount = ulLastAuthCount + 1
                mydebug.message("softtoken.oath.ulCount=" & ulCount)
            Else
                'increment to next count based on local time
                Dim ts As TimeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1)
                ' For example, 1,000,000,030 seconds / 30 = 33,333,334.33, floored to 33,333,334;
                ' a drift of 2 gives 33,333,336.
                ulCount = Math.Floor(ts.TotalSeconds / iTokenPeriod) + iDrift
                mydebug.message("softtoken.oath.ulCount=" & ulCount)
            End If
        Else
            'Set it to the actual count supplied for the HMAC count
            ulCount = iCount
        End If

        'Counter must be stored in big endian format Reverse if using BitConverter.GetBytes like this
        Dim bytCounter() As Byte = BitConverter.GetBytes(ulCount)
        Array.Reverse(bytCounter)

        ' Appends the challenge once: 10 seed bytes plus 16 challenge bytes make 26, which fails
        ' the < 25 test on later calls. The key array stays extended, and SetInfo saves only its
        ' first 10 bytes.
        If bIncludeChallange And bytSeed.Length < 25 Then
            Dim i As Integer = bytSeed.Length
            ReDim Preserve bytSeed(bytSeed.Length + bytChallange.Length - 1)
            bytChallange.CopyTo(bytSeed, i)
        End If

        ''Calculate passcode value using seed
        Dim hMAC As System.Security.Cryptography.HMACSHA1
        hMAC = New HMACSHA1(bytSeed)
        Dim bytHash() As Byte = hMAC.ComputeHash(bytCounter)

        ' The low nibble of the last byte gives an offset from 0 to 15. A SHA-1 hash has 20 bytes,
        ' so offset + 3 is at most 18.
        Dim offset As Integer = bytHash(bytHash.Length - 1) And &HF
        ' Builds a 31-bit big-endian integer from the four bytes at the offset, clearing the top
        ' bit (HOTP dynamic truncation).
        Dim binary As UInteger = ((bytHash(offset) And &H7F) << 24) Or ((bytHash(offset + 1) And &HFF) << 16) Or ((bytHash(offset + 2) And &HFF) << 8) Or bytHash(offset + 3) And &HFF And &H7FFFFFFF

        Dim iDigits As Integer = If(b8DigitCode, 8, 6)
        ' Keeps the last 6 or 8 decimal digits and left-pads them; for example, 1234 becomes
        ' "001234" in 6-digit mode.
        Dim sOTP As String = CStr(binary Mod If(b8DigitCode, 100000000UI, 1000000UI))
        If sOTP.Length < iDigits Then
            Dim s0 As String = ""
            For i As Integer = 1 To iDigits - sOTP.Length
                s0 &= "0"
            Next
            sOTP = s0 & sOTP
        End If

        mydebug.message("softtoken.oath.passcode to check computed")
        Return sOTP

eH:
        If Err.Number Then
            mydebug.message("softtoken.oath.---------- WARNING ERROR " & Err.Description)
            ' An empty result cannot equal a passcode that has passed the callers' empty or length
            ' checks.
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Escapes characters above 255 as %uXXXX and the listed reserved characters as %XX. Everything
    ''' else, including space and "%", is kept as is, so "a b@c" becomes "a b%40c".
    ''' </summary>
    Friend Shared Function SoftTokenUrlEncode(s As String) As String
        Dim result As String = String.Empty
        Dim rfc3986() As String = {"!", "#", "$", "&", "'", "(", ")", "*", "+", ",", "/", ":", _
         ";", "=", "?", "@", "[", "]"}

        For Each c As Char In s.ToCharArray()
            If c > ChrW(255) Then

                result += "%u" + AscW(c).ToString("X4")
            ElseIf rfc3986.Contains(c) Then

                result += "%" + AscW(c).ToString("X2")
            Else

                result += c
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the value of a hex digit, case-insensitive. Letters past F keep counting (G is 16),
    ''' and any other character gives 0.
    ''' </summary>
    Private Shared Function SoftTokenUrlDecode_HexCharValue(ByVal c As Char) As Integer

        If ((Asc(c) >= AscW("0"C)) AndAlso (Asc(c) <= AscW("9"C))) Then

            Return (Asc(c) - AscW("0"C))

        ElseIf ((Asc(c) >= AscW("A"C)) AndAlso (Asc(c) <= AscW("Z"C))) Then

            Return ((Asc(c) - AscW("A"C)) + 10)

        ElseIf ((Asc(c) >= AscW("a"C)) AndAlso (Asc(c) <= AscW("z"C))) Then

            Return ((Asc(c) - AscW("a"C)) + 10)

        End If

        Return 0
    End Function

    ''' <summary>
    ''' The first pass only shrinks len by the escape lengths to size the StringBuilder. The second
    ''' pass decodes %uXXXX with ChrW, %XX with Chr and "+" as a space, so "%41%u0042+" gives "AB ".
    ''' </summary>
    Friend Shared Function SoftTokenUrlDecode(s As String) As String
        Dim i As Integer = 0
        Dim len As Integer = s.Length
        Dim s_chars() As Char = s.ToCharArray
        Dim ch As Char
        Do While i < s.Length
            ch = s_chars(i)
            If (ch.Equals("%"c)) AndAlso (i + 1 < s.Length) Then
                ch = s_chars((i + 1))
                If (ch.Equals("u"c)) Then
                    len -= 5
                    i += 5
                Else

                    len -= 2
                    i += 2
                End If
            End If
            i += 1
        Loop

        '        // Don't do anything special when decoding a query string.
        Dim StringBuilder As New StringBuilder(len)

        '        // Do the decoding thing on the query string.
        i = 0
        Do While (i < s.Length)

            ch = s_chars(i)

            If (ch.Equals("%"c)) AndAlso (i + 1 < s.Length) Then

                ch = s_chars((i + 1))

                If (ch.Equals("u"c)) Then

                    ch = s_chars((i + 2))

                    Dim c1 As Integer = (SoftTokenUrlDecode_HexCharValue(ch) << 12)

                    ch = s_chars((i + 3))

                    c1 += (SoftTokenUrlDecode_HexCharValue(ch) << 8)

                    ch = s_chars((i + 4))

                    c1 += (SoftTokenUrlDecode_HexCharValue(ch) << 4)

                    ch = s_chars((i + 5))

                    c1 += SoftTokenUrlDecode_HexCharValue(ch)

                    StringBuilder.Append(ChrW(c1))

                    i += 5
                Else

                    Dim c1 As Integer = (SoftTokenUrlDecode_HexCharValue(ch) << 4)

                    ch = s_chars((i + 2))

                    c1 += SoftTokenUrlDecode_HexCharValue(ch)

                    StringBuilder.Append(Chr(c1))

                    i += 2
                End If
            ElseIf (ch.Equals("+"c)) Then

                StringBuilder.Append(" ")
            Else

                StringBuilder.Append(ch)
            End If

            i += 1

        Loop

        SoftTokenUrlDecode = StringBuilder.ToString()

    End Function

    ''' <summary>
    ''' Builds an otpauth TOTP enrolment URL and creates a random seed when none is given. In
    ''' OneSwipe mode it adds the display name, the period, an optional enrolment URL and both flag
    ''' sets.
    ''' </summary>
    Friend Function CreateSeedURL(sUserID As String, sSeed As String, Optional bForceGoogle As Boolean = False) As String
        On Error GoTo eH

        mydebug.message("softtoken.CreateSeedURL.user   =" & sUserID)
        If sSeed = "" Then

            Dim byteSeed(9) As Byte
            ' The generated seed is 10 bytes in Google mode but 8 otherwise; in the other modes
            ' the enrol code later supplies the seed's last 20 bits.
            If envm.bSoftTokenGoogle = False Then ReDim byteSeed(7)

            Dim randomNumber As RandomNumberGenerator = RandomNumberGenerator.Create()
            randomNumber.GetNonZeroBytes(byteSeed)
            sSeed = secommon.Base32Encode(byteSeed)
            mydebug.message("softtoken.CreateSeedURL.Base32 Seed generated")
        End If
        ' "%" is escaped before the other characters so existing percent signs are not read as
        ' escapes; spaces, which the encoder keeps, become %20 afterwards.
        sUserID = SoftTokenUrlEncode(sUserID.Replace("%", "%25")).Replace(" ", "%20")

        mydebug.message("softtoken.CreateSeedURL.encoded=" & sUserID)
        Dim sCreateSeedURL As String = ""
        If envm.bSoftTokenGoogle OrElse bForceGoogle Then
            sCreateSeedURL = "otpauth://totp/" & sUserID & "?secret=" & sSeed
        Else
            ' Receives the already-encoded ID, which is why the display-name code also looks for
            ' "%40".
            Dim sDisplayName As String = GetSoftTokenDisplayName(sUserID)
            If envm.bSofttokenOneSwipe Then
                Dim sDisplaySecEnrolUrl As String = secommon.seURLEncode(envm.sSoftTokenDisplayName)
                If sDisplaySecEnrolUrl = "" Then sDisplaySecEnrolUrl = sDisplayName
                sCreateSeedURL = "otpauth://totp/" & sUserID & "?secret=" & sSeed & "&display=" & sDisplaySecEnrolUrl
                If b60seconds Then
                    sCreateSeedURL += "&period=60"
                End If

                Dim flags, flagV9 As Integer
                GetSoftTokenFlags(flags, flagV9)
                ' The enrolment URL is added only when some version-9 flag other than Pin is set.
                If ((flagV9 And SoftTokenFlags.OneSwipeAllowOffline) > 0 OrElse (flagV9 And SoftTokenFlags.OneSwipeAllowOnline) > 0 OrElse (flagV9 And SoftTokenFlags.OneSwipeAllowNfc) > 0) OrElse (flagV9 And SoftTokenFlags.SendResponseCode) > 0 Then
                    If AppEnvironment.sURLSetpin IsNot Nothing AndAlso AppEnvironment.sURLSetpin.Length > 0 Then
                        sCreateSeedURL += "&secenrol=" & secommon.seURLEncode(AppEnvironment.sURLSetpin)
                    End If
                End If
                sCreateSeedURL += "&flags=" & flags.ToString
                sCreateSeedURL += "&flagsV9=" & flagV9.ToString
            Else
                sCreateSeedURL = "otpauth://totp/" & sDisplayName & "?secret=" & sSeed
            End If
        End If

        mydebug.message("softtoken.CreateSeedURL.URL created")
        Return sCreateSeedURL
eH:
        If Err.Number Then
            mydebug.message("softtoken.CreateSeedURL.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' flags holds the offline, online and PIN bits; flagsV9 adds NFC and response-code sending.
    ''' For example, offline + PIN + NFC gives flags 5 and flagsV9 13.
    ''' </summary>
    Friend Sub GetSoftTokenFlags(ByRef flags As Integer, ByRef flagsV9 As Integer)
        flags = 0
        If envm.bOneSwipeAllowOffLine Then flags = flags Or SoftTokenFlags.OneSwipeAllowOffline
        If envm.bOneSwipeAllowOnLine Then flags = flags Or SoftTokenFlags.OneSwipeAllowOnline
        If envm.bSofttokenSimPin Then flags = flags Or SoftTokenFlags.Pin
        flagsV9 = flags
        If envm.bOneSwipeAllowNFC Then flagsV9 = flagsV9 Or SoftTokenFlags.OneSwipeAllowNfc
        If envm.bAllowAutoEnrol Then flagsV9 = flagsV9 Or SoftTokenFlags.SendResponseCode
    End Sub

    ''' <summary>
    ''' Cuts the ID at the first "@" or encoded "%40", for example "user@domain" becomes "user".
    ''' Nothing is cut when multi-domain is disabled or the domain is meant to be included.
    ''' </summary>
    Friend Function GetSoftTokenDisplayName(sUserID As String) As String
        If AppEnvironment.bDisableMultiDomain = False Then
            If envm.bSofttokenIncludeDomain = False Then
                If InStr(sUserID, "@") > 0 Then
                    sUserID = Left(sUserID, InStr(sUserID, "@") - 1)
                ElseIf InStr(sUserID, "%40") > 0 Then
                    sUserID = Left(sUserID, InStr(sUserID, "%40") - 1)
                End If
            End If
        End If
        Return sUserID
    End Function

    Friend Shared Function GetSeedFromSoftTokenURL(sSoftTokenURL As String) As String
        GetSeedFromSoftTokenURL = Mid(sSoftTokenURL, InStr(sSoftTokenURL, "?secret=") + 8)
        If InStr(GetSeedFromSoftTokenURL, "&") > 0 Then GetSeedFromSoftTokenURL = Left(GetSeedFromSoftTokenURL, InStr(GetSeedFromSoftTokenURL, "&") - 1)
    End Function

    ''' <summary>
    ''' Packs two 6-digit HOTP values, at counters index1 and index2, into 20 bits each (5 bytes, 8
    ''' Base32 characters). When both indexes are negative, it picks random indexes from 0 to 25 and
    ''' prefixes their letters, "A" plus the index.
    ''' </summary>
    Friend Shared Function GenerateSeedHash(bytSeed As Byte(), sSeed32 As String, index1 As Integer, index2 As Integer) As String
        On Error GoTo eH
        mydebug.message("softtoken.GenerateSeedHash.begin:" & index1.ToString & " " & index2.ToString)
        Dim tok As New softtoken(Nothing)
        Dim secommon As New secommon(Nothing)
        Dim HashSeed As String = ""
        'get challenge word from challenge indexes
        '-1 means that we are now setting the indexes
        If index1 < 0 And index2 < 0 Then
            Dim rndNumberBytes(1) As Byte
            Dim CryptoProv As New RNGCryptoServiceProvider()
            'Returns an array of cryptographically strong random bytes.
            CryptoProv.GetBytes(rndNumberBytes)
            index1 = rndNumberBytes(0) Mod 26
            index2 = rndNumberBytes(1) Mod 26
            mydebug.message("softtoken.GenerateSeedHash.generated indexes:" & index1.ToString & " " & index2.ToString)

            'Keep index empty to allow pattern to be displayed to user if this code is used to create challenge pattern
            HashSeed = HashSeed & Chr(Asc("A") + index1).ToString & Chr(Asc("A") + index2).ToString
        End If

        If bytSeed IsNot Nothing Then
            tok.bytSeed = bytSeed
        Else
            tok.bytSeed = secommon.Base32Decode(sSeed32)
        End If


        'Two requests then combined into 20 bits of challenge
        tok.bTOTP = False
        tok.b8DigitCode = False
        tok.iCount = index1
        ' The string passcode converts to a number below 1,000,000, so it fits in 20 bits.
        Dim passcode1 As UInteger = tok.ComputeOtp
        tok.iCount = index2
        Dim passcode2 As UInteger = tok.ComputeOtp

        'Combine passcode1 and passcode2 into 20 bits
        Dim bytCode(4) As Byte
        '8 first bits of passcode1 at bit 13 to 20
        bytCode(0) = CByte((passcode1 And &HFF000) >> 12) 'first ffff

        '8 following bits of passcode1 at bit 5 to 12
        bytCode(1) = CByte((passcode1 And &HFF0) >> 4)

        '4 last bits of passcode1 at bits 1 to 4
        '   and 4 first bits of passcode2 at bits 5 to 8
        bytCode(2) = CByte(((passcode1 And &HF) << 4) Or (passcode2 >> 16))

        '8 following bits of passcode2 at bits 9 to 16
        bytCode(3) = CByte((passcode2 >> 8) And &HFF)

        '8 final bits of passcode2 at bits 17 to 24
        bytCode(4) = CByte(passcode2 And &HFF)

        HashSeed = HashSeed & secommon.Base32Encode(bytCode)
        HashSeed = HashSeed.ToUpper
        mydebug.message("softtoken.GenerateSeedHash.Returning " & HashSeed)
        Return HashSeed
eH:
        If Err.Number Then
            mydebug.message("softtoken.GenerateSeedHash.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function


    ''' <summary>
    ''' Always reports that push data is not compressed.
    ''' </summary>
    Friend Function bCompressPushData() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Bit values combined with Or into the flags and flagsV9 URL parameters.
    ''' </summary>
    Enum SoftTokenFlags
        OneSwipeAllowOffline = 1
        OneSwipeAllowOnline = 2
        Pin = 4
        OneSwipeAllowNfc = 8
        SendResponseCode = 16
    End Enum

    ''' <summary>
    ''' Stored in mode bits 3 and up by SetInfo, as values 0 (None) through 4.
    ''' </summary>
    Enum PhoneType
        None
        iOS
        Android
        WindowsPhone
        Blackberry
    End Enum

End Class
