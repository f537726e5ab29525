' Handles administrator edits to a recipient mailbox. goRECPUPDATE reads the query flags and takes
' one of two paths. It either deletes the mailbox's messages, control file and list entry, or it
' rewrites the encrypted control file's mobile number, auth code or password and failed-login
' count and then redirects to the recipient page. The control file's lines are split into MailID,
' which is not declared inside goRECPUPDATE, and recperror reads the same array to redisplay the
' form, so recperror only works after that array is loaded. goLOGOUT renders the logout page, and
' UpdateLicence checks and stores a licence key.
Imports adminAPI
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports System.DirectoryServices

Partial Module Main

    ''' <summary>
    ''' Only full or help-desk admins get past the first check. The order of the later steps
    ''' matters: the enable and disable logic sets sFailed, mobile validation can force a resend,
    ''' and a typed password overrides both before the control file is written.
    ''' </summary>
    Private Sub goRECPUPDATE()
        ' With Resume Next in the handler, any failing statement is logged and execution carries
        ' on with the next one, so later steps may run on partly loaded values.
        On Error GoTo labard

        Dim bEnabled, bDelete, bResend, bFailedReset, bEnablePasswd As Boolean

        Dim sPassword, sPasswordField, sMobileNow, sRecipient, sCTLFile, sAuthorized As String
        Dim sDecryptedFile, sEncryptedFile As String
        Dim sRedirectlocation As String
        Dim sMessageID As String

        mydebug.message("a", "goRECPUPDATE.Called", "")
        If bFullAdmin = True Or bHelpDeskAdmin = True Then
            mydebug.message("a", "goRECPUPDATE.Recipients menu is allowed", "")
        Else
            mydebug.message("a", "goRECPUPDATE.Recipients menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        bEnabled = False
        bDelete = False
        bResend = False
        bFailedReset = False
        bEnablePasswd = False

        sPassword = ""
        sPasswordField = ""

        ' Only the presence of each key matters here; any value, even an empty one, sets the flag.
        If nvQuery("enable") IsNot Nothing Then
            bEnabled = True
        End If
        If nvQuery("delete") IsNot Nothing Then
            bDelete = True
        End If
        If nvQuery("resend") IsNot Nothing Then
            bResend = True
        End If
        If nvQuery("failedreset") IsNot Nothing Then
            bFailedReset = True
        End If
        If nvQuery("enablepw") IsNot Nothing Then
            bEnablePasswd = True
        End If
        ' A blank mobile field leaves the module-level sMobile as it already was.
        If Not IsNullOrBlank(nvQuery, "mobile") Then
            sMobile = nvQuery("mobile")
        End If
        ' The form echoes a stored password as asterisks, so a submitted value made only of
        ' asterisks means unchanged. For example, "****" builds "****", matches, and is cleared to
        ' "".
        If Not IsNullOrBlank(nvQuery, "password") Then
            sPassword = nvQuery("password")
            Dim iLen As Integer = sPassword.Length
            Dim i As Integer
            For i = 1 To iLen
                sPasswordField = sPasswordField + "*"
            Next
            If sPassword = sPasswordField Then
                sPassword = ""
            End If
        End If
        If Not IsNullOrBlank(nvQuery, "mailboxid") Then
            sMailboxID = nvQuery("mailboxid")
        End If
        ' The ID becomes part of a file path, so it must resolve to a file directly inside the
        ' MAILBOX directory.
        If Not IsMailboxFileInBase(sMailboxID) Then
            mydebug.message("a", "goRECPUPDATE.MailboxID does not name a mailbox file, sending error", "")
            Senderror("Invalid Mailbox ID", False)
            Exit Sub
        End If

        mydebug.message("a", "goRECPUPDATE.bEnabled=" & bEnabled, "")
        mydebug.message("a", "goRECPUPDATE.bDelete=" & bDelete, "")
        mydebug.message("a", "goRECPUPDATE.bResend=" & bResend, "")
        mydebug.message("a", "goRECPUPDATE.sMobile=" & sMobile, "")
        mydebug.message("a", "goRECPUPDATE.bFailedReset=" & bFailedReset, "")
        mydebug.message("a", "goRECPUPDATE.bEnablePasswd=" & bEnablePasswd, "")
        ' Only the asterisk mask is logged, never the typed password.
        mydebug.message("a", "goRECPUPDATE.sPassword=", sPasswordField)
        mydebug.message("a", "goRECPUPDATE.sMailboxID=" & sMailboxID, "")

        ' Deletion runs its own steps, then shows the recipient list and returns without touching
        ' the update logic below.
        If bDelete = True Then
            'Call Message Cleanup
            Dim oMessage As New Message(envm)
            oMessage.sMailBoxID = sMailboxID
            oMessage.sMessageDir = AppEnvironment.sDirData & "\MESSAGES\"
            oMessage.sMailBoxDir = AppEnvironment.sDirData & "\MAILBOX\"
            oMessage.sFlag = "STORE"
            mydebug.message("a", "goRECPUPDATE.Deleting MailboxID " & sMailboxID, "")
            sCTLFile = AppEnvironment.sDirData & "\MAILBOX\" & sMailboxID & "_CTL"
            If System.IO.File.Exists(sCTLFile) Then
                Dim sInputFile, sMessageList As String
                sInputFile = getfile(sCTLFile)
                ' The control file is decrypted with oCrypt, while the mailbox list below uses
                ' _aesCipher; each file must be written back with the cipher that read it.
                sDecryptedFile = oCrypt.Decrypt(sInputFile, AppEnvironment.sKey)
                Dim MailID() As String = Split(sDecryptedFile, vbCrLf)
                mydebug.message("a", "goRECPUPDATE.MailboxID file=" & MaskedCTL(MailID), "")
                sRecipient = MailID(0).Substring(14)
                mydebug.message("a", "goRECPUPDATE.email=" & sRecipient, "")
                oMessage.sRecipient = sRecipient
                sMessageList = MailID(5).Substring(12)
                mydebug.message("a", "goRECPUPDATE.MessageList=" & sMessageList, "")
                Dim MessageList() As String = Split(sMessageList, " ")
                ' Empty entries from doubled or trailing spaces are skipped. Each real ID is
                ' deleted and then cleaned up through the same Message object.
                For Each sMessageID In MessageList
                    If sMessageID <> "" Then
                        oMessage.sMessageID = sMessageID
                        oMessage.Delete()
                        oMessage.Cleanup()
                    End If
                Next

                ' The control file is removed only after its message list has been processed,
                ' because the list is read from it.
                System.IO.File.Delete(sCTLFile)
            End If
            'Remove Mailboxid from MAILBOXID_LIST
            Dim sMailBoxIDList As String = getfile(AppEnvironment.sDirData & "\CONTROL\MAILBOXID_LIST")
            sMailBoxIDList = _aesCipher.DecryptStrStr(sMailBoxIDList, AppEnvironment.sKey, True)
            Dim sMailBoxIDListArray() As String = Split(sMailBoxIDList, vbCrLf)
            Dim sNewMailboxidList As String = ""
            For Each line In sMailBoxIDListArray
                ' Only the line whose ID (after "address=") equals the ID exactly is dropped.
                If Mid(line, InStr(line, "=") + 1) <> sMailboxID Then
                    sNewMailboxidList = sNewMailboxidList & line & vbCrLf
                End If
            Next
            ' Kept lines are rejoined with a CRLF after each one and re-encrypted with the same
            ' cipher, key and flag used to read them.
            sMailBoxIDList = _aesCipher.EncryptStrStr(sNewMailboxidList, AppEnvironment.sKey, True)
            Dim writer2 As New IO.StreamWriter(AppEnvironment.sDirData & "\CONTROL\MAILBOXID_LIST")
            writer2.Write(sMailBoxIDList)
            writer2.Close()

            goRECIPIENTS()
            Exit Sub
        End If

        ' Typing any password switches the account to password mode even if the checkbox was left
        ' clear.
        If Len(sPassword) > 0 Then
            mydebug.message("a", "goRECPUPDATE.password entered, setting EnablePasswd to true", "")
            bEnablePasswd = True
        End If

        sCTLFile = AppEnvironment.sDirData & "\MAILBOX\" & sMailboxID & "_CTL"
        sDecryptedFile = getfile(sCTLFile)
        ' The names are reversed here: sDecryptedFile holds the raw encrypted file and
        ' sEncryptedFile holds the decrypted text.
        sEncryptedFile = oCrypt.Decrypt(sDecryptedFile, AppEnvironment.sKey)
        MailID = Split(sEncryptedFile, vbCrLf)
        mydebug.message("a", "goRECPUPDATE.MailboxID file:" & vbCrLf & MaskedCTL(MailID), "")
        ' Mid from position 15 is the same as Substring(14), so it skips the same 14-character
        ' prefix used in the delete path.
        sRecipient = Mid(MailID(0), 15)
        mydebug.message("a", "goRECPUPDATE.Email Address=" & sRecipient, "")

        If sFailed <> "0" Then
            'Account has failed in past
            sFailed = MailID(3).Substring(12)
            mydebug.message("a", "goRECPUPDATE.Existing Failed count=" & sFailed, "")
            ' The string is compared numerically. A stored "12" with enable ticked resets to "0",
            ' while "3" stays "3", since only counts above 9 mean disabled.
            If sFailed > 9 And bEnabled = True Then
                'Account is being reenabled
                sFailed = "0"
                mydebug.message("a", "goRECPUPDATE.User being re-enabled, setting sFailed to " & sFailed, "")
                log.Add(AuditLog.MessageType.Information, sAdministrator, "SecurMail Recipient MailBoxID " & sMailboxID & "(" & sRecipient & ") " & "Enabled", AuditLog.AlertType.None)
                ' A re-enabled passcode account gets a fresh code; a password account keeps its
                ' password.
                If bEnablePasswd = False Then
                    ' send a new auth code
                    bResend = True
                End If
            End If
        End If

        If bFailedReset Then
            sFailed = "0"
        End If

        ' An unticked enable box marks the account disabled by writing 10, the value recperror
        ' treats as not enabled.
        If bEnabled = False Then
            mydebug.message("a", "goRECPUPDATE.Disabling this Account (Failed auth set to 10)", "")
            log.Add(AuditLog.MessageType.Information, sAdministrator, "SecurMail Recipient MailBoxID " & sMailboxID & "(" & sRecipient & ") " & "Disabled", AuditLog.AlertType.None)
            sFailed = "10"
        End If

        ' A resend request outranks the password checkbox, unless a password was typed; that case
        ' is handled again further down.
        If bResend And bEnablePasswd Then
            'no point in sending passcode if using password
            bEnablePasswd = False
        End If

        ' Passcode accounts need a mobile number to send codes to.
        If sMobile = "" And bEnablePasswd = False Then
            mydebug.message("a", "goRECPUPDATE.No Mobile number, this is required for new user activation", "")
            recperror("Required", "")
            Exit Sub
        End If

        ' Only the ASCII digits 0 to 9 pass, so "+447700" or "07700 900" is rejected with the form
        ' redisplayed.
        If sMobile <> "" Then
            Dim sNumber As String
            For i As Integer = 0 To sMobile.Length - 1
                sNumber = sMobile.Substring(i, 1)
                If sNumber <> "1" And sNumber <> "2" _
                    And sNumber <> "3" And sNumber <> "4" _
                    And sNumber <> "5" And sNumber <> "6" _
                    And sNumber <> "7" And sNumber <> "8" _
                    And sNumber <> "9" And sNumber <> "0" Then
                    mydebug.message("a", "goRECPUPDATE.Mobile number is not made up of numbers only!, sending warning", "")
                    recperror("Numbers Only", "")
                    Exit Sub
                End If
            Next
            ' The stored mobile follows the 14-character "MOBILE_NUMBER " prefix. A stored value
            ' of "PASSWORD" marks a password account.
            sMobileNow = Mid(MailID(1), 15)
            mydebug.message("a", "goRECPUPDATE.Old Mobile number=" & sMobileNow, "")
            If sMobile <> sMobileNow Then
                log.Add(AuditLog.MessageType.Information, sAdministrator, "SecurMail Recipient MailBoxID " & sMailboxID & "(" & sRecipient & ") " & "Mobile Number Changed To " & sMobile, AuditLog.AlertType.None)
                If bEnablePasswd = False Then
                    bResend = True
                End If
            End If
            'Remove auth code if previously using a password
            If sMobileNow = "PASSWORD" Then
                bResend = True
                log.Add(AuditLog.MessageType.Information, sAdministrator, "SecurMail Recipient MailBoxID " & sMailboxID & "(" & sRecipient & ") " & "Authentication Method Changed To Passcode", AuditLog.AlertType.None)
            End If
        End If

        sAuthorized = MailID(2).Substring(9)
        mydebug.message("a", "goRECPUPDATE.Existing Passcode=" & New String("*"c, sAuthorized.Length), "")
        ' And binds tighter than Or. The block runs when switching a passcode account to password
        ' mode, or whenever a password was typed.
        If bEnablePasswd = True And MailID(1).Substring(14) <> "PASSWORD" _
            Or Len(sPassword) > 0 Then
            If sPassword = "" Then
                mydebug.message("a", "goRECPUPDATE.No password entered, sending warning", "")
                recperror("", "Required")
                Exit Sub
            End If
            ' Password accounts store "PASSWORD" as the mobile and the password itself as the auth
            ' code. Clearing bResend stops the new password being overwritten by a generated code.
            sMobile = "PASSWORD"
            sAuthorized = sPassword
            bEnablePasswd = True
            bResend = False
            mydebug.message("a", "goRECPUPDATE.Mobile Number set to " & sMobile, "")
            log.Add(AuditLog.MessageType.Information, sAdministrator, "SecurMail Recipient MailBoxID " & sMailboxID & "(" & sRecipient & ") " & "Authentication Method Changed To Password", AuditLog.AlertType.None)
        End If

        If bResend = True Then
            'Get Authcode
            mydebug.message("a", "goRECPUPDATE.Creating a new Passcode", "")
            ' The code returned by sendauthcode3 becomes the stored auth code.
            sAuthorized = sendauthcode3(sMobile)
        End If

        ' An empty sMobile keeps the existing mobile line unchanged.
        If sMobile <> "" Then
            'reserialise
            MailID(1) = "MOBILE_NUMBER " & sMobile
        End If

        MailID(2) = "AUTHCODE " & sAuthorized
        MailID(3) = "FAILED_AUTH " & sFailed

        sEncryptedFile = Join(MailID, vbCrLf)
        mydebug.message("a", "goRECPUPDATE.New MAILBOXID file:" & vbCrLf & MaskedCTL(MailID), "")
        sDecryptedFile = oCrypt.Encrypt(sEncryptedFile, AppEnvironment.sKey)
        Dim writer As New StreamWriter(AppEnvironment.sDirData & "\MAILBOX\" & sMailboxID & "_CTL")
        writer.Write(sDecryptedFile)
        writer.Close()
        ' The redirect carries the mailbox ID and the cookie nonce so the show page can reload the
        ' saved record.
        sRedirectlocation = sAdminURL & "?action=recpshow&mailboxid=" & sMailboxID & "&senonce=" & sCookieNonce
        mydebug.message("a", "goRECPUPDATE.sending " & sRedirectlocation & " as redirect location", "")
        send_data("", sRedirectlocation)

        Exit Sub
labard:
        If Err.Number <> 0 Then
            mydebug.message("a", "goRECPUPDATE.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' The array is cloned so masking does not alter the caller's MailID, which is written back to
    ''' disk afterwards.
    ''' </summary>
    Private Function MaskedCTL(ByVal sLines() As String) As String
        Dim sCopy() As String = CType(sLines.Clone(), String())
        ' The AUTHCODE line is shown with its value replaced by asterisks.
        If sCopy.Length > 2 AndAlso sCopy(2).Length > 9 Then
            sCopy(2) = sCopy(2).Substring(0, 9) & New String("*"c, sCopy(2).Length - 9)
        End If
        Return Join(sCopy, vbCrLf)
    End Function
    ''' <summary>
    ''' Both paths are made absolute, and the ID passes only if its control file's parent directory
    ''' is the MAILBOX directory itself. For example, "..\CONTROL\X" resolves into CONTROL and "a\b"
    ''' into a subfolder, and both fail. Path errors also return False.
    ''' </summary>
    Private Function IsMailboxFileInBase(ByVal sID As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(AppEnvironment.sDirData & "\MAILBOX\")
            Dim sFull As String = Path.GetFullPath(AppEnvironment.sDirData & "\MAILBOX\" & sID & "_CTL")
            ' Trailing separators are trimmed on both sides and case is ignored, so only real
            ' directory differences cause a mismatch.
            Return String.Equals(Path.GetDirectoryName(sFull).TrimEnd("\"c, Path.DirectorySeparatorChar), sBase.TrimEnd("\"c, Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Redisplays the recipient page with one error slot filled: the first argument for the mobile
    ''' field and the second for the password field. It reads MailID, sMobile and sFailed as they
    ''' are at the time of the call.
    ''' </summary>
    Private Sub recperror(ByRef sMobileError As String, ByRef sPasswdError As String)
        On Error GoTo labard

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "recpshow.htm", sAdministrator)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MBMESSAGE$", sMobileError)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAILBOXID$", sMailboxID)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RECIPIENT$", MailID(0).Substring(14))
        ' In password mode the password box shows one asterisk per stored character. goRECPUPDATE
        ' then treats that echo as unchanged.
        If MailID(1).Substring(14) = "PASSWORD" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MOBILE$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENABLEPW$", "checked")
            Dim l As Int16
            Dim sPWout As String

            For l = 1 To MailID(2).Substring(9).Length
                sPWout = sPWout + "*"
            Next
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSWORD$", sPWout)
        Else
            ' This placeholder takes a whole value= attribute, so plain Replace is used with the
            ' mobile number passed through webdisplay.
            PageHtml = Replace(PageHtml, "$MOBILE$", "value=" & secommon.webdisplay(sMobile))
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSWORD$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PWMESSAGE$", sPasswdError)

        ' sFailed is compared numerically; 10 or more leaves the enable box unticked.
        If sFailed < 10 Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENABLE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENABLE$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FAILEDLOGIN$", sFailed)

        ' The status banner is forced to ERROR in red for every call.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OK$", "ERROR")
        Dim sColour As String
        sColour = "#FF0000"
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OKCOLOUR$", sColour)
        PageHtml = menubar(PageHtml, "securmail")
        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then Exit Sub
        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then Exit Sub
        send_data(PageHtml, "")
        Exit Sub
labard:
        If Err.Number <> 0 Then
            mydebug.message("a", "goRECPUPDATE.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' The logout content is placed into the shared login template's $CONTENT$ slot, then the
    ''' version and licence markers are filled in.
    ''' </summary>
    Private Sub goLOGOUT()
        On Error GoTo labard
        Dim sLOGIN As String
        sLOGIN = secommon.GetMultiDomainTemplate(sTemplate, "shared\login.html", sUserID)
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "logout.html", sUserID)
        PageHtml = sLOGIN.Replace("$CONTENT$", PageHtml)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VERSION$", AppEnvironment.sVersion)
        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then Exit Sub
        ' The cookie-deletion flag is set ahead of send_data, and only once the licence check has
        ' passed.
        bDelCookie = True
        send_data(PageHtml, "")
        Exit Sub
labard:
        If Err.Number <> 0 Then
            mydebug.message("a", "goLOGOUT.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Returns True only after an entered key passes the length, revocation and decryption checks
    ''' and has been saved. An empty key returns False without setting sMessage.
    ''' </summary>
    Private Function UpdateLicence(ByVal sEnteredLicense As String) As Boolean
        On Error GoTo labard
        Dim sDecryptedLicense As String
        Dim sSaltStr As String
        Dim sDeciphered As String
        Dim sStatus As String
        Dim sLocalLicence As String

        mydebug.message("a", "UpdateLicence called", "")

        If sEnteredLicense.Length > 0 Then
            mydebug.message("a", "UpdateLicence.License=" & sEnteredLicense, "")
            ' For example, a 42- or 44-character key fails here before any decryption.
            If sEnteredLicense.Length <> 43 Then
                sMessage = "Error, License Length Incorrect"
                Return False
            End If

            ' The revocation list is checked first as stored and then again after a refresh
            ' through the web revocation service. Keys are compared in upper case.
            Dim revocations = license.GetRevokedLicences()
            If revocations.Licences.Contains(sEnteredLicense.ToUpper()) Then
                sMessage = "Error, Licence Has Been Revoked"
                Return False
            End If
            Dim revocationService As ILicenceRevocationService = New WebLicenceRevocationService(license, oCrypt, mydebug, secommon)
            revocations = license.CheckLicencesForRevocation(revocationService, revocations, "")
            If revocations.Licences.Contains(sEnteredLicense.ToUpper()) Then
                sMessage = "Error, Licence Has Been Revoked"
                Return False
            End If

            sSaltStr = "r6v8brPw5VH8jzp47sPq"
            ' The salt string is passed through obviscate before it is used as the decryption key.
            sSaltStr = obviscate(sSaltStr)
            sDecryptedLicense = _aesCipher.DecryptASCII7(sEnteredLicense, sSaltStr)
            mydebug.message("a", "UpdateLicence.Decrypted License=" & sDecryptedLicense, "")
            ' The decrypted text must be at least 9 characters long, have D at index 0, P at index
            ' 5 and T at index 8, and end with "END". Nothing is saved otherwise.
            If sDecryptedLicense Is Nothing OrElse sDecryptedLicense.Length < 9 OrElse Not sDecryptedLicense.Substring(0, 1) = "D" OrElse Not sDecryptedLicense.Substring(5, 1) = "P" OrElse Not sDecryptedLicense.Substring(8, 1) = "T" OrElse Not sDecryptedLicense.EndsWith("END") Then
                sMessage = "Error, Failed To Decrypt Licence"
                Return False
            End If
            ' The raw entered key is stored in the ini file, not the decrypted text.
            inifile.update("License", sEnteredLicense, "")
            'check Status file
            sLocalLicence = getfile(AppEnvironment.sDirData & "\CONTROL\STATUS")
            sLocalLicence = oCrypt.Decrypt(sLocalLicence, AppEnvironment.sKey)
            mydebug.message("a", "UpdateLicence.license from STATUS=" & sLocalLicence, "")
            ' STATUS holds "<decrypted licence>=<value>", and only the part before the first "="
            ' is compared.
            Dim Liclen As Integer = InStr(sLocalLicence, "=") - 1
            Dim sStatusLicense = Left(sLocalLicence, Liclen)
            If sDecryptedLicense = sStatusLicense Then
                mydebug.message("a", "UpdateLicence.entered license is the same as status license, skipping status file update", "")
            Else
                mydebug.message("a", "UpdateLicence.updating " & AppEnvironment.sDirData & "\CONTROL\STATUS file", "")
                System.IO.File.Delete(AppEnvironment.sDirData & "\CONTROL\STATUS")
                ' A new licence is written with value 1, and the revocation failed-check counter
                ' is reset to 0 and saved.
                sDeciphered = sDecryptedLicense & "=1"
                sStatus = oCrypt.Encrypt(sDeciphered, AppEnvironment.sKey)
                Dim writer As New StreamWriter(AppEnvironment.sDirData & "\CONTROL\STATUS")
                writer.Write(sStatus)
                writer.Close()
                revocations.FailedCheckCount = 0
                license.WriteRevokedLicences(revocations)
            End If
            sEnteredLicense = ""
            Return True
        End If
        Return False

labard:
        'Call error correction
        If Err.Number <> 0 Then
            mydebug.message("a", "UpdateLicence.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
End Module
