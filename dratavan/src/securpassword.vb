Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Public Class securpassword
    Dim auth As auth
    Dim envm As envm
    Dim secommon As secommon
    Friend sUserID As String = ""
    Friend sPasscode As String = ""
    Friend sAttribute As String = ""
    Friend sAttribute2 As String = ""
    Friend sAttribute3 As String = ""
    Friend sDomainNumber As String = ""
    Friend sDN As String = ""
    ''' <summary>
    ''' Compared through auth.checksessionkey with part of the user record when
    ''' bRealTimePostChallenge is set.
    ''' </summary>
    Friend sSessionKey As String = ""
    ''' <summary>
    ''' When True, authenticate checks the session key and skips the attribute checks.
    ''' </summary>
    Friend bRealTimePostChallenge As Boolean
    ''' <summary>
    ''' Result of authenticate: "Denied", "OK,AUTHOK" when no passcode is required, or whatever
    ''' auth.authenticate returns.
    ''' </summary>
    Friend sReturnStatus As String = ""
    Friend sMessage As String = ""
    Friend sQuestion As String = ""
    Friend sAnswer As String = ""
    Friend sUserData As String = ""
    ''' <summary>
    ''' Default minimum length, replaced by lookup_policy with the configured value.
    ''' </summary>
    Friend sPasswordMinLength As String = "6"
    ''' <summary>
    ''' Built by lookup_policy as a string of complexity letters, or "False" when no complexity rule
    ''' is on.
    ''' </summary>
    Friend sPasswordComplexity As String = ""
    Friend sReplyMessage As String
    Friend bHideEntryBox As Boolean
    Friend sRemoteID As String
    Friend bUseTwoStepAuthentication As Boolean
    Private mydebug As New mydebug
    Private seldap As New seldap
    Private aes As New AesCrypto
    Private log As New log
    Private oCrypt As New scrypt
    ''' <summary>
    ''' Fully qualified user@domain form built by SetupUserIDFQ; used as the user key in log
    ''' entries.
    ''' </summary>
    Dim sUserIDFQ As String
    ''' <summary>
    ''' envm is shared with the auth and secommon helpers, so all three read the same settings.
    ''' </summary>
    Sub New(ByRef envm As envm)
        Me.envm = envm
        auth = New auth(envm)
        secommon = New secommon(envm)
    End Sub
    ''' <summary>
    ''' Turns the configured password policy into two strings the caller can show or check against.
    ''' </summary>
    Friend Sub lookup_policy()
        On Error GoTo ErrorHandler
        ' The integer setting is stored in a string field through implicit conversion.
        sPasswordMinLength = envm.iPassword_MinLength
        sPasswordComplexity = ""
        ' The letters are appended in a fixed order, so lower case plus numbers always gives "LN"
        ' and all four give "LUNO".
        If envm.bPassword_Complexity_Lower = True Or envm.bPassword_Complexity_Upper = True Or envm.bPassword_Complexity_Number = True Or envm.bPassword_Complexity_Other = True Then
            If envm.bPassword_Complexity_Lower = True Then
                sPasswordComplexity &= "L"
            End If
            If envm.bPassword_Complexity_Upper = True Then
                sPasswordComplexity &= "U"
            End If
            If envm.bPassword_Complexity_Number = True Then
                sPasswordComplexity &= "N"
            End If
            If envm.bPassword_Complexity_Other = True Then
                sPasswordComplexity &= "O"
            End If
        Else
            ' "False" marks that no complexity rule applies, which keeps it apart from an empty
            ' result.
            sPasswordComplexity = "False"
        End If
        mydebug.message("a", "securpassword.lookup_policy.bPasswordComplexity=" & sPasswordComplexity)
        mydebug.message("a", "securpassword.lookup_policy.sPasswordMinLength=" & sPasswordMinLength)
        Exit Sub
ErrorHandler:
        Dim errString As String = " securpassword.lookup_policy.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        ' Resume Next carries on with the statement after the one that failed, so an error leaves
        ' the fields partly set.
        Resume Next
    End Sub
    ''' <summary>
    ''' Builds sUserIDFQ from sUserID and the name of the domain selected by sDomainNumber.
    ''' </summary>
    Private Sub SetupUserIDFQ()

        On Error GoTo ErrorHandler
        'set up the fully qualified userid user@domain from user, user@domain, .\user or domain\user
        Dim sDomainName As String = seldap.getdomainname(sDomainNumber)
        If InStr(sUserID, "\") > 0 Then
            sUserIDFQ = Mid(sUserID, InStr(sUserID, "\") + 1) & "@" & sDomainName
        Else
            ' A name that already contains "@" is kept as it is, even when its domain differs from
            ' the selected one.
            If InStr(sUserID, "@") > 0 Then
                sUserIDFQ = sUserID
            Else
                sUserIDFQ = sUserID & "@" & sDomainName
            End If
        End If
        mydebug.message("a", "securpassword.SetupUserIDFQ.UserIDFQ=" & sUserIDFQ)
        Exit Sub
ErrorHandler:
        Dim errString As String = " securpassword.SetupUserIDFQ.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        Resume Next
    End Sub
    ''' <summary>
    ''' Runs the identity checks in a fixed order: enabled flag, user ID rules, directory lookup,
    ''' session key, record status, attributes and then passcode. Each failure sets "Denied" and
    ''' returns at once.
    ''' </summary>
    Friend Sub authenticate()
        On Error GoTo ErrorHandler
        mydebug.message("a", "securpassword.authenticate.userID=" & sUserID)
        mydebug.message("a", "securpassword.authenticate.Domain Number=" & sDomainNumber)
        ' Only lengths are written for the passcode and attributes, so their values stay out of
        ' the debug output.
        mydebug.message("a", "securpassword.authenticate.Passcode Length=" & Len(sPasscode))
        mydebug.message("a", "securpassword.authenticate.Attribute Length=" & Len(sAttribute))
        mydebug.message("a", "securpassword.authenticate.Attribute Length=" & Len(sAttribute2))
        mydebug.message("a", "securpassword.authenticate.Attribute Length=" & Len(sAttribute3))
        ' Needed early because the log entries below use sUserIDFQ.
        SetupUserIDFQ()
        auth.log_CallingProcess = log.CallingProcess
        ' With the WINDOWS pin source, auth is told to expect no pin part in the passcode.
        If envm.sPinSource = "WINDOWS" Then
            auth.sPinSource = "NONE"
        End If
        auth.sRemoteID = sRemoteID
        auth.bPinMustBeBlank = False
        auth.sDefaultDomain = ""
        auth.bOnlyAllowThisDomain = False
        auth.sSessionKey = sSessionKey
        auth.bRealTimePostChallenge = bRealTimePostChallenge
        ' auth is configured here before any check, and the passcode fields are copied into it
        ' only on the final passcode path.
        auth.bCalledBySecurPassword = True
        seldap.sInstallDir = "..\"

        If envm.bPassword_Enabled = False Then
            mydebug.message("a", "securpassword.authenticate.SecurPassword Disabled")
            sMessage = "SecurPassword is Disabled"
            sReturnStatus = "Denied"
            Exit Sub
        End If
        If sUserID = "" Then
            mydebug.message("a", "securpassword.authenticate.No UserID Entered")
            log.Add(log.MessageType.Warning, "", "No UserID Entered")
            sMessage = "UserID Required"
            sReturnStatus = "Denied"
            Exit Sub
        End If
        ' IDs over 50 characters are refused and the field is blanked, so later code never sees
        ' the long value.
        If sUserID.Length > 50 Then
            mydebug.message("a", "auth.auth.userID too long, max is 50")
            log.Add(log.MessageType.AccessDeniad, "", "UserID is too long maximum is 50")
            sUserID = ""
            sReturnStatus = "Denied"
            Exit Sub
        End If
        ' The first banned character found ends the check. For example, if the list holds "*" and
        ' the ID is "user*", the result is "Denied".
        For Each myChar As Char In env.sUserIDMustNotInclude
            If InStr(sUserID, myChar) > 0 Then
                mydebug.message("a", "auth.auth.userID must not contain " & myChar)
                log.Add(log.MessageType.AccessDeniad, "", "UserID must not contain " & myChar)
                sUserID = ""
                sReturnStatus = "Denied"
                Exit Sub
            End If
        Next
        ' read the ldap database to get the record number and the dn for the record
        seldap.remoteldap(sDomainNumber)
        ' getldapuser returns the stored user record and sets seldap.sDN, which becomes sDN for
        ' getquestion, setpassword and the attribute lookups below.
        seldap.sUserID = sUserID
        sUserData = seldap.getldapuser()
        sDN = seldap.sDN
        mydebug.message("a", "securpassword.authenticate.sUserData Length=" & Len(sUserData))
        mydebug.message("a", "securpassword.authenticate.sDN=" & sDN)
        ' Mid is 1-based, so the session key is checked against the record from its 18th character
        ' on.
        If bRealTimePostChallenge = True Then
            'check the session key against substring 18 of sUserData
            Dim sSubstring As String = Mid(sUserData, 18)

            If auth.checksessionkey(sSubstring, sSessionKey) = False Then
                mydebug.message("a", "securpassword.authenticate.SessionKey Check Failed")
                log.Add(log.MessageType.Information, sUserIDFQ, "SessionKey Check Failed")
                sReturnStatus = "Denied"
                Exit Sub
            End If
        End If
        ' The first character of the record is a status flag. Only 1, 2 and 4 go on; 0, 3 and 5
        ' are treated as disabled, and anything else, including an empty record, is an unknown
        ' user.
        If Left(sUserData, 1) <> "1" And Left(sUserData, 1) <> "2" And Left(sUserData, 1) <> "4" Then
            ' the account is disabled
            If Left(sUserData, 1) = "0" Or Left(sUserData, 1) = "3" Or Left(sUserData, 1) = "5" Then
                ' prior logins are enabled or cryptocard
                mydebug.message("a", "securpassword.authenticate.User Disabled")
                ' For a disabled account the passcode is still checked, and the disabled notice is
                ' shown only if it matches. A wrong passcode gets a plain denial.
                log.Add(log.MessageType.Information, sUserIDFQ, "User Disabled")
                ' check the passcode
                If checkpasscode(sPasscode, sUserData) = True Then
                    'passcode was ok
                    sMessage = "Your Account Has Been Disabled<BR>Contact Your Administration"
                End If
            Else
                ' account type is not valid
                mydebug.message("a", "securpassword.authenticate.Unknown User")
                log.Add(log.MessageType.Information, sUserIDFQ, "Unknown User")
            End If
            sReturnStatus = "Denied"
            Exit Sub
        End If

        '2013-01-08 check LDAP/AD attributes
        If envm.bUse_Secret_Questions = False And bRealTimePostChallenge = False Then
            ' Attributes must be configured from the first one on. All three, the first two, or
            ' the first alone are accepted; any other mix, such as only the second, ends at the
            ' "not defined in order" denial below.
            If envm.sPassword_Attribute <> "" Or envm.sPassword_Attribute2 <> "" Or envm.sPassword_Attribute3 <> "" Then
                If envm.sPassword_Attribute <> "" AndAlso envm.sPassword_Attribute2 <> "" AndAlso envm.sPassword_Attribute3 <> "" Then
                    ' getoneproperty reports a lookup failure as a string starting with "ERR,",
                    ' which is treated as a denial.
                    Dim stry As String = CStr(seldap.getoneproperty(sDN, envm.sPassword_Attribute))
                    If Left(stry, 4) = "ERR," Then
                        mydebug.message("a", "securpassword.authenticate.Got " & stry)
                        log.Add(log.MessageType.Warning, sUserIDFQ, "Error getting LDAP Attribute " & envm.sPassword_Attribute)
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    Dim stry2 As String = CStr(seldap.getoneproperty(sDN, envm.sPassword_Attribute2))
                    If Left(stry2, 4) = "ERR," Then
                        mydebug.message("a", "securpassword.authenticate.Got " & stry2)
                        log.Add(log.MessageType.Warning, sUserIDFQ, "Error getting LDAP Attribute " & envm.sPassword_Attribute2)
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    Dim stry3 As String = CStr(seldap.getoneproperty(sDN, envm.sPassword_Attribute3))
                    If Left(stry3, 4) = "ERR," Then
                        mydebug.message("a", "securpassword.authenticate.Got " & stry3)
                        log.Add(log.MessageType.Warning, sUserIDFQ, "Error getting LDAP Attribute " & envm.sPassword_Attribute3)
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    mydebug.message("a", "securpassword.authenticate.Ldap Value Length=" & Len(stry))
                    mydebug.message("a", "securpassword.authenticate.Ldap Value2 Length=" & Len(stry2))
                    mydebug.message("a", "securpassword.authenticate.Ldap Value3 Length=" & Len(stry3))
                    'cleanup values for test
                    stry = stry.ToLower
                    stry = Replace(stry, " ", "")
                    stry2 = stry2.ToLower
                    stry2 = Replace(stry2, " ", "")
                    stry3 = stry3.ToLower
                    stry3 = Replace(stry3, " ", "")
                    sAttribute = sAttribute.ToLower
                    sAttribute = Replace(sAttribute, " ", "")
                    sAttribute2 = sAttribute2.ToLower
                    sAttribute2 = Replace(sAttribute2, " ", "")
                    sAttribute3 = sAttribute3.ToLower
                    sAttribute3 = Replace(sAttribute3, " ", "")
                    mydebug.message("a", "securpassword.authenticate.cleaned up Ldap stored value length=" & Len(stry))
                    mydebug.message("a", "securpassword.authenticate.cleaned up Ldap stored value2 length=" & Len(stry2))
                    mydebug.message("a", "securpassword.authenticate.cleaned up Ldap stored value3 length=" & Len(stry3))
                    mydebug.message("a", "securpassword.authenticate.cleaned up entered value length=" & Len(sAttribute))
                    mydebug.message("a", "securpassword.authenticate.cleaned up entered value2 length=" & Len(sAttribute2))
                    mydebug.message("a", "securpassword.authenticate.cleaned up entered value3 length=" & Len(sAttribute3))
                    ' An empty stored value never matches, so a blank attribute cannot be passed
                    ' by leaving the field empty.
                    If stry <> "" And stry = sAttribute Then
                        mydebug.message("a", "securpassword.authenticate.Attribute authenticated OK")
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute & " Authenticated OK")
                    Else
                        mydebug.message("a", "securpassword.authenticate.Attribute failed authentication")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute & " Failed Check Access Denied")
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    If stry2 <> "" And stry2 = sAttribute2 Then
                        mydebug.message("a", "securpassword.authenticate.Attribute2 authenticated OK")
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute2 & " Authenticated OK")
                    Else
                        mydebug.message("a", "securpassword.authenticate.Attribute2 failed authentication")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute2 & " Failed Check Access Denied")
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    If stry3 <> "" And stry3 = sAttribute3 Then
                        mydebug.message("a", "securpassword.authenticate.Attribute3 authenticated OK")
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute3 & " Authenticated OK")
                        ' After all three match, control jumps past the shorter branches to the
                        ' passcode stage.
                        GoTo NoSecretQuestions
                    Else
                        mydebug.message("a", "securpassword.authenticate.Attribute3 failed authentication")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute3 & " Failed Check Access Denied")
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                End If
                ' This is reached only when the third attribute is empty, because the
                ' three-attribute branch always returns or jumps.
                If envm.sPassword_Attribute <> "" AndAlso envm.sPassword_Attribute2 <> "" Then
                    Dim stry As String = CStr(seldap.getoneproperty(sDN, envm.sPassword_Attribute))
                    If Left(stry, 4) = "ERR," Then
                        mydebug.message("a", "securpassword.authenticate.Got " & stry)
                        log.Add(log.MessageType.Warning, sUserIDFQ, "Error getting LDAP Attribute " & envm.sPassword_Attribute)
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    Dim stry2 As String = CStr(seldap.getoneproperty(sDN, envm.sPassword_Attribute2))
                    If Left(stry2, 4) = "ERR," Then
                        mydebug.message("a", "securpassword.authenticate.Got " & stry2)
                        log.Add(log.MessageType.Warning, sUserIDFQ, "Error getting LDAP Attribute " & envm.sPassword_Attribute2)
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    mydebug.message("a", "securpassword.authenticate.Ldap Value Length=" & Len(stry))
                    mydebug.message("a", "securpassword.authenticate.Ldap Value2 Length=" & Len(stry2))
                    'cleanup values for test
                    stry = stry.ToLower
                    stry = Replace(stry, " ", "")
                    stry2 = stry2.ToLower
                    stry2 = Replace(stry2, " ", "")
                    sAttribute = sAttribute.ToLower
                    sAttribute = Replace(sAttribute, " ", "")
                    sAttribute2 = sAttribute2.ToLower
                    sAttribute2 = Replace(sAttribute2, " ", "")
                    mydebug.message("a", "securpassword.authenticate.cleaned up Ldap stored value length=" & Len(stry))
                    mydebug.message("a", "securpassword.authenticate.cleaned up Ldap stored value2 length=" & Len(stry2))
                    mydebug.message("a", "securpassword.authenticate.cleaned up entered value length=" & Len(sAttribute))
                    mydebug.message("a", "securpassword.authenticate.cleaned up entered value2 length=" & Len(sAttribute2))
                    If stry <> "" And stry = sAttribute Then
                        mydebug.message("a", "securpassword.authenticate.Attribute authenticated OK")
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute & " Authenticated OK")
                    Else
                        mydebug.message("a", "securpassword.authenticate.Attribute failed authentication")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute & " Failed Check Access Denied")
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If

                    If stry2 <> "" And stry2 = sAttribute2 Then
                        mydebug.message("a", "securpassword.authenticate.Attribute2 authenticated OK")
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute2 & " Authenticated OK")
                        GoTo NoSecretQuestions
                    Else
                        mydebug.message("a", "securpassword.authenticate.Attribute2 failed authentication")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute2 & " Failed Check Access Denied")
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If

                End If
                ' Single-attribute case: the second and third must both be empty, or the check
                ' falls through to the order error.
                If envm.sPassword_Attribute <> "" AndAlso envm.sPassword_Attribute2 = "" AndAlso envm.sPassword_Attribute3 = "" Then
                    Dim stry As String = CStr(seldap.getoneproperty(sDN, envm.sPassword_Attribute))
                    If Left(stry, 4) = "ERR," Then
                        mydebug.message("a", "securpassword.authenticate.Got " & stry)
                        log.Add(log.MessageType.Warning, sUserIDFQ, "Error getting LDAP Attribute " & envm.sPassword_Attribute)
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                    mydebug.message("a", "securpassword.authenticate.Ldap Value Length=" & Len(stry))

                    'cleanup values for test
                    stry = stry.ToLower
                    stry = Replace(stry, " ", "")
                    sAttribute = sAttribute.ToLower
                    sAttribute = Replace(sAttribute, " ", "")
                    mydebug.message("a", "securpassword.authenticate.cleaned up Ldap stored value length=" & Len(stry))
                    mydebug.message("a", "securpassword.authenticate.cleaned up entered value length=" & Len(sAttribute))
                    If stry <> "" And stry = sAttribute Then
                        mydebug.message("a", "securpassword.authenticate.Attribute authenticated OK")
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute & " Authenticated OK")
                        GoTo NoSecretQuestions
                    Else
                        mydebug.message("a", "securpassword.authenticate.Attribute failed authentication")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "LDAP Attribute " & envm.sPassword_Attribute & " Failed Check Access Denied")
                        sReturnStatus = "Denied"
                        Exit Sub
                    End If
                End If
                ' Reached only when the attribute settings fit none of the accepted patterns.
                mydebug.message("a", "securpassword.authenticate.Multiple Attributes are not defined in order")
                log.Add(log.MessageType.Warning, sUserIDFQ, "Multiple attributes must be defined in order in server.ini")
                sReturnStatus = "Denied"
                Exit Sub

            End If
        End If

NoSecretQuestions:

        ' When no passcode is required, passing the checks above is enough and a fixed success
        ' status is returned.
        If envm.bPassword_Require_Passcode = False Then
            sReturnStatus = "OK,AUTHOK"
            Exit Sub
        Else
            ' The passcode check is handed to auth with the same user and domain. Its status,
            ' reply text and entry-box flag are passed back to the caller unchanged.
            auth.sUserID = sUserID
            auth.sPasscode = sPasscode
            auth.sDomainNumber = sDomainNumber
            auth.bDebug = mydebug.bDebug
            auth.sRemoteIPAddress = "127.0.0.1"
            auth.log_CallingProcess = log.CallingProcess
            auth.bUseTwoStepAuthentication = bUseTwoStepAuthentication
            sReturnStatus = auth.authenticate()
            sReplyMessage = auth.sReplyMessage
            bHideEntryBox = auth.bHideEntryBox
        End If

        Exit Sub
' Logs the error and resumes with the statement after the one that failed.
ErrorHandler:
        Dim errString As String = " securpassword.authenticate.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        Resume Next
    End Sub
    ''' <summary>
    ''' Checks a passcode with no pin against the authentication data in the user record. Called
    ''' from authenticate only to decide whether to show the disabled-account notice.
    ''' </summary>
    Private Function checkpasscode(ByVal sPasscode_nopin As String, ByVal sUserData As String) As Boolean
        'in: passcode
        'out: boolean
        On Error GoTo ErrorHandler
        SetupUserIDFQ()
        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        seldap.remoteldap(sDomainNumber)
        ' The data is the 18 characters starting at position 18 of the record. The leading
        ' characters choose the mode: PW static, D day code, T temporary, or anything else a
        ' one-time code.
        Dim sdummy As String = Mid(sUserData, 18)
        sdummy = Left(sdummy, 18)
        Dim sPassword As String = ""
        Dim i As Integer
        Dim sResponse(3) As String

        If Left(sdummy, 2) = "PW" Then
            'static password check it is good allow access
            mydebug.message("a", "securpassword.checkpasscode.authentication mode=Static Code")
            ' The static password starts after the "PW" prefix, and "#" padding is dropped. For
            ' example, "PWabc" followed by "#" padding gives "abc".
            For i = 3 To Len(sdummy)
                If Mid(sdummy, i, 1) <> "#" Then
                    sPassword = sPassword & Mid(sdummy, i, 1)
                End If
            Next
            mydebug.message("a", "securpassword.checkpasscode.Static Password from LDAP length=" & Len(sPassword))
            If sPassword = sPasscode_nopin Then
                'The password is OK
                mydebug.message("a", "securpassword.checkpasscode.Passcode OK")
                Return True
            Else
                'The password check has failed so exit
                mydebug.message("a", "securpassword.checkpasscode.Static Passcode Bad")
                Return False
            End If
        ElseIf Left(sdummy, 1) = "D" Then
            'day code
            mydebug.message("a", "securpassword.checkpasscode.authentication mode=Day Code")
            ' Two 6-character day codes sit at zero-based offsets 2 and 8. A slot of "######" is
            ' empty and can never match.
            sResponse(1) = sdummy.Substring(2, 6) '1 is the users Day Code
            sResponse(2) = sdummy.Substring(8, 6) '2 is the users Day Code
            mydebug.message("a", "securpassword.checkpasscode.Daycode 1 length=" & Len(sResponse(1)))
            mydebug.message("a", "securpassword.checkpasscode.Daycode 2 length=" & Len(sResponse(2)))
            If (sResponse(1) <> "######" And sResponse(1) = sPasscode_nopin) Or (sResponse(2) <> "######" And sResponse(2) = sPasscode_nopin) Then
                mydebug.message("a", "securpassword.checkpasscode.Daycode OK")
                'The password is OK
                Return True
            Else
                mydebug.message("a", "securpassword.checkpasscode.Day Code Bad")
                log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Day Code Incorrect")
                Return False
            End If

        ElseIf Left(sdummy, 1) = "T" Then
            'tempory password check it is good allow access
            mydebug.message("a", "securpassword.checkpasscode.authentication mode=Tmp Static Code")
            ' The temporary password is read from the fourth character on, with "#" padding
            ' removed as in the static case.
            For i = 4 To Len(sdummy)
                If Mid(sdummy, i, 1) <> "#" Then
                    sPassword = sPassword & Mid(sdummy, i, 1)
                End If
            Next
            mydebug.message("a", "securpassword.checkpasscode.Tmp Password from LDAP length=" & Len(sPassword))
            If sPassword = sPasscode_nopin Then
                'The password is OK
                mydebug.message("a", "securpassword.checkpasscode.Passcode OK")
                Return True
            Else
                'The password check has failed so exit
                mydebug.message("a", "securpassword.checkpasscode.Tmp Static Passcode Bad")
                Return False
            End If
        Else
            'one time passcode
            sResponse(1) = Left(sdummy, 6) '1 is the users current smartcode
            sResponse(2) = Mid(sdummy, 7)
            sResponse(2) = Left(sResponse(2), 6) '2 is the users previous smartcode
            sResponse(3) = Right(sdummy, 6) '3 is the last six characters
            If (sResponse(1) <> "######" And sResponse(1) = sPasscode_nopin) Or (sResponse(2) <> "######" And sResponse(2) = sPasscode_nopin) Or (sResponse(3) <> "######" And sResponse(3) = sPasscode_nopin) Then
                'The password is OK
                mydebug.message("a", "securpassword.checkpasscode.Passcode OK")
                log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode")
                Return True
            Else
                mydebug.message("a", "securpassword.checkpasscode.One Time Passcode Bad")
                Return False
            End If

        End If
ErrorHandler:
        Dim errString As String = " securpassword.checkpasscode.---------- WARNING ERROR " & Err.Description
        Call mydebug.message("a", errString)
        Resume Next
    End Function
    ''' <summary>
    ''' Loads the user's current secret question and stored answer into sQuestion and sAnswer. sDN
    ''' must already be set, normally by authenticate, because every lookup here uses it.
    ''' </summary>
    Friend Function getquestion() As Boolean
        'in: userid
        'out: whether they failed or not
        On Error GoTo ErrorHandler
        SetupUserIDFQ()
        getquestion = False
        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        seldap.remoteldap(sDomainNumber)
        mydebug.message("a", "securpassword.getquestion.sDN=" & sDN)
        ' Slot 3 of the multi-valued attribute holds the control data. On "OK" the value is left
        ' in seldap.LDAPValue, and any other result is logged and returns False.
        Dim sTmp As String = seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 3, True)
        If sTmp <> "OK" Then
            mydebug.message("a", "securpassword.getquestion.getonepropertymulti returned " & sTmp)
            log.Add(log.MessageType.Warning, sUserIDFQ, sTmp)
            getquestion = False
            Exit Function
        End If
        Dim stry As String = CStr(seldap.LDAPValue)
        mydebug.message("a", "securpassword.getquestion.Question control=" & stry)
        ' Empty control data means the user never enrolled, so a message telling them to enrol is
        ' set.
        If stry = "" Then
            mydebug.message("a", "securpassword.getquestion.user has no enrol control data")
            log.Add(log.MessageType.Warning, sUserIDFQ, "User Has Not Answered Secret Questions and Must First Enrol")
            sMessage = "You Must First Enrol And Answer Your Secret Questions <BR> Contact Your Administrator"
            Return False
        End If

        'get step 3 if it's there
        If envm.bEnrolThreeSecretQuestions = True Then
            seldap.LDAPValue = ""
            sTmp = seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 6, True) 'get the answer
            If sTmp <> "OK" Then
                mydebug.message("a", "getquestion.getonepropertymulti returned " & sTmp)
                log.Add(log.MessageType.Warning, sUserIDFQ, sTmp)
                Return False
            End If
            If seldap.LDAPValue = "" Then
                mydebug.message("a", "getquestion.user has no answer for secret question 3")
                log.Add(log.MessageType.Warning, sUserIDFQ, "User Has Not Answered Secret Question Number Three and Must Re-Enrol")
                sMessage = "You Must First Enrol And Answer Your Third Secret Question <BR> Contact Your Administrator"
                Return False
            End If
        End If

        ' The seventh character of the control data is the slot number of the current question, as
        ' written by updatectrl after a six-digit date. For example, control data ending in "5"
        ' selects slot 5.
        Dim location As Integer = stry.Substring(6, 1) 'current question location

        mydebug.message("a", "securpassword.getquestion.current question location is SE" & location)
        sTmp = seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, location, True)
        If sTmp <> "OK" Then
            mydebug.message("a", "securpassword.getquestion.getonepropertymulti returned " & sTmp)
            log.Add(log.MessageType.Warning, sUserIDFQ, sTmp)
            Return False
        End If
        stry = CStr(seldap.LDAPValue) 'current question and answer
        mydebug.message("a", "securpassword.getquestion.current answer data length=" & Len(stry))

        ' The slot value is one digit for the question number followed by the answer. For example,
        ' "2blue" gives question number 2 and the answer "blue".
        Dim iCurrentQuestion As Integer = CInt(stry.Substring(0, 1))
        sAnswer = stry.Substring(1)

        Dim sEnrolQuestions As String = env.sDirData & "\ENROLTEMPLATE\"
        ' The question list comes from the enrol template for this user's domain, one question per
        ' line.
        Dim s As String = secommon.GetMultiDomainTemplate(sEnrolQuestions, "questions.txt", sUserID)
        Dim sFile As String = ""
        Dim a() As String = Split(s, vbCrLf)
        ' Question numbers are 1-based, so question 2 is the second line, at index 1.
        sQuestion = a(iCurrentQuestion - 1)
        Return True
ErrorHandler:
        Dim errString As String = " securpassword.getquestion.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        Resume Next
    End Function
    ''' <summary>
    ''' Sets the failed-authentication digit in the user record back to 0 and writes the record back
    ''' encrypted. The parameter hides the sUserID field.
    ''' </summary>
    Friend Sub resetfailedcount(ByVal sUserID As String)
        On Error GoTo ErrorHandler
        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        seldap.remoteldap(sDomainNumber)
        seldap.sUserID = sUserID
        Dim sUserData As String = seldap.getldapuser()
        If sUserData <> "" Then
            mydebug.message("a", "securpassword.resetfailedcount.updateuser.Resetting Failed Auth Count to 0")
            ' The counter is the 11th character. Keeping the first ten characters, writing "0" and
            ' appending from the 12th keeps every later position in place.
            Dim s As String = Left(sUserData, 10) & 0 & Mid(sUserData, 12)
            mydebug.message("a", "securpassword.resetfailedcount.updateuser.Updating LDAP data length=" & Len(s))
            ' The record is stored encrypted with env.sKey and cut to at most 64 characters before
            ' setldap writes it.
            Dim sEncryptedData As String = aes.EncryptASCII7(s, env.sKey)
            'make sure the length doesn't exceed 64, the ldap user name length
            sEncryptedData = Microsoft.VisualBasic.Left(sEncryptedData, 64) ' to avoid 30 char error message
            mydebug.message("a", "securpassword.resetfailedcount.updateuser.Encryped LDAP data=" & sEncryptedData)
            Dim sDummy As String = seldap.setldap(sEncryptedData)
        End If
        Exit Sub
ErrorHandler:
        Dim errString As String = " securpassword.resetfailedcount.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds one to the failed-authentication digit and disables the account once the limit is
    ''' reached. The record is written back the same way as in resetfailedcount.
    ''' </summary>
    Friend Sub failedcount(ByVal sUserID As String)
        On Error GoTo ErrorHandler
        SetupUserIDFQ()
        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        seldap.remoteldap(sDomainNumber)
        seldap.sUserID = sUserID
        Dim sUserData As String = seldap.getldapuser()
        If sUserData <> "" Then
            'get ldap stuff
            Dim s As String
            ' The counter is the single character at position 11, so it can only hold 0 to 9.
            Dim i As Short = CType(Left(Mid(sUserData, 11), 1), Short) ' the failed auth counter
            mydebug.message("a", "securpassword.failedcount.current count=" & CStr(i))
            i = CType(i + 1, Short)
            ' For example, with a limit of 3 and a stored 2, the new count 3 disables the account.
            ' With a limit of 12 and a stored 9, the new count 10 exceeds 9 and also disables it.
            If i >= envm.iMaxFailedLogin OrElse i > 9 Then
                'disable this user
                'only disable the account if it is not disabled, no point writing logs every day when a id attacked and the four digit pin is cracked
                If sUserData.Substring(0, 1) = "1" Then 'we need to disable the account id
                    mydebug.message("a", "securpassword.failedcount.updateuser.Disable this user")
                    log.Add(log.MessageType.Information, sUserIDFQ, "Too Many Failed Authentications User Disabled")
                    sUserData = "0" & Mid(sUserData, 2) ' change disabled/enabled 1/0 flag to disabled
                End If
                ' The stored count is capped at the limit, and never above 9, so the record keeps
                ' one digit and later fields do not shift.
                If envm.iMaxFailedLogin > 9 Then
                    i = 9 'maxout at 9 because it takes 2 characters in manage users
                Else
                    i = CType(envm.iMaxFailedLogin, Short)
                End If
            End If
            mydebug.message("a", "securpassword.failedcount.updateuser.Updating Failed Auth Count to " & CStr(i))
            s = Left(sUserData, 10) & i & Mid(sUserData, 12)
            mydebug.message("a", "securpassword.failedcount.updateuser.Updating LDAP data length=" & Len(s))
            Dim sEncryptedData As String = aes.EncryptASCII7(s, env.sKey)
            'make sure the length doesn't exceed 64, the ldap user name length
            sEncryptedData = Microsoft.VisualBasic.Left(sEncryptedData, 64) ' to avoid 30 char error message
            mydebug.message("a", "securpassword.failedcount.updateuser.Encryped LDAP data=" & sEncryptedData)
            Dim sDummy As String = seldap.setldap(sEncryptedData)
        End If
        Exit Sub
ErrorHandler:
        Dim errString As String = " securpassword.failedcount.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        Resume Next
    End Sub
    ''' <summary>
    ''' Moves the user's control data to the next secret question slot and stamps it with today's
    ''' date, so the next getquestion call asks a different question.
    ''' </summary>
    Friend Sub updatectrl(ByRef sDN As String)
        On Error GoTo ErrorHandler
        mydebug.message("a", "securpassword.updatectrl.called sDN=" & sDN)
        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        seldap.remoteldap(sDomainNumber)
        SetupUserIDFQ()
        Dim sUserData As String = ""
        Dim ldaps As String = ""
        Dim sLDAPDate As String = ""
        ldaps = seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 3, True)
        If ldaps <> "OK" Then
            mydebug.message("a", "securpassword.updatectrl.getonepropertymulti returned " & ldaps)
            log.Add(log.MessageType.Warning, sUserIDFQ, ldaps)
            Exit Sub
        End If
        sUserData = CStr(seldap.LDAPValue)

        Dim dte As DateTime = DateTime.Now
        ' Month and day are padded to two digits, and the year is cut to its last two digits,
        ' giving six characters in day, month, year order.
        Dim month As String = dte.Month
        If month < 10 Then
            month = "0" & month
        End If
        Dim day As String = dte.Day
        If day < 10 Then
            day = "0" & day
        End If
        sLDAPDate = day & month & dte.Year.ToString.Substring(2, 2)
        mydebug.message("a", "securpassword.updatectrl.Date=" & sLDAPDate)
        ' The seventh character holds the current slot, just after the six-digit date.
        Dim location As Integer = sUserData.Substring(6, 1)
        mydebug.message("a", "securpassword.updatectrl.current question location is SE" & location)
        'update to the next one
        If location = 4 Then
            location = 5
        ElseIf location = 5 And envm.bEnrolThreeSecretQuestions = True Then
            location = 6
        Else
            location = 4
        End If

        ' The date and the new digit form the new control value, so the digit lands at index 6,
        ' where getquestion reads it.
        Dim sUpdated As String = sLDAPDate & location
        mydebug.message("a", "securpassword.updatectrl.Updated control data=" & sUpdated)
        Dim sTmp As String = seldap.setonepropertymulti(seldap.sDN, seldap.sLdapAttribute2, 3, sUpdated, True)
        If sTmp <> "OK" Then
            mydebug.message("a", "securpassword.updatectrl.setonepropertymulti returned " & sTmp)
            log.Add(log.MessageType.Warning, sUserIDFQ, sTmp)
        End If

        Exit Sub
ErrorHandler:
        Dim errString As String = " securpassword.updatectrl.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        Resume Next
    End Sub
    ''' <summary>
    ''' Reads a whole text file into a string. It has no error handler of its own.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        Dim FILE_NAME As String = sFile
        Dim objReader As New System.IO.StreamReader(FILE_NAME)
        Dim stryData As String
        mydebug.message("a", "securpassword.getfile.opening file " & sFile)
        stryData = objReader.ReadToEnd()
        objReader.Close()
        getfile = stryData
    End Function
    ''' <summary>
    ''' Builds a Set-Cookie value: the name, then the URL-encoded string
    ''' "user:HHmm00:ddMMyyyy:domain:flag:mac". check_cookie verifies it and enforces the timeout.
    ''' </summary>
    Friend Function createcookie(ByVal sUserID As String, ByVal sDomainNumber As String, ByVal bAnswerOK As Boolean) As String
        ' in: The userid
        ' out: The Cookie
        On Error GoTo ErrorHandler
        Dim sTime As String = ""
        Dim sDate As String = ""
        Dim sData As String = ""
        Dim sHash As String = ""
        Dim now As DateTime = DateTime.Now
        Dim Hour As String
        Dim Minute As String

        Hour = now.Hour
        If Hour < 10 Then
            Hour = "0" & Hour
        End If
        Minute = now.Minute
        If Minute < 10 Then
            Minute = "0" & Minute
        End If
        ' Seconds are always "00", so the cookie time is rounded down to the minute. For example,
        ' 09:05:42 gives "090500".
        sTime = Hour & Minute & "00"
        mydebug.message("a", "securpassword.create_cookie.Time=" & sTime)

        Dim month As String
        Dim day As String
        month = now.Month
        If month < 10 Then
            month = "0" & month
        End If
        day = now.Day
        If day < 10 Then
            day = "0" & day
        End If
        ' The year keeps all four digits here, which check_cookie relies on when it reads four
        ' characters from index 4.
        sDate = day & month & now.Year
        mydebug.message("a", "securpassword.create_cookie.Date=" & sDate)

        Dim sEncodedCookie As String
        ' CStr of a Boolean gives "True" or "False". check_cookie compares the fifth field with
        ' "False".
        sData = sUserID & ":" & sTime & ":" & sDate & ":" & sDomainNumber & ":" & CStr(bAnswerOK)
        mydebug.message("a", "create_cookie.Cookie Data=" & sData)
        ' The MAC covers the five data fields before URL encoding, and check_cookie recomputes it
        ' over the same colon-joined fields.
        sHash = CookieMac(sData)

        sEncodedCookie = seURLEncode(sData & ":" & sHash)
        mydebug.message("a", "securpassword.createcookie.Cookie=LorviLinPassword=" & sEncodedCookie)
        createcookie = "LorviLinPassword=" & sEncodedCookie
        Exit Function
ErrorHandler:
        Dim errString As String = " securpassword.createcookie.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number
        Call mydebug.message("a", errString)
        Resume Next
    End Function
    ''' <summary>
    ''' Returns "False" for a missing, truncated, expired or altered cookie. It returns
    ''' "SE_CHECK_ANSWER" when the answer flag is False, and otherwise the user ID. On success it
    ''' also sets sUserID, sDomainNumber and sUserIDFQ.
    ''' </summary>
    Friend Function check_cookie(ByVal sLorviLin As String, ByVal iInactive As Integer) As String
        'checks the cookie is good
        'in: all cookie cookie
        'out: "False" or userid

        On Error GoTo ErrorHandler
        mydebug.message("a", "securpassword.check_cookie.Running check_cookie Function")
        check_cookie = "False"
        'check session cookie
        Dim sData As String
        Dim uid As String
        Dim sSubstring As String
        Dim a() As String
        Dim sHash As String

        If sLorviLin = "" Then
            ' The lorvilin cookie is not present
            Exit Function
        Else
            'get cookie data
            a = Split(sLorviLin, ":")
            uid = a(0)
            ' Exactly six fields are needed: user, time, date, domain, answer flag and MAC.
            If UBound(a) = 5 Then
                Dim tCurrentDateTime As DateTime = DateTime.Now
                mydebug.message("a", "securpassword.Check_cookie.Current Time=" & tCurrentDateTime.ToString)
                ' The cookie time is rebuilt from the ddMMyyyy date and the HHmmss time fields.
                Dim tCookieDateTime As New DateTime(CInt(a(2).Substring(4, 4)), CInt(a(2).Substring(2, 2)), CInt(a(2).Substring(0, 2)), CInt(a(1).Substring(0, 2)), CInt(a(1).Substring(2, 2)), CInt(a(1).Substring(4, 2)))
                mydebug.message("a", "securpassword.Check_cookie.Cookie Time=" & tCookieDateTime.ToString)
                Dim tOffsetDateTime As DateTime = tCookieDateTime.AddMinutes(iInactive)
                mydebug.message("a", "securpassword.Check_cookie.Cookie Time Plus Timeout=" & tOffsetDateTime.ToString)
                ' The cookie is valid until iInactive minutes after it was made. For example, a
                ' cookie made at 09:05:00 with a limit of 15 is accepted only before 09:20:00.
                If DateTime.Compare(tCurrentDateTime, tOffsetDateTime) < 0 Then
                    mydebug.message("a", "securpassword.Check_cookie.Session cookie hasn't timed out")
                    ' it is still in the inactve timeout
                    mydebug.message("a", "securpassword.Check_cookie.Data to ReHash=" & a(0) & ":" & a(1) & ":" & a(2) & ":" & a(3) & ":" & a(4))
                    ' The MAC is recomputed over the first five fields as received, so any change
                    ' to user, time, date, domain or flag makes the comparison fail.
                    sHash = CookieMac(a(0) & ":" & a(1) & ":" & a(2) & ":" & a(3) & ":" & a(4))

                    mydebug.message("a", "securpassword.Check_cookie.Rehash=" & sHash)
                    If MacEquals(sHash, a(5)) Then
                        mydebug.message("a", "securpassword.Check_cookie.Hash checked out OK")
                        sUserID = a(0)
                        sDomainNumber = a(3)
                        SetupUserIDFQ()
                        ' A False answer flag means the secret question has not been answered yet,
                        ' so the caller is told to check the answer before the user ID is
                        ' released.
                        If a(4) = "False" Then
                            check_cookie = "SE_CHECK_ANSWER"
                        Else
                            check_cookie = a(0) 'sUserID
                            check_cookie = seURLDecode(check_cookie)
                        End If
                    Else
                        mydebug.message("a", "securpassword.check_cookie.Hash failed!, cookie has been changed!")
                        Call log.Add(log.MessageType.AccessDeniad, uid, "LorviLin Cookie Has Been Tampered With!")
                        check_cookie = "False"
                    End If
                Else
                    mydebug.message("a", "securpassword.check_cookie.Session cookie timed out!")
                    Call log.Add(log.MessageType.AccessDeniad, uid, "LorviLin Cookie Timed Out")
                    check_cookie = "False"
                End If
            Else
                mydebug.message("a", "securpassword.check_cookie.Cookie has been Truncated, there should be 4 fields")
                Call log.Add(log.MessageType.AccessDeniad, uid, "LorviLin Cookie Truncated")
                check_cookie = "False"
            End If
        End If

        mydebug.message("a", "securpassword.check_cookie.Returning " & check_cookie)
        Exit Function
ErrorHandler:
        Dim errString As String = " securpassword.check_cookie.---------- WARNING ERROR " & Err.Description
        Call mydebug.message("a", errString)
        Resume Next
    End Function
    ''' <summary>
    ''' Computes HMAC-SHA256 over the UTF-8 bytes of the data, keyed with the UTF-8 bytes of
    ''' env.sKey. The result is 64 lower-case hex characters.
    ''' </summary>
    Private Function CookieMac(ByVal sMacData As String) As String
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(env.sKey))
            Dim bMac() As Byte = hmac.ComputeHash(Encoding.UTF8.GetBytes(sMacData))
            Dim sb As New StringBuilder(bMac.Length * 2)
            For Each bItem As Byte In bMac
                sb.Append(bItem.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function
    ''' <summary>
    ''' Compares two MAC strings by ORing together the XOR of every character pair. The loop always
    ''' runs to the end, so its time does not depend on where the first difference is.
    ''' </summary>
    Private Function MacEquals(ByVal sExpected As String, ByVal sActual As String) As Boolean
        ' A Nothing value or a length difference returns False before the loop, since the loop
        ' indexes both strings by position.
        If sExpected Is Nothing OrElse sActual Is Nothing OrElse sExpected.Length <> sActual.Length Then
            Return False
        End If
        Dim iDiff As Integer = 0
        For iPos As Integer = 0 To sExpected.Length - 1
            iDiff = iDiff Or (AscW(sExpected(iPos)) Xor AscW(sActual(iPos)))
        Next
        Return iDiff = 0
    End Function
    ''' <summary>
    ''' URL-encodes text in the character set named by env.sStringEncoding; used for both the cookie
    ''' and mail message bodies.
    ''' </summary>
    Function seURLEncode(ByRef StringToEncode As String) As String

        ' use this function to do a browser encode
        On Error GoTo ErrorHandler
        Dim e As Encoding
        e = Encoding.GetEncoding(env.sStringEncoding)
        seURLEncode = System.Web.HttpUtility.UrlEncode(StringToEncode, e)
        Exit Function
ErrorHandler:
        Call mydebug.message("a", " securpassword.seURLEncode.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Reverses seURLEncode with the same configured character set.
    ''' </summary>
    Function seURLDecode(ByRef StringToDecode As String) As String
        On Error GoTo ErrorHandler
        Dim e As Encoding = Encoding.GetEncoding(env.sStringEncoding)
        seURLDecode = System.Web.HttpUtility.UrlDecode(StringToDecode, e)
        Exit Function
ErrorHandler:
        Call mydebug.message("a", " securpassword.seURLDecode.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Sets the user's directory password to sPassword. On AD it also forces a change at next
    ''' logon, unlocks a locked account and reports a disabled one. It then mails and logs an alert,
    ''' and returns False with sMessage set on any failure.
    ''' </summary>
    Friend Function setpassword(ByVal sPassword As String) As Boolean
        'in: userid, domainnumber, password
        'out: Whether it worked or not
        On Error GoTo ErrorHandler
        Dim sResponse As String = ""
        Dim sNewPasscode As String = sPassword
        SetupUserIDFQ()

        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        'set up ldap for this domain
        If sDomainNumber <> "1" Then
            If seldap.remoteldap(sDomainNumber) = False Then
                mydebug.message("a", "securpassword.setpassword.error setting up multidomain")
                sMessage = "Error setting up multi-domain, check LorviLin log for details"
                Return False
            End If
        Else
            seldap.remoteldap(sDomainNumber)
        End If

        ' reverse password if AD
        If seldap.sLdapType = "AD" Then
            Dim sTemp As String = ""
            For i As Integer = sPassword.Length - 1 To 0 Step -1
                sTemp &= sPassword.Substring(i, 1)
            Next
            mydebug.message("a", "securpassword.setpassword.reversed temp password")
            sPassword = sTemp
        End If
        sResponse = seldap.setuserpassword(sPassword, sDN)
        If sResponse <> "OK" Then
            mydebug.message("a", "securpassword.setpassword.setuserpassword returned " & sResponse)
            ' A response starting with this 22-character text is replaced by a friendlier message
            ' about the password rules.
            If Left(sResponse, 22) = "Pin & Code do not meet" Then
                sMessage = "Error, New password does not meet Microsoft Windows password requirements, try using upper case characters and numbers"
            Else
                sMessage = sResponse
            End If
            Return False
        End If
        ' This will reset the user’s Windows password to the new value specified.
        If seldap.sLdapType = "AD" Then
            mydebug.message("a", "securpassword.setpassword.setting change password on next login")
            ' Setting pwdLastSet to 0 makes AD require a password change at the next logon.
            seldap.setoneproperty(sDN, "pwdlastset", "0")
            'unlock the account
            Dim uac As Integer = seldap.getoneproperty(sDN, "msDS-User-Account-Control-Computed")
            Dim sUAC As String = CStr(uac)
            Dim bLockedOut As Boolean = False
            ' Bit 16 of the computed account control value is the lockout flag. Setting
            ' lockoutTime to 0 clears the lockout.
            If Convert.ToBoolean(uac And 16) Then
                mydebug.message("a", "securpassword.setpassword.account is locked out, unlocking")
                bLockedOut = True
                seldap.setoneproperty(sDN, "lockoutTime", "0")
            Else
                mydebug.message("a", "securpassword.setpassword.account is not locked")
            End If
            mydebug.message("a", "securpassword.setpassword.calling seldap.changeuserpassword")
            seldap.sDN = sDN
            ' The password is set again through changeuserpassword, with the reversed value and
            ' the value as entered. bLockedOut lets a failure here be logged as an unlock problem
            ' too.
            sResponse = seldap.changeuserpassword(sPassword, sNewPasscode)
            If sResponse <> "OK" Then
                mydebug.message("a", "securpassword.setpassword.setuserpassword returned " & sResponse)
                If bLockedOut Then
                    Call log.Add(log.MessageType.Warning, sUserIDFQ, " Windows Password Reset but Windows Lock Unlock Failed")
                End If
                sMessage = sResponse
                Return False
            End If
            If bLockedOut Then
                log.Add(log.MessageType.Information, sUserIDFQ, " Windows Account Has Been Unlocked")
            End If
            Dim uac2 As Integer = seldap.getoneproperty(sDN, "userAccountControl")
            ' Bit 2 of userAccountControl marks a disabled account. This is only logged and does
            ' not fail the reset.
            If Convert.ToBoolean(uac2 And 2) Then
                mydebug.message("a", "securpassword.setpassword.Microsoft account is disabled")
                log.Add(log.MessageType.Information, sUserIDFQ, " Windows Account is Disabled")
            End If
        End If

        'send the mail
        Dim sFile As String
        Dim s As String
        Dim sLDAPTo As String
        sFile = env.sDirData & "\MAILTEMPLATE\"
        ' The alert text comes from a mail template, with $USERID$ replaced by the user ID.
        s = getfile(sFile & "AlertPasswordReset.txt")
        s = Replace(s, "$USERID$", sUserID)
        ' redundant, we get to this routine by sending an SE_RESET_USERID meaning there is a userid of some sort
        ' leave it here though for the time being
        If sUserID = "" Then
            sUserID = seldap.getoneproperty(sDN, "cn")
        End If
        ' The mail goes only to the address in the configured mail attribute. Without one, no mail
        ' is sent, and the sendmail result is not checked.
        sLDAPTo = seldap.getoneproperty(sDN, seldap.sLdapMailAttribute)
        If sLDAPTo <> "" Then
            sendmail(s, sLDAPTo)
        End If

        ' A plain user ID is qualified with the name of the selected domain. The log entry below,
        ' though, uses sUserIDFQ.
        If InStr(sUserID, "\") = 0 And InStr(sUserID, "@") = 0 Then
            sUserID = sUserID & "@" & seldap.getdomainname(sDomainNumber)
        End If
        log.Add(log.MessageType.Information, sUserIDFQ, " Windows Password Reset", log.AlertType.PasswordReset)
        Return True
ErrorHandler:
        Dim errString As String = " securpassword.setpassword.---------- WARNING ERROR " & Err.Description
        Call mydebug.message("a", errString)
        Resume Next
    End Function
    ''' <summary>
    ''' Queues a mail alert as a line-based record through secommon.writesmsid. It returns "OK", or
    ''' an error string when no message number is given back.
    ''' </summary>
    Private Function sendmail(ByRef sMessage As String, ByVal sRecipient As String) As String

        ' use this sub to send a mail
        ' in: message, recipient
        'out: ok or error
        On Error GoTo ErrorHandler
        Dim sCache As String = ""
        ' Like setpassword, this qualifies the sUserID field in place when it has neither a
        ' backslash nor "@".
        If InStr(sUserID, "\") = 0 And InStr(sUserID, "@") = 0 Then
            sUserID = sUserID & "@" & seldap.getdomainname(sDomainNumber)
        End If
        ' The message is URL-encoded so that line breaks from the template cannot break the
        ' one-line-per-key record.
        Dim sEncodedMessage As String = seURLEncode(sMessage)
        sCache = "FLAG AUTH" & vbCrLf
        ' The recipient follows "EMAIL" directly, with no space, inside the MOBILE_NUMBER line.
        sCache = sCache & "MOBILE_NUMBER EMAIL" & sRecipient & vbCrLf
        sCache = sCache & "MESSAGE " & sEncodedMessage & vbCrLf
        sCache = sCache & "SENDER " & env.sMailAdmin & vbCrLf
        sCache = sCache & "REALTIME False" & vbCrLf
        sCache = sCache & "ALERT True" & vbCrLf
        ' queue the message and get its smsid
        Dim sId As String = secommon.writesmsid(sCache)
        ' writesmsid returns "ERROR" when it cannot get a message number; any other value is taken
        ' as the queued id.
        If sId = "ERROR" Then
            Return "ERROR, failed to get the existing smsid message number"
        End If
        mydebug.message("a", "securmail.sendmail.returning OK")
        Return "OK"
ErrorHandler:
        Call mydebug.message("a", " securmail.sendmail.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End Function
End Class
