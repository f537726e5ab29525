Imports System.Web
Imports System.IO
Imports System.Net.Mail
Imports System.Text

''' <summary>
''' Holds the state for one CGI request. Main reads the request into dBuffer and dBufferLine, then
''' picks a branch or handler by FLAG, and that code reads the shared fields and writes its reply
''' through send_data.
''' </summary>
Module Main
    ''' <summary>
    ''' Path of the pickup-mail template for a new mailbox that authenticates by password. Main
    ''' builds it from env.sDirData and passes it to SendURLPickup.
    ''' </summary>
    Private sTemplatePasswd As String
    ''' <summary>
    ''' Path of the pickup-mail template sent when a STORE recipient already has an entry in
    ''' MAILBOXID_LIST.
    ''' </summary>
    Private sTemplateExisting As String
    ''' <summary>
    ''' Set from the license bit with value 8 in Main.
    ''' </summary>
    Private bEnterpriseLicense As Boolean
    ''' <summary>
    ''' SMS template folder. It ends with a separator, so template file names are appended to it
    ''' directly.
    ''' </summary>
    Private sSMSTemplateDir As String
    ''' <summary>
    ''' Message store folder, kept without a trailing separator. Code that addresses one message
    ''' folder adds "\" before the message ID.
    ''' </summary>
    Private sDir As String

    ''' <summary>
    ''' DN of the user being handled. flagintegrated, flagoffline and flagresend set it before they
    ''' call sendpasscodes, which passes it to auth.offlinecode.
    ''' </summary>
    Private sDN As String
    Private sMobile As String
    ''' <summary>
    ''' Feature flags decoded from the license in Main. GETID and FlagGetInfo report DISABLED when
    ''' bLicSecurMail is unset, flagauth needs bLicSecurAccess, and flagdesktop needs
    ''' bLicSecurPassword for resets and bLicSecurAccess otherwise.
    ''' </summary>
    Private bLicSecurMail As Boolean
    Private bLicSecurAccess As Boolean
    Private bLicSecurPassword As Boolean
    Private Encrypt_thread As System.Threading.Thread
    ''' <summary>
    ''' CONTROL folder with a trailing separator, so MESSAGEID_NEXT, MAILBOXID_LIST, SENDERS and
    ''' UNUSED are appended to it directly.
    ''' </summary>
    Private sDirControl As String
    Private sDirSMSREQ As String
    ''' <summary>
    ''' Raw request text after any query-string or DESKTOP conversion. flagauth cuts its encrypted
    ''' payload straight out of this string rather than out of dBufferLine.
    ''' </summary>
    Private dBuffer As String
    ''' <summary>
    ''' Request split on CRLF. Most handlers read fields by position: index 0 is the FLAG line and
    ''' index 1 the protocol version. flagdesktop and flagintegrated look fields up by the key
    ''' before the first colon.
    ''' </summary>
    Private dBufferLine As String()
    ''' <summary>
    ''' Target message ID of a MOVE request, set in flagmove.
    ''' </summary>
    Private sToID As String

    ''' <summary>
    ''' Win32 call that ends any impersonation on the calling thread. Main calls it first, so all
    ''' later file and directory access runs under the process's own token.
    ''' </summary>
    Public Declare Auto Function RevertToSelf Lib "advapi32.dll" () As Integer

    Private env As New env
    Private envm As New envm
    Private log As New log
    Private billing As New billing
    Private mydebug As New mydebug

    ''' <summary>
    ''' These helpers are all constructed with the same envm object that later code reconfigures for
    ''' a user's domain with envm.getconfig.
    ''' </summary>
    Private license As New license(envm)
    Private secommon As New secommon(envm)
    Private auth As New auth(envm)
    Private securpassword As New securpassword(envm)
    ''' <summary>
    ''' Module-wide LDAP helper used by flagdesktop and flagintegrated. flagoffline and flagresend
    ''' each create a local instance with the same name instead.
    ''' </summary>
    Private seldap As New seldap
    Private oCrypt As New scrypt
    Private aes As New aes
    Private User_Agent As String = ""


    ''' <summary>
    ''' Entry point for one request. It loads config and license flags, then reads the request from
    ''' standard input (POST) or QUERY_STRING into dBufferLine. It then runs the code chosen by the
    ''' text after "FLAG:" on the first line: GETID, STORE and ONETIME are handled inline, the other
    ''' flags go to their own methods.
    ''' </summary>
    <STAThread()>
    Public Sub Main()

        ' An error jumps to ErrorHandler, which logs it and resumes at the statement after the
        ' failing one, so later steps still run when an earlier one failed. Some branches switch
        ' to On Error Resume Next for a moment so they can test Err themselves.
        On Error GoTo ErrorHandler

        ' Called before any file access so the data folders are opened under the process account.
        RevertToSelf()
        ' Debug output goes to its own file, and is on only when env reports debug for this
        ' program.
        mydebug.sDebugFile = "dratavan.txt"
        env.getconfig(env.DebugType.Debug_dratavan, "", False)
        mydebug.bDebug = env.bDebug
        ' Loads the settings for domain "1". flagdesktop and flagintegrated call getconfig again
        ' later with the user's own domain number.
        envm.getconfig("1")
        billing.bDebug = mydebug.bDebug
        billing.sDataDir = env.sDirData
        sDirControl = env.sDirData & "\CONTROL\"
        sDirSMSREQ = env.sDirData & "\SMSREQ\"
        sSMSTemplateDir = env.sDirData & "\SMSTEMPLATE\"
        sDir = env.sDirData & "\MESSAGES"
        Dim sKey As String
        Dim sDirMailBox As String = env.sDirData & "\MAILBOX"

        ' Both mail templates live in MAILTEMPLATE. SendURLPickup expects the first line of each
        ' to hold the subject.
        sTemplatePasswd = env.sDirData & "\MAILTEMPLATE\URLPickup_Password.txt"
        sTemplateExisting = env.sDirData & "\MAILTEMPLATE\URLPickup_Existing_Passcode.txt"

        With mydebug

            ' setup logging
            .message("a", "main.setting up log", "")
            log.CallingProcess = "dratavan"

            Dim sLic As String
            Dim MyLic As Short
            ' getlicinfo returns a string whose seventh and eighth characters carry the feature
            ' bits.
            sLic = license.getlicinfo(env.sLicense, "1")

            ' get license flags
            MyLic = sLic.Substring(6, 2)
            ' The two characters are converted to a number and reduced by 9, which leaves a bit
            ' mask. Example: "14" gives 14 - 9 = 5, binary 101, so only the bits with values 1 and
            ' 4 are set.
            MyLic = MyLic - 9

            ' Each bit enables one flag on its own: 1 sets bLicSecurMail, 2 bLicSecurAccess, 4
            ' bLicSecurPassword and 8 bEnterpriseLicense. Any combination is allowed.
            If (MyLic And 1) = 1 Then
                mydebug.message("a", "main.SecurMail License Enabled", "")
                bLicSecurMail = True
            End If
            If (MyLic And 2) = 2 Then
                mydebug.message("a", "main.SecurAccess License Enabled", "")
                bLicSecurAccess = True
            End If
            If (MyLic And 4) = 4 Then
                mydebug.message("a", "main.SecurPassword License Enabled", "")
                bLicSecurPassword = True
            End If
            If (MyLic And 8) = 8 Then
                mydebug.message("a", "main.Enterprise License Enabled", "")
                bEnterpriseLicense = True
            End If

            Dim iContentLength As Integer
            ' CONTENT_LENGTH is only set for a request with a body. When it is missing, Environ
            ' returns an empty string, the Integer conversion fails, the handler resumes and
            ' iContentLength stays 0, which selects the query-string path below.
            iContentLength = Environ("CONTENT_LENGTH")

            mydebug.message("a", "main.Content-Length=" & iContentLength, "")
            User_Agent = Environ("USER_AGENT")
            mydebug.message("a", "main.User-Agent=" & User_Agent, "")

            ' main variables
            Dim sMessageid As String
            Dim sSenderMobile As String
            Dim sSMTP As String
            Dim aMailboxIDList As String()
            Dim sElement As String
            Dim sUserId As String
            Dim sCode As String
            Dim sAuthCode As String
            Dim sMailBoxID As String
            Dim sMenu As String
            Dim sSession_key As String
            Dim sOut As String
            Dim Recipient As Long
            Dim sRecipient_List As String
            Dim sMessageIDList As String
            Dim sSender As String
            Dim sFlag As String
            Dim sMailSubject As String
            Dim Encoder As Encoding
            Dim asCTLFile As String()
            Dim bLastRecipient As Boolean
            Dim iCount As Short
            Dim sOneTimeMailBoxID As String
            Dim sStatus As String
            Dim bREPLY As Boolean
            Dim sStoreMailBoxID As String
            Dim MyFileNum As Integer
            sMessageid = ""
            sElement = ""
            sOut = ""
            ' Given a size here, but the Split calls in STORE and ONETIME replace it, so the
            ' recipient count is not limited by this size.
            Dim aRecipient(50) As String ' Array of Recipient_List
            Encoder = Encoding.GetEncoding("ISO-8859-1")

            ' Read the Web servers standard in
            ' this comes in 2 ways
            ' 1. Using a POST with a Content-Length header with the amount of bytes
            ' 2. Using query strings FLAG=1&...
            ' We convert query strings to FLAG=1\r\n... so we can process it the same way
            ' The reason for this is so that a se Agent can send a request either
            ' a. The standard way as a POST in the background
            ' b. As a quick method temporarily just entering the code in the Browsers URL
            '    eg.. https://url/dratavan.dll?FLAG=GETINFO
            Dim dChar As Integer
            ' POST path: exactly iContentLength characters are read from standard input, one
            ' Console.Read call per character, before any parsing starts.
            If iContentLength > 0 Then
                mydebug.message("a", "main.Getting Standard Input from Web Server (Content length:" & iContentLength.ToString & ")", "")
                ' use a string builder for high performance appends of massive streams
                Dim dBufferStringBuilder As System.Text.StringBuilder = New System.Text.StringBuilder("", iContentLength)
                For Recipient = 1 To iContentLength
                    dChar = Console.Read()
                    dBufferStringBuilder.Append(ChrW(dChar))
                Next Recipient
                dBuffer = dBufferStringBuilder.ToString()
                mydebug.message("a", "main.Web stdin:" & vbCrLf & dBuffer & vbCrLf, "")

                ' Support For the forgotten password Desktop agent post method see FLAGDESKTOP later
                If (dBuffer.StartsWith("FLAG=DESKTOP&")) Then
                    ' The desktop agent posts form-style pairs, so they are turned into the line
                    ' format every handler reads. "FLAG=DESKTOP&VERSION=2&USERID=u" becomes the
                    ' lines "FLAG:DESKTOP", "VERSION:2" and "USERID:u".
                    dBufferStringBuilder.Replace("&", vbCrLf)
                    dBufferStringBuilder.Replace("=", ":")
                    dBuffer = dBufferStringBuilder.ToString()
                    mydebug.message("a", "main.Stdin updated to:" & vbCrLf & dBuffer & vbCrLf, "")
                End If
                ' Other POST bodies are taken as CRLF-separated KEY:VALUE lines already and are
                ' split unchanged.
                dBufferLine = Split(dBuffer, vbCrLf)
            Else
                ' issue a QUERY_STRING
                mydebug.message("a", "main.Getting Query String from Web Server", "")
                ' GET path: the same rewrite as for the desktop post, so "FLAG=GETINFO&X=1"
                ' becomes the lines "FLAG:GETINFO" and "X:1".
                Dim sQuery As String = Environ("QUERY_STRING")
                mydebug.message("a", "main.All QUERY_STRING=" & sQuery, "")
                dBuffer = ""
                dBuffer = sQuery.Replace("&", vbCrLf)
                dBuffer = dBuffer.Replace("=", ":")
                mydebug.message("a", "main.Stdin updated to:" & vbCrLf & dBuffer & vbCrLf, "")
                dBufferLine = Split(dBuffer, vbCrLf)
            End If

            mydebug.message("a", "main.FLAG=" & Mid(dBufferLine(0), 6), "")

            ' Mid from position 6 skips the five characters "FLAG:". The match is case-sensitive,
            ' so "resend" must arrive in lower case while every other flag is upper case.
            Select Case Mid(dBufferLine(0), 6)
                Case "GETID"
                    ' The calling SE Security user Agents are asking for a new MessageID to send
                    ' They are sending us Sender=DN and COMMON=NAME of Sender
                    ' Returns OK,MessageID,SMTPFlag OR ERR,Reason
                    '-----------------------------------------------------

                    mydebug.message("a", "main.processing GETID", "")
                    mydebug.message("a", "main.Protocol Version Infomation=" & dBufferLine(1), "")

                    ' read MESSAGEID_NEXT
                    mydebug.message("a", "main.Opening " & sDirControl & "MESSAGEID_NEXT for Read", "")
                    ' Resume Next lets the code test Err right after the open instead of jumping
                    ' to ErrorHandler. The normal handler is restored once the open has succeeded.
                    On Error Resume Next
                    MyFileNum = FreeFile()
                    FileOpen(MyFileNum, sDirControl & "MESSAGEID_NEXT", OpenMode.Input)
                    If Err.Number <> 0 Then
                        mydebug.message("a", "main.ERROR Failed to open " & sDirControl & "MESSAGEID_NEXT", "")
                        send_data("ERR, Failed to open " & sDirControl & "MESSAGEID_NEXT, Error Message:" & Err.Description)
                        FileClose(MyFileNum)
                        Exit Select
                    End If
                    On Error GoTo ErrorHandler

                    Input(MyFileNum, sMessageid)
                    mydebug.message("a", "main.Last MessageID=" & sMessageid, "")
                    FileClose(MyFileNum)
                    ' MESSAGEID_NEXT holds the last issued ID as text, and "+ 1" converts it to a
                    ' number. Example: "41" becomes 42, which is the ID for this message and is
                    ' written back below.
                    sMessageid = sMessageid + 1
                    mydebug.message("a", "main.MESSAGEID=" & sMessageid & ", Updating MESSAGEID_NEXT", "")

                    ' update MESSAGEID_NEXT
                    On Error Resume Next
                    MyFileNum = FreeFile()
                    ' Output mode truncates the file, so the new ID replaces the old value.
                    FileOpen(MyFileNum, sDirControl & "MESSAGEID_NEXT", OpenMode.Output)

                    If Err.Number <> 0 Then
                        send_data("ERR, Failed to write to " & sDirControl & "MESSAGEID_NEXT, Error Message:" & Err.Description)
                        FileClose(MyFileNum)
                        Exit Select
                    End If
                    On Error GoTo ErrorHandler
                    PrintLine(MyFileNum, sMessageid)
                    FileClose(MyFileNum)

                    ' delete the MessageID folder incase of any existing properties
                    If (Directory.Exists(sDir & "\" & sMessageid)) Then
                        mydebug.message("a", "main.deleting existing MessageID folder " & sMessageid, "")
                        ' Any old folder with this ID is deleted with its contents, so the new
                        ' message starts with an empty folder.
                        Directory.Delete(sDir & "\" & sMessageid, True)
                    End If

                    ' create the MESSAGE DIR
                    Directory.CreateDirectory(sDir & "\" & sMessageid)

                    ' First check if
                    ' 1. Sender is registered by checking SENDER file
                    ' 2. Check if Sender is a Trial & decrease count subracting 1 recipient count
                    '    and also make sure trial hasn't expired
                    If (bLicSecurMail = True) Then

                        mydebug.message("a", "main.checking license for expired trial", "")

                        ' When checklic fails the request still succeeds but reports DISABLED,
                        ' with license.sWarning logged. By then the message ID has been allocated
                        ' and its folder created.
                        If license.checklic(env.sKey, "1") = False Then
                            mydebug.message("a", "main.checklic returned false, message=" & license.sWarning, "")
                            log.Add(log.MessageType.Warning, "N/A", license.sWarning, log.AlertType.None)
                            sStatus = "DISABLED"
                        Else
                            ' Mid from 8 drops the first seven characters of dBufferLine(2), which
                            ' hold the key and its colon, and leaves the sender address.
                            sSender = Mid(dBufferLine(2), 8)

                            ' bCountDown False only reads the sender's status and adds unknown
                            ' senders. The trial count itself is reduced after a STORE or ONETIME
                            ' send.
                            sStatus = dosenders(sSender, False)
                        End If

                    Else
                        mydebug.message("a", "SecurMail is not included in this license", "")
                        log.Add(log.MessageType.Warning, "N/A", "SecurMail is not included in this license", log.AlertType.None)
                        sStatus = "DISABLED"
                    End If

                    mydebug.message("a", "main.Returning the following OK," & sMessageid & "," & sStatus, "")
                    ' The reply is OK,<id>,<status>. Status is the SENDERS value from dosenders
                    ' (e.g. ENABLED or 5:TRIAL), or DISABLED, or empty when SENDERS did not
                    ' decrypt to its header.
                    send_data("OK," & sMessageid & "," & sStatus)

                Case "GETINFO"
                    ' A calling SE Security Desktops Agent is checking auth methods
                    ' Returns OK
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    FlagGetInfo()

                Case "STORE"
                    ' Store only mode for Pub\SEC
                    '''''''''''''''''''''''''''''

                    mydebug.message("a", "main.processing STORE", "")
                    mydebug.message("a", "main.Protocol Version Infomation=" & dBufferLine(1), "")

                    ' STORE reads its fields by fixed position, each taking the text after the
                    ' first colon: dBufferLine(2) recipients, (3) sender, (5) Base64 subject, (6)
                    ' message ID, (7) sender mobile, (8) reply flag.
                    sRecipient_List = dBufferLine(2)
                    sRecipient_List = Mid(sRecipient_List, InStr(sRecipient_List, ":") + 1)
                    mydebug.message("a", "main.RECIPIENT_MOBILE_LIST " & sRecipient_List, "")

                    sSender = dBufferLine(3)
                    sSender = Mid(sSender, InStr(sSender, ":") + 1)
                    mydebug.message("a", "main.SENDER=" & sSender, "")

                    sFlag = dBufferLine(0)
                    sFlag = Mid(sFlag, InStr(sFlag, ":") + 1)
                    mydebug.message("a", "main.FLAG=" & sFlag, "")

                    sMailSubject = dBufferLine(5)
                    sMailSubject = Mid(sMailSubject, InStr(sMailSubject, ":") + 1)

                    ' mime decode Base64 Subject
                    Dim abytes As Byte() = System.Convert.FromBase64String(sMailSubject)
                    ' The subject arrives as Base64 of UTF-8 bytes. If the Base64 is invalid both
                    ' steps fail, the handler resumes past them, and sMailSubject keeps the
                    ' encoded text.
                    sMailSubject = System.Text.Encoding.UTF8.GetString(abytes)

                    mydebug.message("a", "main.MailSubject=" & sMailSubject, "")

                    sMessageid = dBufferLine(6)
                    sMessageid = Mid(sMessageid, InStr(sMessageid, ":") + 1)
                    mydebug.message("a", "main.MESSAGEID=" & sMessageid, "")
                    ' The message ID becomes part of a path, so it must name a direct child of the
                    ' message folder before anything is written under it.
                    If IsMessageIDInDir(sMessageid) = False Then
                        mydebug.message("a", "main.Invalid MessageID " & sMessageid, "")
                        send_data("ERR,Invalid MessageID")
                        Exit Sub
                    End If

                    sSenderMobile = dBufferLine(7)
                    sSenderMobile = Mid(sSenderMobile, InStr(sSenderMobile, ":") + 1)
                    mydebug.message("a", "main.SENDERMOBILE=" & sSenderMobile, "")
                    ' The text after the colon is converted to Boolean, so True or False is
                    ' expected. Any other text fails the conversion, the handler resumes, and
                    ' bREPLY keeps its default False.
                    bREPLY = Mid(dBufferLine(8), InStr(dBufferLine(8), ":") + 1)
                    mydebug.message("a", "main.REPLY=" & bREPLY, "")

                    'sRecipient_List can contain multiple recipients
                    aRecipient = Split(sRecipient_List, ";")

                    ' sOut starts as OK. Only SendURLPickup calls replace it, so the reply shows
                    ' the result of the last pickup mail sent to an existing-mailbox or password
                    ' recipient.
                    sOut = "OK"
                    ' Load and decrypt MAILBOXID_LIST file
                    sMenu = getfile(sDirControl & "MAILBOXID_LIST")
                    ' MAILBOXID_LIST is an aes-encrypted list of user=mailboxid lines. It is
                    ' loaded once here for lookups and read again before each new entry is
                    ' appended.
                    sMenu = aes.DecryptStrStr(sMenu, env.sKey, True)
                    ' split
                    aMailboxIDList = Split(sMenu, vbCrLf)

                    sMessageIDList = ""
                    bLastRecipient = False

                    ' iCount counts down once per processed recipient, and the recipient seen when
                    ' it equals 1 is flagged as last in its SMS request. Example: "a;b;" splits
                    ' into three items with UBound 2, so "a" sees 2, "b" sees 1 and is marked
                    ' last, and the trailing empty item is skipped without a count.
                    iCount = UBound(aRecipient)
                    mydebug.message("a", "main.Found " & iCount & " Recipients", "")

                    For Each sSMTP In aRecipient
                        If sSMTP Is "" Then
                            Continue For
                        End If

                        ' process each recepient
                        mydebug.message("a", "main.------------- Processing " & sSMTP & " ------------", "")

                        ' sSMTP contains mailbox . extention : code : mobile number
                        '         on the left of first : is SMTP
                        '         on the right of first : is the method code and recpient mobile
                        sUserId = Mid(Left(sSMTP, InStr(sSMTP, ":") - 1), 6)
                        ' Example: "ABCDEuser:M=12345" gives sUserId "user" (the five characters
                        ' before the address are dropped) and sCode "12345".
                        ' "ABCDEuser:M=PASSWORD:pw" gives sCode "PASSWORD:pw".
                        sCode = Mid(sSMTP, InStr(sSMTP, ":") + 1)

                        sCode = Mid(sCode, InStr(sCode, "=") + 1)
                        mydebug.message("a", "main.sMobile= " & sCode, "")

                        ' Lower-cased because new MAILBOXID_LIST entries are written from this
                        ' same lower-cased value, so lookups match whatever case the agent sent.
                        sUserId = sUserId.ToLower

                        ' Check if we have more that 1 recipient
                        If iCount = 1 Then
                            ' Once set it stays True for any recipients that are still to come.
                            bLastRecipient = True
                        End If

                        mydebug.message("a", "main.Looking up " & sUserId & " in MAILBOXID_LIST file", "")

                        'Loop through the file looking for a match
                        For Each sElement In aMailboxIDList
                            ' Blank entries are skipped, such as the one left by the leading CRLF
                            ' when the list started out empty.
                            If Len(sElement) > 0 Then

                                ' mailboxes look like abc=123456789012
                                mydebug.message("a", "main.Checking " & sElement & " For match", "")

                                ' Existing recipient: the mailbox is reused, a pickup mail is sent
                                ' with the existing-passcode template, and only its CTL file is
                                ' changed, with no new list entry.
                                If (sUserId = Left(sElement, InStr(sElement, "=") - 1)) = True Then
                                    ' match found then get the MailBoxID Number abc=123456 agent will return this value
                                    mydebug.message("a", "main.Match Found", "")
                                    sMailBoxID = Mid(sElement, InStr(sElement, "=") + 1)
                                    ' found mailboxid match
                                    mydebug.message("a", "main.MailBoxID Number=" & sMailBoxID, "")

                                    'Read 123456_CTL file and update the properties
                                    'MOBILE
                                    'MESSAGE_LIST
                                    'FIRST
                                    'etc
                                    mydebug.message("a", "main.Opening " & sDirMailBox & "\" & sMailBoxID & "_CTL for Read", "")
                                    ' The CTL file is encrypted with oCrypt, not aes. Its lines
                                    ' are positional as written at creation below: 0 address, 1
                                    ' MOBILE_NUMBER, 2 AUTHCODE, 3 FAILED_AUTH, 4
                                    ' AUTH_EXPIRE_DATE, 5 MESSAGE_LIST, 6 FIRST.
                                    sKey = getfile(sDirMailBox & "\" & sMailBoxID & "_CTL")
                                    sKey = oCrypt.Decrypt(sKey, env.sKey)
                                    asCTLFile = Split(sKey, vbCrLf)
                                    log.Add(log.MessageType.Information, sSender, "New Email To " & Left(sElement, InStr(sElement, "=") - 1) & " Send Mode STORE Adding To Existing MailboxID " & Mid(sElement, InStr(sElement, "=") + 1), log.AlertType.None)

                                    mydebug.message("a", "main.Calling SendURLPickup", "")
                                    sOut = SendURLPickup(sTemplateExisting, sMailBoxID, sMessageid, sSender, sUserId, sMailSubject)

                                    ' check mobile
                                    '             - If mobile is know here then send a authcode to the users mobile
                                    '             - If mobile is not set here continue and write a authcode to sms file live as normal
                                    '               the agent should send us the mobile number (but this works in the old way)

                                    If sCode.ToUpper = "KNOWN" OrElse sCode = "" OrElse asCTLFile(1) = "MOBILE_NUMBER " & sCode Then

                                        ' No update to the mobile number in the (MailBoxID)_CTL

                                    Else
                                        ' A new mobile number, meaning a code that is not KNOWN,
                                        ' not empty and not equal to the stored one, replaces
                                        ' MOBILE_NUMBER and triggers a fresh SMS passcode stored
                                        ' as AUTHCODE. Example: stored "MOBILE_NUMBER 123" and
                                        ' sCode "123" leave both lines alone, so the existing
                                        ' passcode stays valid.
                                        mydebug.message("a", "main.Updating mobile number in (MailBoxID)_CTL file for recipient: " & sUserId, "")
                                        ' store the passed mobile number in the (MailBoxID)_CTL
                                        asCTLFile(1) = "MOBILE_NUMBER " & sCode
                                        ' send authentication code to user
                                        sAuthCode = sendauthcode(sCode, sSender, sMessageid, sUserId, sMailBoxID, sFlag, bLastRecipient, sMailSubject)
                                        asCTLFile(2) = "AUTHCODE " & sAuthCode
                                    End If
                                    ' The new ID is appended to MESSAGE_LIST after a space, so
                                    ' "MESSAGE_LIST 40" becomes "MESSAGE_LIST 40 41".
                                    asCTLFile(5) = asCTLFile(5) & " " & sMessageid


                                    'update the ctl file with the new details
                                    'close the file

                                    mydebug.message("a", "main.Updating " & sMailBoxID & "_CTL with " & asCTLFile(5) & vbCrLf, "")

                                    ' The whole CTL file is rebuilt from the array and
                                    ' re-encrypted. Output mode truncates the old content.
                                    sKey = Join(asCTLFile, vbCrLf)
                                    sKey = oCrypt.Encrypt(sKey, env.sKey)
                                    MyFileNum = FreeFile()
                                    FileOpen(MyFileNum, sDirMailBox & "\" & sMailBoxID & "_CTL", OpenMode.Output)
                                    PrintLine(MyFileNum, sKey)
                                    FileClose(MyFileNum)

                                    ' set up code as STOREMODE
                                    sCode = "STOREMODE"
                                    ' Skips mailbox creation and goes straight to billing.
                                    ' STOREMODE is the code that billing.Add records for a reused
                                    ' mailbox.
                                    GoTo DoBilling
                                End If

                            End If
                        Next

                        ' Reached only when the list loop ends without a match.
                        mydebug.message("a", "main.No match found, creating new MailboxID", "")

NewMailboxID:
                        'no match is found then go here to create a new user
                        'generate random mailbox ID
                        sMailBoxID = oCrypt.Random(8)
                        ' oCrypt.Random(8) gives a candidate ID. The loop below draws again until
                        ' it differs from every ID already in the list.
                        mydebug.message("a", "main.Random MailBoxID=" & sMailBoxID, "")

                        'confirm that there are no other users with the same number
                        For Each sElement In aMailboxIDList
                            ' Compares with the value after "=" in each entry. A collision jumps
                            ' back to NewMailboxID for a new draw.
                            If sMailBoxID = Mid(sElement, InStr(sElement, "=") + 1) Then
                                mydebug.message("a", "This number is already in use, creating a new one", "")
                                GoTo NewMailboxID
                            End If
                        Next

                        'we have a unique mailboxid now create the files
                        'check if the sCode starts that "PASSWORD:" if it does create a password not a SMS message
                        If Left(sCode, 9) = "PASSWORD:" Then
                            ' Password recipient: the text after "PASSWORD:" becomes the stored
                            ' AUTHCODE, MOBILE_NUMBER records the word PASSWORD, and a pickup mail
                            ' with the password template is sent instead of an SMS.
                            log.Add(log.MessageType.Information, sSender, "New Email To " & sUserId & " Send Mode STORE Authentication via PASSWORD New MailboxID=" & sMailBoxID, log.AlertType.None)
                            sAuthCode = Mid(sCode, InStr(sCode, ":") + 1)
                            sCode = "PASSWORD"
                            mydebug.message("a", "calling SendURLPickup to send URL pickup Email", "")
                            sOut = SendURLPickup(sTemplatePasswd, sMailBoxID, sMessageid, sSender, sUserId, sMailSubject)
                        Else
                            ' A code longer than 18 characters ends the whole request with an
                            ' error reply. Recipients handled before it keep their mailboxes and
                            ' sent codes, and no CONTROL file is written.
                            If (sCode.Length > 18) Then
                                If (Left(sCode, 9) <> "PASSWORD:") Then
                                    mydebug.message("a", "Mobile Number longer that 18 digits, this is to big", "")
                                    sOut = "ERROR Mobile Number Must Not Be Longer That 18 Digits For " & sUserId & " Number=" & sCode
                                    log.Add(log.MessageType.Information, sSender, "Email Request To " & sUserId & " Rejected As Mobile Number is Longer Than 18 Digits Number=" & sCode, log.AlertType.None)
                                    send_data(sOut)
                                    Return
                                End If
                            End If
                            log.Add(log.MessageType.Information, sSender, "New Email To " & sUserId & " Send Mode STORE Authentication via SMS New MailboxID=" & sMailBoxID, log.AlertType.None)
                            ' For SMS recipients the passcode comes from sendauthcode. It writes
                            ' the SMS request and returns the generated code, or "######" when the
                            ' request could not be written.
                            sAuthCode = sendauthcode(sCode, sSender, sMessageid, sUserId, sMailBoxID, sFlag, bLastRecipient, sMailSubject)

                            mydebug.message("a", "main.Auth Code=********", "")
                        End If

                        ' Update MAILBOXID_LIST with a new user
                        ' Load and decrypt MAILBOXID_LIST file; a list that exists but can't be read is not rewritten
                        sMenu = Nothing
                        ' sMenu is reset to Nothing first because getfile raises on failure and
                        ' the handler resumes past this assignment; Nothing then marks a failed
                        ' read. A list file that does not exist yet is allowed and starts a new
                        ' list.
                        sMenu = getfile(sDirControl & "MAILBOXID_LIST")
                        If sMenu Is Nothing AndAlso File.Exists(sDirControl & "MAILBOXID_LIST") Then
                            mydebug.message("a", "main.ERROR Failed to read MAILBOXID_LIST", "")
                            send_data("ERR,Failed to read MAILBOXID_LIST")
                            Exit Sub
                        End If
                        ' The file is read again rather than reusing sMenu from the start of the
                        ' loop, so the append builds on what is on disk now. The new entry follows
                        ' a CRLF.
                        sMenu = aes.DecryptStrStr(sMenu, env.sKey, True)
                        sMenu = sMenu & vbCrLf & sUserId & "=" & sMailBoxID

                        ' Encrypt MAILBOXID_List file
                        sStoreMailBoxID = aes.EncryptStrStr(sMenu, env.sKey, True)
                        MyFileNum = FreeFile()
                        FileOpen(MyFileNum, sDirControl & "MAILBOXID_LIST", OpenMode.Output)
                        PrintLine(MyFileNum, sStoreMailBoxID)
                        FileClose(MyFileNum)
                        ' The in-memory list is refreshed, so a later recipient in this request
                        ' finds the new entry and the collision check counts its ID.
                        aMailboxIDList = Split(sMenu, vbCrLf)

                        mydebug.message("a", "main.Creating MAILBOXID_CTL file " & sDirMailBox & "\" & sMailBoxID & "_CTL", "")
                        ' New CTL content in the positional order the update branch above depends
                        ' on: FAILED_AUTH starts at 0, MESSAGE_LIST holds only this message, and
                        ' FIRST is True.
                        sKey = "EMAIL_ADDRESS " & sUserId & vbCrLf
                        sKey = sKey & "MOBILE_NUMBER " & sCode & vbCrLf
                        sKey = sKey & "AUTHCODE " & sAuthCode & vbCrLf
                        sKey = sKey & "FAILED_AUTH " & "0" & vbCrLf
                        sKey = sKey & "AUTH_EXPIRE_DATE " & "None" & vbCrLf
                        sKey = sKey & "MESSAGE_LIST " & sMessageid & vbCrLf
                        sKey = sKey & "FIRST " & "True" & vbCrLf
                        mydebug.message("a", "main.CTL created for " & sUserId, "")

                        sKey = oCrypt.Encrypt(sKey, env.sKey)
                        MyFileNum = FreeFile()
                        FileOpen(MyFileNum, sDirMailBox & "\" & sMailBoxID & "_CTL", OpenMode.Output)
                        PrintLine(MyFileNum, sKey)
                        FileClose(MyFileNum)
DoBilling:

                        ' Billing is recorded only for a hosted service, for new and reused
                        ' mailboxes alike. Reused ones reach DoBilling by the GoTo with sCode set
                        ' to STOREMODE.
                        If env.bHostedService = True Then
                            billing.Add(sSender, sMessageid, sUserId, sCode, bREPLY)
                        End If

                        mydebug.message("a", "main.Adding " & sUserId & " to sRecipient_List", "")

                        ' Space-separated list of lower-cased recipient names, used for the
                        ' RECIPIENT_LIST line of the CONTROL file.
                        sMessageIDList = sMessageIDList & sUserId & " "
                        iCount = iCount - 1

                    Next

                    ' debug recipient list
                    mydebug.message("a", "main.RECIPIENT_LIST=" & sMessageIDList, "")

                    'Write finished sessionkey data to CONTROL file
                    mydebug.message("a", "main.Creating " & sDir & "\" & sMessageid & "\CONTROL", "")
                    ' CONTROL holds the FLAG line, RECIPIENT_LIST, dBufferLine(3) to (5) copied as
                    ' received (the subject still in Base64), a DATE line whose day and month are
                    ' not zero-padded, and SENDERMOBILE.
                    sKey = dBufferLine(0) & vbCrLf
                    sKey = sKey & "RECIPIENT_LIST:" & sMessageIDList & vbCrLf
                    sKey = sKey & dBufferLine(3) & vbCrLf
                    sKey = sKey & dBufferLine(4) & vbCrLf
                    sKey = sKey & dBufferLine(5) & vbCrLf
                    sKey = sKey & "DATE:" & Today.Day & "/" & Today.Month & "/" & Today.Year & " " & TimeOfDay & vbCrLf
                    sKey = sKey & "SENDERMOBILE:" & sSenderMobile & vbCrLf

                    ' Encrypted with oCrypt and env.sKey, like the CTL files.
                    sKey = oCrypt.Encrypt(sKey, env.sKey)
                    MyFileNum = FreeFile()
                    FileOpen(MyFileNum, sDir & "\" & sMessageid & "\CONTROL", OpenMode.Output)
                    PrintLine(MyFileNum, sKey)
                    FileClose(MyFileNum)
                    'Here agent sends Message in BODY file

                    If env.sMailArchive <> "" Then
                        ' The archive copy is sent only when env.sMailArchive is set.
                        ' doEmailArchive reads the BODY file from this message's folder.
                        doEmailArchive(sMessageid, sRecipient_List, sSender, sMailSubject)
                    End If

                    mydebug.message("a", "main.Returning the following " & sOut, "")
                    send_data(sOut)
                    ' After the reply, dosenders runs with bCountDown True, which reduces a trial
                    ' sender's count by one per request, however many recipients it had.
                    sKey = dosenders(sSender, True)

                Case "ONETIME"
                    ' One Time mode for external recipients
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    mydebug.message("a", "main.processing ONETIME", "")
                    mydebug.message("a", "main.Protocol Version Infomation=" & dBufferLine(1), "")
                    ' ONETIME uses the same field positions as STORE but creates no MAILBOXID_LIST
                    ' entries or CTL files. Each recipient gets a fresh random mailbox ID, and its
                    ' passcode is kept only in this message's CONTROL file.
                    sFlag = dBufferLine(0)
                    sFlag = Mid(sFlag, InStr(sFlag, ":") + 1)
                    mydebug.message("a", "main.FLAG=" & sFlag, "")

                    sRecipient_List = dBufferLine(2)
                    sRecipient_List = Mid(sRecipient_List, InStr(sRecipient_List, ":") + 1)
                    mydebug.message("a", "main.RECIPIENT_MOBILE_LIST " & sRecipient_List, "")

                    ' Note sSender passed from ctrl agent so no need to look at it with ldap
                    sSender = dBufferLine(3)
                    sSender = Mid(sSender, InStr(sSender, ":") + 1)
                    mydebug.message("a", "main.SENDER=" & sSender, "")

                    sMessageid = dBufferLine(6)
                    sMessageid = Mid(sMessageid, InStr(sMessageid, ":") + 1)
                    mydebug.message("a", "main.MESSAGEID=" & sMessageid, "")
                    ' Same containment check on the message ID as in STORE.
                    If IsMessageIDInDir(sMessageid) = False Then
                        mydebug.message("a", "main.Invalid MessageID " & sMessageid, "")
                        send_data("ERR,Invalid MessageID")
                        Exit Sub
                    End If

                    sMailSubject = dBufferLine(5)
                    sMailSubject = Mid(sMailSubject, InStr(sMailSubject, ":") + 1)

                    ' mime decode Base64 Subject
                    Dim abytes As Byte() = System.Convert.FromBase64String(sMailSubject)
                    sMailSubject = System.Text.Encoding.UTF8.GetString(abytes)

                    mydebug.message("a", "main.MailSubject=" & sMailSubject, "")

                    sSenderMobile = dBufferLine(7)
                    sSenderMobile = Mid(sSenderMobile, InStr(sSenderMobile, ":") + 1)
                    mydebug.message("a", "main.SENDERMOBILE=" & sSenderMobile, "")
                    bREPLY = Mid(dBufferLine(8), InStr(dBufferLine(8), ":") + 1)
                    mydebug.message("a", "main.REPLY=" & bREPLY, "")

                    'sRecipient_List can contain multiple recipients
                    aRecipient = Split(sRecipient_List, ";")

                    sOut = "OK"

                    ' Load and decrypt MAILBOXOD_LIST file
                    sMenu = getfile(sDirControl & "MAILBOXID_LIST")
                    sMenu = aes.DecryptStrStr(sMenu, env.sKey, True)
                    ' split
                    aMailboxIDList = Split(sMenu, vbCrLf)

                    sMessageIDList = ""
                    bLastRecipient = False

                    ' Here empty items are skipped inside the If, but iCount still goes down for
                    ' them. With "a;b;" (UBound 2), "a" sees 2 and "b" sees 1, so "b" is flagged
                    ' last.
                    iCount = UBound(aRecipient)

                    mydebug.message("a", "main.Found " & iCount & " Recipients", "")

                    For Each sSMTP In aRecipient

                        If sSMTP = "" Then
                            ' empty entry, nothing to process
                        Else

                            ' process each recepient
                            mydebug.message("a", "main.------------- Processing " & sSMTP & " ------------", "")

                            ' sSMTP contains mailbox . extention : code : mobile number
                            '         on the left of first : contains SMTP
                            '         on the right if first : contains the method code and mobile of recipient
                            '                               : mobile can be either
                            '                                 a mobile number (SMS mode) or
                            '                                 word PASSWORD different message is used in this
                            sUserId = Mid(Left(sSMTP, InStr(sSMTP, ":") - 1), 6)
                            sCode = Mid(sSMTP, InStr(sSMTP, ":") + 1)

                            sCode = Mid(sCode, InStr(sCode, "=") + 1)
                            mydebug.message("a", "main.sMobile= " & sCode, "")
                            ' An empty code ends the request with an error. SMS requests and
                            ' billing entries for earlier recipients already exist, and no CONTROL
                            ' file is written.
                            If sCode = "" Then
                                mydebug.message("a", "main.Error no mobile number set", "")
                                sOut = "ERROR, No Mobile Number Set For " & sSMTP
                                send_data(sOut)
                                Exit Sub
                            End If

                            ' Codes longer than 18 characters are rejected unless they start with
                            ' "PASSWORD:", whose length is not limited.
                            If (sCode.Length > 18) Then
                                If (Left(sCode, 9) <> "PASSWORD:") Then
                                    mydebug.message("a", "main.Mobile Number longer that 18 digits, this is to big", "")
                                    sOut = "ERROR Mobile Number Must Not Be Longer That 18 Digits For " & sSMTP
                                    log.Add(log.MessageType.Information, sSender, "Email Request To " & sSMTP & " Rejected As Mobile Number is Longer Than 18 Digits", log.AlertType.None)
                                    send_data(sOut)
                                    Exit Sub
                                End If
                            End If

                            ' Check if we have more that 1 recipient
                            If iCount = 1 Then
                                bLastRecipient = True
                            End If

                            ' A new eight-character ID is drawn for each recipient. It is stored
                            ' only in this message's CONTROL file, not in MAILBOXID_LIST.
                            sOneTimeMailBoxID = oCrypt.Random(8)
                            mydebug.message("a", "main.ONETIME MailboxID =" & sOneTimeMailBoxID, "")

                            'check if the sCode starts that "PASSWORD:" if it does create a password not a SMS message
                            If Left(sCode, 9) = "PASSWORD:" Then
                                log.Add(log.MessageType.Information, sSender, "New Email To " & sUserId & " Send mode ONETIME Authentication via PASSWORD Creating One Time MailboxID " & sOneTimeMailBoxID, log.AlertType.None)

                                sAuthCode = Mid(sCode, InStr(sCode, ":") + 1)
                                sCode = "PASSWORD"
                                mydebug.message("a", "main.calling SendURLPickup to send URL pickup Email", "")
                                sOut = SendURLPickup(sTemplatePasswd, sOneTimeMailBoxID, sMessageid, sSender, sUserId, sMailSubject)
                            Else
                                log.Add(log.MessageType.Information, sSender, "New Email To " & sUserId & " Send mode ONETIME Authentication via SMS Creating One Time MailboxID " & sOneTimeMailBoxID, log.AlertType.None)

                                'send authentication code to user
                                mydebug.message("a", "main.Calling sAuthCode", "")
                                ' sFlag is ONETIME here, so sendauthcode picks the one-time SMS
                                ' template.
                                sAuthCode = sendauthcode(sCode, sSender, sMessageid, sUserId, sOneTimeMailBoxID, sFlag, bLastRecipient, sMailSubject)

                                mydebug.message("a", "main.Auth Code=********", "")
                            End If

                            If env.bHostedService = True Then
                                billing.Add(sSender, sMessageid, sUserId, sCode, bREPLY)
                            End If

                            mydebug.message("a", "main.Adding " & sUserId & " to sRecipient_List", "")
                            ' Each entry is name:mailboxid:authcode:0:code followed by a space,
                            ' e.g. "user:AB12CD34:xyz789:0:12345 ". This is how the passcode is
                            ' kept without a CTL file.
                            sMessageIDList = sMessageIDList & sUserId & ":" & sOneTimeMailBoxID & ":" & sAuthCode & ":0:" & sCode & " "
                            'RECIPIENT_LIST = Name:MailBoxID:AuthCode:FailedAuthCount:RecipientMethodCode
                        End If

                        ' next line of code needs to be -1 else we all nothing set for the varible sUserId
                        iCount = iCount - 1
                    Next

                    mydebug.message("a", "main.RECIPIENT_LIST=" & sMessageIDList, "")

                    ' Write finished sessionkey data to CONTROL file
                    sSession_key = Mid(dBufferLine(5), InStr(dBufferLine(5), ":") + 1)

                    mydebug.message("a", "main.Creating " & sDir & "\" & sMessageid & "\CONTROL", "")
                    ' Same CONTROL layout as STORE, except that RECIPIENT_LIST carries the
                    ' per-recipient mailbox IDs and passcodes, and dBufferLine(5) is rebuilt from
                    ' its key and value.
                    sKey = dBufferLine(0) & vbCrLf
                    sKey = sKey & "RECIPIENT_LIST:" & sMessageIDList & vbCrLf
                    sKey = sKey & dBufferLine(3) & vbCrLf
                    sKey = sKey & dBufferLine(4) & vbCrLf
                    sKey = sKey & Left(dBufferLine(5), InStr(dBufferLine(5), ":")) & sSession_key & vbCrLf
                    sKey = sKey & "DATE:" & Today.Day & "/" & Today.Month & "/" & Today.Year & " " & TimeOfDay & vbCrLf
                    sKey = sKey & "SENDERMOBILE:" & sSenderMobile & vbCrLf

                    sKey = oCrypt.Encrypt(sKey, env.sKey)
                    MyFileNum = FreeFile()
                    FileOpen(MyFileNum, sDir & "\" & sMessageid & "\CONTROL", OpenMode.Output)
                    PrintLine(MyFileNum, sKey)
                    FileClose(MyFileNum)

                    'Here agent sends Message in BODY file
                    If env.sMailArchive <> "" Then
                        doEmailArchive(sMessageid, sRecipient_List, sSender, sMailSubject)
                    End If

                    mydebug.message("a", "main.Returning the following " & sOut, "")
                    send_data(sOut)
                    ' The trial count is reduced after the reply, as in STORE. UpdateSenderInfo
                    ' then looks for this sender in SENDERINFO.
                    sKey = dosenders(sSender, True)
                    UpdateSenderInfo(sSender)

                Case "AUTH"
                    '  for Pub\AUTH varification uses mailbox & applet code
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''

                    flagauth()

                Case "DESKTOP"
                    ' Desktop Agent
                    ' Authenticate
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    flagdesktop()

                Case "MOVE"
                    'MessageID being change in older to be able to move a draft message to that of another user
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    flagmove()
                Case "OFFLINE"
                    ' discard offline code and increment the offline date
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    flagoffline()

                Case "INTEGRATED"
                    ' Integrated authentication
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    flagintegrated()

                Case "resend"
                    ' Resends the current passcode to the user
                    flagresend()

                ' Any other FLAG value, including a known flag in the wrong case, gets ERR,Unknown
                ' Flag.
                Case Else
                    mydebug.message("a", "main.Unknown FLAG, returning ERR, Unknown Flag", "")
                    send_data("ERR,Unknown Flag")

            End Select
        End With

        mydebug.message("c", "", "")

' Reached both by falling through after the Select and by errors. On fall-through Err.Number is 0,
' so only real errors are logged and resumed.
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "main.---------- WARNING ERROR " & Err.Description, "")
            Resume Next

        End If
    End Sub


    ''' <summary>
    ''' Writes a CGI response: the Content-type header, the blank line that ends the headers, then
    ''' the body. Each call writes its own header, so the complete reply is passed in one call.
    ''' </summary>
    Public Sub send_data(ByRef sSend As String)
        Console.Write("Content-type: text/plain" & vbCrLf & vbCrLf)
        Console.Write(sSend)
    End Sub

    ''' <summary>
    ''' Generates a six-character passcode with oCrypt.Random and fills the store-mode or one-time
    ''' SMS template with sender, passcode, message ID and pickup URL. It then hands a line-based
    ''' request record to secommon.writesmsid. The caller stores the returned passcode; "######"
    ''' comes back when writesmsid reports ERROR.
    ''' </summary>
    Public Function sendauthcode(ByRef sMobile As String, ByRef sSender As String, ByRef sMessageid As String, ByRef sSMTP As String, ByRef sMailboxID As String, ByRef sFlag As String, ByRef bLastRecipient As Boolean, ByRef sMailSubject As String) As String
        On Error GoTo ErrorHandler

        Dim sAuthCode As String
        Dim sURL As String
        Dim sSMS As String
        Dim sRequest As String
        Dim sStatus As String
        sAuthCode = oCrypt.Random(6)

        mydebug.message("a", "sendauthcode.Authentication Code=" & sAuthCode, "")

        ' Built the same way as in SendURLPickup, so the SMS and the pickup mail point to the same
        ' URL.
        sURL = env.sURL & "?mailboxid=" & sMailboxID & "&action=getmess&messageid=" & sMessageid

        mydebug.message("a", "SendURLPickup.URL=" & sURL, "")

        ' Only the exact flag STORE picks the store-mode template. Every other flag, ONETIME
        ' included, gets the one-time template.
        If sFlag = "STORE" Then
            ' SMS TEMPLATE
            sSMS = getfile(sSMSTemplateDir & "smsstoremodesecuremail.txt")
        Else

            ' SMS TEMPLATE
            sSMS = getfile(sSMSTemplateDir & "smsonetimesecuremail.txt")
        End If

        ' Placeholders are replaced literally and case-sensitively. A template without one of them
        ' simply leaves that value out.
        sSMS = Replace(sSMS, "$SENDER$", sSender)
        sSMS = Replace(sSMS, "$PASSCODE$", sAuthCode)
        sSMS = Replace(sSMS, "$MESSAGEID$", sMessageid)
        sSMS = Replace(sSMS, "$PICKUPURL$", sURL)

        ' SMS request record: flag, mobile, message, sender, messageid, recipient, mailboxid, last recipient, subject
        sRequest = "FLAG " & sFlag & vbCrLf
        ' Each field is a KEY value pair on its own line. The message text goes in unencoded here,
        ' while sendpasscodes URL-encodes its message.
        sRequest = sRequest & "MOBILE_NUMBER " & sMobile & vbCrLf
        sRequest = sRequest & "MESSAGE " & sSMS & vbCrLf
        sRequest = sRequest & "SENDER " & sSender & vbCrLf
        sRequest = sRequest & "MESSAGEID " & sMessageid & vbCrLf
        sRequest = sRequest & "RECIPIENT_SMTP " & sSMTP & vbCrLf
        sRequest = sRequest & "RECIPIENT_MAILBOXID " & sMailboxID & vbCrLf
        sRequest = sRequest & "LAST_RECIPIENT " & bLastRecipient & vbCrLf
        sRequest = sRequest & "SUBJECT " & sMailSubject & vbCrLf
        ' Only the literal result "ERROR" from writesmsid counts as failure.
        sStatus = secommon.writesmsid(sRequest)
        If sStatus = "ERROR" Then
            Return "######"
        End If

        ' our basic authcode (passcode is simple & 6 chars)
        Return sAuthCode

ErrorHandler:

        If Err.Number Then
            mydebug.message("a", "sendauthcode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next

        End If
    End Function

    ''' <summary>
    ''' Sends the pickup mail for one recipient. It loads the template given in the first parameter,
    ''' splits off the subject line, replaces placeholders and sends through
    ''' secommon.SendEmailMessage. It returns "OK" or the text SendEmailMessage returned. The first
    ''' parameter shadows the module field of the same name, so either template path can be passed.
    ''' </summary>
    Private Function SendURLPickup(ByRef sTemplatePasswd As String, ByRef sMailBoxNum As String, ByRef sMessageid As String, ByRef sSender As String, ByRef sSMTP As String, ByRef sMailSubject As String) As String

        On Error GoTo ErrorHandler

        mydebug.message("a", "SendURLPickup.Sending URL Pickup email to " & sSMTP, "")
        Dim sMessage As String
        sMessage = ""
        ' open template/URLPickup_Password.txt
        Dim sTEMPLATE As String
        Dim sURL As String
        Dim sSubjectTemplate As String
        Dim sSpam As String
        Dim sfrom As String

        sTEMPLATE = getfile(sTemplatePasswd)

        sURL = env.sURL & "?mailboxid=" & sMailBoxNum & "&action=getmess&messageid=" & sMessageid

        mydebug.message("a", "SendURLPickup.URL=" & sURL, "")

        ' first line of the template is the subject
        sSubjectTemplate = Left(sTEMPLATE, InStr(sTEMPLATE, vbCrLf) - 1)

        ' Template layout: the first line is "key:subject", and the rest starts with "key:" before
        ' the body. Example: "S:Mail from $SENDER$" CRLF "B:Hello" gives subject "Mail from
        ' $SENDER$" and body "Hello".
        sSubjectTemplate = Mid(sSubjectTemplate, InStr(sSubjectTemplate, ":") + 1)

        ' + 2 skips the CR and LF. The next Mid then drops the body's key up to its first colon.
        sTEMPLATE = Mid(sTEMPLATE, InStr(sTEMPLATE, vbCrLf) + 2)

        sTEMPLATE = Mid(sTEMPLATE, InStr(sTEMPLATE, ":") + 1)

        ' now change the template words
        sSubjectTemplate = Replace(sSubjectTemplate, "$MESSAGEID$", sMessageid)
        ' The subject only takes $MESSAGEID$ and $SENDER$; the body takes the full set below.
        sSubjectTemplate = Replace(sSubjectTemplate, "$SENDER$", sSender)

        sTEMPLATE = Replace(sTEMPLATE, "$SENDER$", sSender)
        ' $URLMESSAGEID$ gets the full pickup link, while $URL$ further down gets only env.sURL.
        sTEMPLATE = Replace(sTEMPLATE, "$URLMESSAGEID$", sURL)
        sTEMPLATE = Replace(sTEMPLATE, "$SUBJECT$", sMailSubject)
        ' The number env.iMailTimeToLive is converted to text for the template.
        sTEMPLATE = Replace(sTEMPLATE, "$TIMETOLIVE$", env.iMailTimeToLive)
        sTEMPLATE = Replace(sTEMPLATE, "$URL$", env.sURL)
        sTEMPLATE = Replace(sTEMPLATE, "$MAILBOXID$", sMailBoxNum)
        sTEMPLATE = Replace(sTEMPLATE, "$MESSAGEID$", sMessageid)

        ' send html password to recipient

        ' if hosted service change the sender to be the system MailAdmin name
        If (env.bHostedService = True) Then
            ' A hosted service sends from env.sMailAdmin instead of the sender's address.
            ' doEmailArchive follows the same rule.
            sfrom = env.sMailAdmin
        Else
            sfrom = sSender
        End If

        sSpam = secommon.SendEmailMessage(sfrom, sSMTP, sSubjectTemplate, sTEMPLATE, Nothing, False)

        ' Any result other than "OK" is returned, and STORE and ONETIME send it on as the
        ' request's reply.
        If sSpam <> "OK" Then
            mydebug.message("a", "SendURLPickup.------- Error Sending URL Pickup eMail -------" & sSpam & " -----------", "")
            sMessage = sSpam
            log.Add(log.MessageType.Warning, sSender, "Error Sending Pickup Email to Recipient " & sSMTP, log.AlertType.None)
        Else
            mydebug.message("a", "SendURLPickup.------- URL Pickup eMail Sent OK ----------", "")
            sMessage = "OK"
        End If
        SendURLPickup = sMessage

' Also reached after success, where Err.Number is 0 and nothing is logged.
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "SendURLPickup.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Accepts an ID only if it resolves to a direct child of sDir. "41" resolves to sDir\41 and
    ''' passes; "..\CONTROL", "a\b" and rooted paths resolve elsewhere and fail. Empty IDs, and IDs
    ''' that make GetFullPath throw, also return False. The comparison ignores case, as Windows
    ''' paths do.
    ''' </summary>
    Private Function IsMessageIDInDir(ByVal sID As String) As Boolean
        If String.IsNullOrEmpty(sID) Then Return False
        Try
            ' Trailing separators are trimmed because GetDirectoryName returns the parent folder
            ' without one. Otherwise the two would never compare equal.
            Dim sBase As String = Path.GetFullPath(sDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            ' Path.Combine returns sID alone when sID is rooted, and that then fails the parent
            ' check.
            Dim sFull As String = Path.GetFullPath(Path.Combine(sBase, sID))
            Return String.Equals(Path.GetDirectoryName(sFull), sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a whole file as text in env.sStringEncoding. It has no handler of its own: a missing
    ''' or unreadable file raises in the caller, whose handler logs it and resumes past the
    ''' assignment, leaving the target variable unchanged.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String

        Dim Encoder As Encoding = Encoding.GetEncoding(env.sStringEncoding)
        Dim MyFile As New StreamReader(sFile, Encoder)

        mydebug.message("a", "getfile.opening file " & sFile, "")

        getfile = MyFile.ReadToEnd()

        MyFile.Close()
    End Function

    ''' <summary>
    ''' Handles GETINFO. It allocates the next message ID exactly as GETID does, then reports for
    ''' each listed recipient whether a mailbox exists and is usable, and adds the sender's license
    ''' status. Reply: OK,&lt;name=STATE;...&gt;,&lt;id&gt;,&lt;status&gt;, e.g.
    ''' OK,a=KNOWN;b=UNKNOWN;,42,ENABLED.
    ''' </summary>
    Private Sub FlagGetInfo()

        On Error GoTo ErrorHandler

        Dim sMessageid As String = ""
        Dim aRecipient_List(50) As String
        Dim sRecipient_List As String
        Dim sMailBoxIDFile As String
        Dim aMailboxIDList As String()
        Dim sMailBoxID As String
        Dim sMailBoxIDDir As String = env.sDirData & "\MAILBOX"
        Dim sMailBoxID_CTL As String
        Dim aMailBoxID_CTL As String()
        Dim sSecurMailSender As String
        Dim sStatus As String
        Dim sSender As String
        Dim sReturn As String
        Dim MyFileNum As Integer

        ' Returns OK,Sessionkey(1&2&3),SessionID,Device

        mydebug.message("a", "FlagGetInfo.processing GETINFO", "")
        mydebug.message("a", "FlagGetInfo.Protocol Version Infomation=" & dBufferLine(1), "")

        Dim sVersion As String
        ' load in the version Number
        sVersion = Mid(dBufferLine(1), InStr(dBufferLine(1), ":") + 1)

        mydebug.message("a", "FlagGetInfo.Received Version=" & sVersion, "")

        ' read MESSAGEID_NEXT
        mydebug.message("a", "FlagGetInfo.Opening " & sDirControl & "MESSAGEID_NEXT for Read", "")
        ' Same read, increment and rewrite of MESSAGEID_NEXT as in GETID. If an open fails, the
        ' error reply is sent and control jumps to DoEnd.
        On Error Resume Next
        MyFileNum = FreeFile()
        FileOpen(MyFileNum, sDirControl & "MESSAGEID_NEXT", OpenMode.Input)
        If Err.Number <> 0 Then

            send_data("ERR, Failed to open " & sDirControl & "MESSAGEID_NEXT, Error Message:" & Err.Description)
            FileClose(MyFileNum)
            GoTo DoEnd
        End If
        On Error GoTo ErrorHandler
        Input(MyFileNum, sMessageid)
        mydebug.message("a", "FlagGetInfo.Last MessageID=" & sMessageid, "")
        FileClose(MyFileNum)

        ' Text-to-number increment: "41" becomes 42.
        sMessageid = sMessageid + 1
        mydebug.message("a", "FlagGetInfo.MESSAGEID=" & sMessageid & ", Updating MESSAGEID_NEXT", "")

        'update MESSAGEID_NEXT
        On Error Resume Next
        MyFileNum = FreeFile()
        FileOpen(MyFileNum, sDirControl & "MESSAGEID_NEXT", OpenMode.Output)
        If Err.Number <> 0 Then

            send_data("ERR, Failed to write to " & sDirControl & "MESSAGEID_NEXT, Error Message:" & Err.Description)
            FileClose(MyFileNum)
            GoTo DoEnd
        End If
        On Error GoTo ErrorHandler
        PrintLine(MyFileNum, sMessageid)
        FileClose(MyFileNum)

        ' delete the MessageID folder incase of any existing properties
        If (Directory.Exists(sDir & "\" & sMessageid)) Then
            mydebug.message("a", "FlagGetInfo.deleting existing MessageID folder " & sMessageid, "")
            Directory.Delete(sDir & "\" & sMessageid, True)
        End If

        ' create the MESSAGE DIR
        Directory.CreateDirectory(sDir & "\" & sMessageid)

        ' Skips the 15-character key prefix of dBufferLine(3) and splits the rest on ";".
        sRecipient_List = Mid(dBufferLine(3), 16)
        mydebug.message("a", "FlagGetInfo.sRecipient_List=" & sRecipient_List, "")
        aRecipient_List = Split(sRecipient_List, ";")

        'Now here we need to check if mailbox is unknown, known mailbox or locked
        'Send UNKNOWN if is unknown user so we won't allow password change
        'Send KNOWN if is a existing user
        'Send LOCKED if is a existing user with too many failed authentications
        '----------------------------------------------------------------------------------------------------

        Dim sRecipient As String

        'Load and decrypt MAILBOXID_LIST file
        sMailBoxIDFile = getfile(sDirControl & "MAILBOXID_LIST")
        sMailBoxIDFile = aes.DecryptStrStr(sMailBoxIDFile, env.sKey, True)

        aMailboxIDList = Split(sMailBoxIDFile, vbCrLf)
        sReturn = ""
        For Each sRecipient In aRecipient_List
            If sRecipient = "" Then
                Continue For
            End If
            ' Lower-cased to match the lower-case names stored in MAILBOXID_LIST.
            sRecipient = sRecipient.ToLower
            mydebug.message("a", "FlagGetInfo.Processing " & sRecipient, "")
            For Each sMailBoxIDListItem As String In aMailboxIDList
                If Len(sMailBoxIDListItem) > 0 Then

                    ' mailboxes looks like name=123456789012
                    mydebug.message("a", "FlagGetInfo.Checking " & sMailBoxIDListItem & " For match", "")

                    ' Compared with the name before "=". The first match decides the state, and
                    ' the GoTo skips the UNKNOWN entry.
                    If sRecipient = Left(sMailBoxIDListItem, InStr(sMailBoxIDListItem, "=") - 1) Then
                        mydebug.message("a", "Match Found", "")
                        ' match found
                        sMailBoxID = Mid(sMailBoxIDListItem, InStr(sMailBoxIDListItem, "=") + 1)
                        mydebug.message("a", "MailBoxID Number=" & sMailBoxID, "")

                        mydebug.message("a", "FlagGetInfo.Opening " & sMailBoxIDDir & "\" & sMailBoxID & "_CTL for Read", "")
                        sMailBoxID_CTL = getfile(sMailBoxIDDir & "\" & sMailBoxID & "_CTL")
                        sMailBoxID_CTL = oCrypt.Decrypt(sMailBoxID_CTL, env.sKey)
                        mydebug.message("a", "FlagGetInfo." & sMailBoxID & "_CTL read, length=" & Len(sMailBoxID_CTL), "")
                        aMailBoxID_CTL = Split(sMailBoxID_CTL, vbCrLf)
                        ' we have all the valus of (MailBoxID)_CTL

                        sSecurMailSender = aMailBoxID_CTL(3)
                        ' Index 3 of the CTL file is the FAILED_AUTH line, and the text after its
                        ' space is the count: "FAILED_AUTH 3" gives "3".
                        sSecurMailSender = Mid(sSecurMailSender, InStr(sSecurMailSender, " ") + 1)

                        mydebug.message("a", "FlagGetInfo.FAILED_AUTH=" & sSecurMailSender, "")

                        ' The text is compared as a number. Fewer than 10 failed attempts reports
                        ' KNOWN and 10 or more LOCKED, so "3" gives KNOWN and "12" gives LOCKED.
                        If sSecurMailSender < 10 Then
                            mydebug.message("a", "FlagGetInfo.Appending " & sRecipient & "=KNOWN;", "")
                            sReturn = sReturn & sRecipient & "=" & "KNOWN;"
                            GoTo AlreadyGotEntry
                        Else
                            mydebug.message("a", "FlagGetInfo.Appending " & sRecipient & "=LOCKED;", "")
                            sReturn = sReturn & sRecipient & "=" & "LOCKED;"
                            GoTo AlreadyGotEntry
                        End If

                    End If

                End If
            Next

            'no match is found
            mydebug.message("a", "FlagGetInfo." & sRecipient & " not found in sMailBoxIDFile", "")
            mydebug.message("a", "FlagGetInfo.Appending " & sRecipient & "=UNKNOWN;", "")
            ' Reached only when no entry matched, because a match jumps to AlreadyGotEntry.
            sReturn = sReturn & sRecipient & "=" & "UNKNOWN;"
AlreadyGotEntry:

        Next

        ' Status is found as in GETID, with bCountDown False, so no trial count is reduced.
        If (bLicSecurMail = True) Then

            mydebug.message("a", "FlagGetInfo.checking license for expired trial", "")

            If license.checklic(env.sKey, "1") = False Then
                mydebug.message("a", "FlagGetInfo.checklic returned false, message=" & license.sWarning, "")
                log.Add(log.MessageType.Warning, "N/A", license.sWarning, log.AlertType.None)
                sStatus = "DISABLED"
            Else
                sSender = Mid(dBufferLine(2), 8)

                sStatus = dosenders(sSender, False)
            End If

        Else
            mydebug.message("a", "FlagGetInfo.SecurMail is not included in this license", "")
            log.Add(log.MessageType.Warning, "N/A", "SecurMail is not included in this license", log.AlertType.None)
            sStatus = "DISABLED"
        End If

        mydebug.message("a", "FlagGetInfo.Returning the following OK," & sReturn & "," & sMessageid & "," & sStatus, "")
        send_data("OK," & sReturn & "," & sMessageid & "," & sStatus)

' The success path and the early exits after a failed MESSAGEID_NEXT open meet here before
' ErrorHandler.
DoEnd:
        mydebug.message("c", "", "")

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "FlagGetInfo.---------- WARNING ERROR " & Err.Description, "")
            Resume Next

        End If
    End Sub
    ''' <summary>
    ''' Handles AUTH from agents. It checks the bLicSecurAccess bit, decrypts the user ID and
    ''' passcode sent after the first two lines, runs auth.Authenticate and returns the result
    ''' encrypted with aes. Versions 1.0 and 2.0 get an unsupported-version message whatever the
    ''' result.
    ''' </summary>
    Private Sub flagauth()

        On Error GoTo ErrorHandler
        ' check mailboxid and sessionkey are 24 chars each
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        ':define variables
        Dim sOut As String
        Dim sUserID As String
        Dim sPasscode As String
        Dim sHash As String
        Dim sVersion As String
        Dim bOnlyPin As Boolean
        Dim Status As String
        Dim bPinOnly As Boolean

        ' encrypted agent data
        Dim aesIVHash As String

        sOut = ""
        Status = ""
        sHash = ""
        bOnlyPin = False


        mydebug.message("a", "flagauth.processing Flag AUTH", "")

        If (bLicSecurAccess = False) Then
            mydebug.message("a", "flagauth.SecurAccess is not included in this license", "")
            log.Add(log.MessageType.Warning, "N/A", "SecurAccess is not included in this license", log.AlertType.None)
            sOut = "ERR,SecurAccess is not licensed"
            GoTo DoReply
        End If

        ' Version is the text after the colon on dBufferLine(1), e.g. "2.1".
        sVersion = Mid(dBufferLine(1), InStr(dBufferLine(1), ":") + 1)
        mydebug.message("a", "flagauth.Received Version=" & sVersion, "")
        bPinOnly = False

        If sVersion = "1.0" Then
            ' this is an old agent sending it's plain text
        Else
            ' this is new agent sending it's info encrypted with the key & IV hash
            aesIVHash = Mid(dBuffer, InStr(dBuffer, vbCrLf) + 2)
            ' The two Mid steps drop the first two lines of dBuffer (flag and version) and leave
            ' the encrypted block. Example: "L0" CRLF "L1" CRLF "data" gives "data".
            aesIVHash = Mid(aesIVHash, InStr(aesIVHash, vbCrLf) + 2)

            ' at this stage we only decrypt the first 2 lines to validate user trying to auth
            Dim aesDecrypted As String = ""
            ' Version 2.0 payloads are decrypted with oCrypt; any version other than 1.0 and 2.0
            ' uses aes.DecryptStrStr.
            If sVersion = "2.0" Then
                aesDecrypted = oCrypt.Decrypt(aesIVHash, env.sKey)
            Else
                aesDecrypted = aes.DecryptStrStr(aesIVHash, env.sKey, True)
            End If

            ' With the right key the text starts with USERID:, so anything else is treated as a
            ' decrypt failure and answered with ERR.
            If Left(aesDecrypted, 7) <> "USERID:" Then
                mydebug.message("a", "flagauth.Error decrypting UserID and Passcode, got " & aesDecrypted, "")
                log.Add(log.MessageType.Warning, "N/A", "Error decrypting UserID and Passcode from sent agent data", log.AlertType.None)
                sOut = "ERR, Failed to decrypt UserID and Passcode information, check config.db is correct"
                GoTo DoReply
            End If
            mydebug.message("a", "flagauth.Decrypted data=" & aesDecrypted, "")
            Dim asDecrypted(2) As String

            ' Decrypted lines: USERID:..., PASSCODE:..., and optionally a third line that is
            ' either PASSCODEONLY:True or a session ID.
            asDecrypted = Split(aesDecrypted, vbCrLf)

            sUserID = Mid(asDecrypted(0), InStr(asDecrypted(0), ":") + 1)

            sPasscode = Mid(asDecrypted(1), InStr(asDecrypted(1), ":") + 1)

            ' A third line starting PASSCODEONLY: with value True sets the pin source to NONE
            ' below. Any other third line becomes the session key only when its value starts with
            ' "SE".
            If UBound(asDecrypted) > 1 Then
                If Left(asDecrypted(2), 13) = "PASSCODEONLY:" Then
                    ' Here we can tell it only to validate the passcode
                    aesIVHash = Mid(asDecrypted(2), InStr(asDecrypted(2), ":") + 1)
                    If aesIVHash = "True" Then
                        bPinOnly = True
                    End If
                Else
                    Dim sSessionID As String
                    sSessionID = Mid(asDecrypted(2), InStr(asDecrypted(2), ":") + 1) ' we have the SessionID so we will use it for the real time challenge
                    If Left(sSessionID, 2) = "SE" Then
                        auth.sSessionKey = sSessionID
                        auth.bRealTimePostChallenge = True
                    End If
                End If
            End If

        End If

        auth.sUserID = sUserID
        auth.sPasscode = sPasscode
        auth.bDebug = mydebug.bDebug
        auth.log_CallingProcess = log.CallingProcess
        auth.sRemoteIPAddress = Environ("REMOTE_ADDR")
        ' The user is found by searching all domains. The caller's address comes from REMOTE_ADDR.
        auth.sDefaultDomain = "Search"
        auth.bOnlyAllowThisDomain = False

        If (bPinOnly) Then
            auth.sPinSource = "NONE"
        End If

        ' The text it returns is what goes back to the agent once the version checks below have
        ' run.
        sOut = auth.Authenticate()

        ':if its not the right version then send out the upgrade now message
        ':send the out string
DoReply:
        ' For 1.0 nothing was decrypted, so Authenticate ran with no user ID. Its result is
        ' replaced by the unsupported message either way.
        If sVersion = "1.0" Then
            sOut = "ERROR FLAG DESKTOP Version 1.0 is no longer supported, use version 2.1"

        Else

            ' A result containing ",SESSION," carries a real-time challenge, so
            ' envm.sRealTimeChallenge is appended as one more comma-separated field.
            If InStr(sOut, ",SESSION,") > 0 Then
                ' This means the new challange was posted with the SessionID
                sOut = sOut & "," & envm.sRealTimeChallenge
            End If

            env.bUse256BitCrypto = False

            ' Only versions other than 1.0 and 2.0 get a real reply: "VERSION=<server version>,"
            ' followed by the result encrypted with aes and env.sKey.
            If sVersion = "2.0" Then
                sOut = "ERROR FLAG DESKTOP Version 2.0 is no longer supported, use version 2.1"
            Else
                ' this is new agent sending it's info encrypted with the key & IV hash
                sOut = "VERSION=" & env.sVersion & "," & aes.EncryptStrStr(sOut, env.sKey, True)
            End If
        End If

        mydebug.message("a", "flagauth.Returning the following " & sOut, "")

        send_data(sOut)

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "flagauth.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Handles DESKTOP as a small state machine driven by STATUS. RESETPASSWORD, RESETPASSWORD2 and
    ''' REQUESTPASSWORD are the three steps of a password reset, INIT starts a login (with an
    ''' optional push), and any other status goes straight to auth.Authenticate. The reply is a
    ''' block of KEY:VALUE lines built in sReply and sExtraReply and sent once at the end.
    ''' </summary>
    Public Sub flagdesktop()

        On Error GoTo ErrorHandler
        ':define variables
        Dim iIndex As Integer = 5
        Dim sOut As String = ""
        Dim sVersion As String = ""
        Dim sStatus As String = ""
        Dim sUserID As String = ""
        Dim sPasscode As String = ""
        Dim sSessionkey As String = ""
        Dim sOffLineStep0 As String = ""
        ' Reply text used if no path sets sReturn.
        Dim sReturn As String = "ERROR Unknown Error"
        Dim sAuth As String = "DENIED"
        Dim sSessionID As String = ""
        Dim sChallenge As String = ""
        Dim bResetPassword As Boolean = False
        Dim sPrompt1Reply As String = ""
        Dim sPrompt2Reply As String = ""
        Dim sPrompt3Reply As String = ""
        Dim sPassword As String = ""
        Dim sMemberOf As String = ""
        Dim sNotMemberOf As String = ""
        Dim sCustomMessage As String = ""
        Dim sExtraReply As String = ""
        Dim bNoPushFound As Boolean = False
        Dim bLoadGetPasscode As Boolean = False
        Dim bCreateOfflineSeed As Boolean = False
        Dim sReply As String

        mydebug.message("a", "flagdesktop.processing Flag DESKTOP", "")

        ' Loop the entry prompts and convert to variables
        For Each sLine As String In dBufferLine

            mydebug.message("a", "flagdesktop.process protocol line " & sLine, "")

            ' Splitting into at most two parts keeps colons inside values, so "PASSCODE:12:34"
            ' gives key PASSCODE and value "12:34". Lines without a colon and unknown keys, FLAG
            ' included, are ignored.
            Dim aPrompt() As String = sLine.Split(":".ToCharArray, 2)
            If aPrompt.Length < 2 Then Continue For
            Dim sKey As String = aPrompt(0)
            Dim sValue As String = aPrompt(1)
            Select Case sKey
                Case "VERSION"
                    sVersion = sValue

                Case "STATUS"
                    sStatus = sValue

                Case "USERID"
                    ' Only the user ID is URL-decoded here; all other values are used as sent.
                    sUserID = softtoken.SoftTokenUrlDecode(sValue)

                Case "PASSCODE"
                    sPasscode = sValue

                Case "OFFLINESTEP0"
                    sOffLineStep0 = sValue
                    ' Sending an OFFLINESTEP0 line at all asks for an offline seed, even when its
                    ' value is empty.
                    bCreateOfflineSeed = True
                Case "SESSIONKEY"
                    sSessionkey = sValue

                Case "PROMPT1REPLY"
                    sPrompt1Reply = sValue

                Case "PROMPT2REPLY"
                    sPrompt2Reply = sValue

                Case "PROMPT3REPLY"
                    sPrompt3Reply = sValue

                Case "PASSWORD"
                    sPassword = sValue

                Case "MEMBEROF"
                    sMemberOf = sValue

                Case "NOTMEMBEROF"
                    sNotMemberOf = sValue

                Case "CUSTOMMESSAGE"
                    sCustomMessage = sValue

                Case "PUSHMESSAGE" ' newer push only mode
                    ' PUSHMESSAGE and CUSTOMMESSAGE fill the same variable, so whichever comes
                    ' later in the request wins.
                    sCustomMessage = sValue
            End Select

        Next

        mydebug.message("a", "flagdesktop.sVersion=" & sVersion, "")
        mydebug.message("a", "flagdesktop.sStatus=" & sStatus, "")
        mydebug.message("a", "flagdesktop.sUserID=" & sUserID, "")
        mydebug.message("a", "flagdesktop.sPasscode=" & sPasscode, "")
        mydebug.message("a", "flagdesktop.sOffLineStep0=" & sOffLineStep0, "")
        mydebug.message("a", "flagdesktop.sSessionkey=" & sSessionkey, "")
        mydebug.message("a", "flagdesktop.sPrompt1Reply=" & sPrompt1Reply, "")
        mydebug.message("a", "flagdesktop.sPrompt2Reply=" & sPrompt2Reply, "")
        mydebug.message("a", "flagdesktop.sPrompt3Reply=" & sPrompt3Reply, "")
        mydebug.message("a", "flagdesktop.sPassword=" & IIf(sPassword = "", "", "********"), "")
        mydebug.message("a", "flagdesktop.sMemberOf=" & sMemberOf, "")
        mydebug.message("a", "flagdesktop.sNotMemberOf=" & sNotMemberOf, "")
        mydebug.message("a", "flagdesktop.sCustomMessage=" & sCustomMessage, "")

        ' if its a password reset and sPrompt1Reply is empty try getting it from the Sessionkey
        If sPrompt1Reply = "" And InStr(sSessionkey, "?") > 0 Then
            ' Prompt replies can come back packed into the session key as key?1a?2b?3c, each
            ' URL-encoded, as step 2 builds it below. For "SEk?1red?2blue?3cat" this gives "red",
            ' "blue" and "cat"; reply 3 runs to the end of the string.
            sPrompt1Reply = Mid(sSessionkey, InStr(sSessionkey, "?1") + 2)
            sPrompt1Reply = Left(sPrompt1Reply, InStr(sPrompt1Reply, "?") - 1)
            sPrompt1Reply = secommon.seURLDecode(sPrompt1Reply)
            mydebug.message("a", "flagdesktop.sPrompt1ReplyFromSessionkey=" & sPrompt1Reply, "")
        End If
        If sPrompt2Reply = "" And InStr(sSessionkey, "?") > 0 Then
            sPrompt2Reply = Mid(sSessionkey, InStr(sSessionkey, "?2") + 2)
            sPrompt2Reply = Left(sPrompt2Reply, InStr(sPrompt2Reply, "?") - 1)
            sPrompt2Reply = secommon.seURLDecode(sPrompt2Reply)
            mydebug.message("a", "flagdesktop.sPrompt2ReplyFromSessionkey=" & sPrompt2Reply, "")
        End If
        If sPrompt3Reply = "" And InStr(sSessionkey, "?") > 0 Then

            sPrompt3Reply = Mid(sSessionkey, InStr(sSessionkey, "?3") + 2)
            sPrompt3Reply = secommon.seURLDecode(sPrompt3Reply)
            mydebug.message("a", "flagdesktop.sPrompt3ReplyFromSessionkey=" & sPrompt3Reply, "")
        End If

        If InStr(sSessionkey, "?") > 0 Then
            ' Once the replies are taken out, only the part before the first "?" is kept as the
            ' session key, "SEk" in the example.
            sSessionkey = Left(sSessionkey, InStr(sSessionkey, "?") - 1)
        End If

        ':check if its a password reset
        If Left(sStatus, 13) = "RESETPASSWORD" Or sStatus = "REQUESTPASSWORD" Then
            ' Left 13 matches both RESETPASSWORD and RESETPASSWORD2; REQUESTPASSWORD is step 3 of
            ' the same reset.
            bResetPassword = True
        End If
        mydebug.message("a", "flagdesktop.ResetPassword=" & bResetPassword, "")
        ' Reset requests need the bLicSecurPassword bit and envm.bPassword_Enabled. Every other
        ' status needs the bLicSecurAccess bit.
        If bResetPassword = True Then
            ' SecurPassword

            If (bLicSecurPassword = False) Then
                mydebug.message("a", "flagdesktop.SecurPassword is not included in this license", "")
                log.Add(log.MessageType.Warning, "N/A", "SecurPassword is not included in this license", log.AlertType.None)
                sReturn = "ERROR SecurPassword is not licensed"
                GoTo DoOut
            End If

            If (envm.bPassword_Enabled = False) Then
                mydebug.message("a", "flagdesktop.SecurPassword is not enabled", "")
                log.Add(log.MessageType.Warning, "N/A", "SecurPassword is not enabled", log.AlertType.None)
                sReturn = "ERROR SecurPassword is not enabled"
                GoTo DoOut
            End If
        Else
            ' SecurAccess

            If (bLicSecurAccess = False) Then
                mydebug.message("a", "flagdesktop.SecurAccess is not included in this license", "")
                log.Add(log.MessageType.Warning, "N/A", "SecurAccess is not included in this license", log.AlertType.None)
                sReturn = "ERROR SecurAccess is not licensed"
                GoTo DoOut
            End If

        End If

        ' remove domain\ from userid
        If env.bDisableMultiDomain = True Then
            If InStr(sUserID, "\") > 0 Then
                sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                If InStr(sUserID, "\") > 0 Then
                    sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                End If
                mydebug.message("a", "flagdesktop.UserID updated to " & sUserID & " (bDisableMultiDomain True)", "")
            End If
        End If

        auth.sUserID = sUserID
        auth.sPasscode = sPasscode
        auth.bDebug = mydebug.bDebug
        auth.log_CallingProcess = log.CallingProcess
        auth.sRemoteIPAddress = "127.0.0.1"
        auth.sRemoteID = Environ("REMOTE_ADDR")
        ' The user is searched for across domains only when env.bWebAppsUseDomainSearch is set;
        ' otherwise the default domain is empty.
        auth.sDefaultDomain = IIf(env.bWebAppsUseDomainSearch, "Search", "")
        auth.bOnlyAllowThisDomain = False
        auth.bCalledBySecurPassword = bResetPassword
        ' Pin source NONE is set for every desktop request before any branch runs.
        auth.sPinSource = "NONE"

        seldap.sInstallDir = "..\"
        ' Starts on domain 1. The reset and INIT branches reconnect with the user's own domain
        ' number from getusersdomain.
        seldap.remoteldap("1")

        ' Every reply starts with the server version line.
        sReply = "VERSION:" & env.sVersion & vbCrLf

        Dim bChallenge As Boolean = False
        ' bGetPassCode turns False in reset step 1 for real-time (R) and voice (V) users, who are
        ' not asked to type a passcode.
        Dim bGetPassCode As Boolean = True

        ' * Reset Password Mode - Start
        If bResetPassword = True Then

            '---------------------------------------------------------------------------------------------------
            ' STEP 3 Send sUSERID PassCode,attrib1,attrib2,attrib3 to reset password and return sessionid

            If sStatus = "REQUESTPASSWORD" Then
                ' Step 3 sets the new password only when the session key is a valid cookie issued
                ' for this same user and the new password is not empty.
                mydebug.message("a", "flagdesktop.resetpassword step 3 (REQUESTPASSWORD)", "")

                sSessionkey = securpassword.seURLDecode(sSessionkey)

                Dim ssUSERID As String = ""

                ' check_cookie returns the user ID the cookie was issued for, or the text "False".
                ssUSERID = securpassword.check_cookie(sSessionkey, iIndex)
                If (ssUSERID = "False") Then
                    mydebug.message("a", "flagdesktop.Sessionkey is not valid", "")
                    sReturn = "Error, sessionkey is not valid"
                    GoTo DoOut
                End If

                If ssUSERID <> sUserID Then
                    mydebug.message("a", "flagdesktop.userid is not the same as the user that authenticated", "")
                    sReturn = "Error, userid is not the same as the sessionkey"
                    GoTo DoOut
                End If

                If sPassword = "" Then
                    mydebug.message("a", "flagdesktop.no password entered", "")
                    sReturn = "Error, new password can not be blank"
                    GoTo DoOut
                End If

                securpassword.sUserID = ssUSERID

                ' getusersdomain finds the user's domain, and envm and seldap are switched to it
                ' before the LDAP read.
                Dim sDomainNumber As String = auth.getusersdomain(sUserID, "1")
                envm.getconfig(sDomainNumber)
                seldap.remoteldap(sDomainNumber)
                seldap.sUserID = sUserID
                Dim sUserData As String

                sUserData = seldap.getldapuser()
                If Left(sUserData, 3) = "ERR" Then
                    mydebug.message("a", "flagdesktop.suserdata=" & sUserData, "")
                    sReturn = sUserData
                    GoTo DoOut
                End If
                ' setpassword works on the DN that getldapuser just found.
                securpassword.sDN = seldap.sDN
                securpassword.sDomainNumber = sDomainNumber

                If securpassword.setpassword(sPassword) = False Then

                    mydebug.message("a", "flagdesktop.Error setting password", "")
                    sReturn = securpassword.sMessage

                    GoTo DoOut
                End If

                mydebug.message("a", "flagdesktop.password reset OK", "")
                ' bResetPassword is still True here, so DoOut writes RETURN:OK with no AUTH line.
                sReturn = "OK"
                GoTo DoOut

            End If
            '---------------------------------------------------------------------------------------------------

            '---------------------------------------------------------------------------------------------------
            ' STEP 2 Send USERID,attrib1,attrib2,attrib3 to reset password and return secret questions & pin
            If sStatus = "RESETPASSWORD2" Then
                ' Step 2 checks the user by passcode (when required, or when secret questions are
                ' off) and then by secret answer. On success it issues the cookie for step 3
                ' together with the password policy.
                sExtraReply = ""

                securpassword.sUserID = sUserID
                Dim sDomainNumber As String = auth.getusersdomain(sUserID, "1")
                envm.getconfig(sDomainNumber)
                seldap.sInstallDir = "..\"
                seldap.remoteldap(sDomainNumber)
                securpassword.sDomainNumber = sDomainNumber
                Dim sUserData As String

                seldap.sUserID = sUserID

                mydebug.message("a", "flagdesktop.calling seldap.getldapuser", "")
                sUserData = seldap.getldapuser()

                mydebug.message("a", "flagdesktop.sUserData=" & sUserData, "")

                If Left(sUserData, 3) = "ERR" Then
                    mydebug.message("a", "flagdesktop.suserdata=" & sUserData, "")
                    sReturn = sUserData
                    GoTo DoOut
                End If
                ' An SE session key from an earlier challenge makes this pass the second half of a
                ' real-time challenge.
                If Left(sSessionkey, 2) = "SE" Then
                    mydebug.message("a", "flagdesktop.valid session key found, setting up for 2nd real time auth", "")
                    securpassword.sSessionKey = sSessionkey
                    securpassword.bRealTimePostChallenge = True
                End If

                If envm.bUse_Secret_Questions = False Then
                    'set the attributes in securpassword
                    securpassword.sAttribute = sPrompt1Reply
                    securpassword.sAttribute2 = sPrompt2Reply
                    securpassword.sAttribute3 = sPrompt3Reply
                End If

                ' The passcode check runs when config requires a passcode, and also whenever
                ' secret questions are off.
                If envm.bPassword_Require_Passcode = True Or envm.bUse_Secret_Questions = False Then
                    'authenticate_passcode
                    securpassword.sPasscode = sPasscode

                    mydebug.message("a", "flagdesktop.calling securpassword.authenticate", "")
                    securpassword.authenticate()
                    auth.bHideEntryBox = securpassword.bHideEntryBox
                    If Left(securpassword.sReturnStatus, 3) = "ERR" Then
                        ' "ERR,text" becomes "ERROR ,text", because Mid from 4 keeps the comma.
                        sReturn = "ERROR " & Mid(securpassword.sReturnStatus, 4)
                        GoTo DoOut
                    End If
                    sReturn = "OK"
                    If Left(securpassword.sReturnStatus, 9) = "OK,AUTHOK" Then
                        ' OK do nothing

                        mydebug.message("a", "flagdesktop.authentication OK", "")
                    Else
                        ' Challenge path: "OK,SESSION," is 11 characters, so Mid from 12 gives the
                        ' session ID. The three prompt replies are appended URL-encoded as
                        ' ?1..?2..?3.., so the next RESETPASSWORD2 request gets them back from its
                        ' session key.
                        If Left(securpassword.sReturnStatus, 10) = "OK,SESSION" Then
                            ' Valid passcode but send back a challenge
                            bChallenge = True
                            sAuth = "CHALLENGE"
                            'send response to the agent
                            sSessionID = Mid(securpassword.sReturnStatus, 12) & "?1" & secommon.seURLEncode(sPrompt1Reply) & "?2" & secommon.seURLEncode(sPrompt2Reply) & "?3" & secommon.seURLEncode(sPrompt3Reply)
                            sChallenge = securpassword.sReplyMessage

                            ' Cleared so DoOut adds the AUTH, SESSIONKEY and REALTIMECHALLENGE
                            ' lines.
                            bResetPassword = False
                            GoTo DoOut


                        Else
                            ' Any other status is a denial: RETURN keeps its value and AUTH:DENIED
                            ' is written.
                            sAuth = "DENIED"
                            bResetPassword = False
                            GoTo DoOut
                        End If
                    End If
                End If

                If envm.bUse_Secret_Questions = True Then
                    'authenticate_secret
                    mydebug.message("a", "flagdesktop.authenticating secret question response", "")
                    If securpassword.getquestion() = False Then
                        bResetPassword = False
                        sReturn = "ERROR, " & securpassword.sMessage

                        sAuth = "DENIED"
                        GoTo DoOut
                    End If

                    mydebug.message("a", "flagdesktop.Stored Answer=" & securpassword.sAnswer, "")
                    If securpassword.sAnswer = "" Then
                        mydebug.message("a", "flagdesktop.failed to get stored answer", "")
                        bResetPassword = False
                        sReturn = "ERROR, failed to get stored answer to secret questions"

                        sAuth = "DENIED"
                        GoTo DoOut
                    End If

                    ' Stored answers shorter than 3 characters are refused without being compared.
                    If securpassword.sAnswer.Length < 3 Then
                        mydebug.message("a", "flagdesktop.stored answer is smaller that 3 char's this is not allowed", "")
                        bResetPassword = False
                        sReturn = "ERROR, stored answer to secret questions is less that 3 characters which is not allowed"

                        sAuth = "DENIED"
                        GoTo DoOut
                    End If


                    ' Only the first prompt reply is compared with the stored answer, ignoring
                    ' case.
                    If sPrompt1Reply.ToLower = securpassword.sAnswer.ToLower Then
                        mydebug.message("a", "flagdesktop.secret question response authenticated OK", "")

                        ' On a correct answer the failure count is reset and the control data for
                        ' the user's DN is updated.
                        securpassword.resetfailedcount(sUserID)

                        securpassword.updatectrl(securpassword.sDN)

                    Else
                        mydebug.message("a", "flagdesktop.secret question response failed authenticated", "")
                        bResetPassword = False
                        sReturn = "OK"
                        sAuth = "DENIED"
                        ' A wrong answer is reported as RETURN:OK with AUTH:DENIED.
                        GoTo DoOut
                    End If
                End If
                sReply = sReply & "RETURN:OK" & vbCrLf
                sReply = sReply & "AUTH:REQUESTPASSWORD" & vbCrLf

                Dim sSessionKeyx As String
                ' The createcookie result has a 17-character prefix that Mid from 18 removes. The
                ' rest is the session key the agent sends back in step 3.
                sSessionKeyx = Mid(securpassword.createcookie(sUserID, securpassword.sDomainNumber, True), 18)

                sReply = sReply & "SESSIONKEY:" & sSessionKeyx & vbCrLf

                ' get password policy
                securpassword.lookup_policy()
                sReply = sReply & "MINLENGTH:" & securpassword.sPasswordMinLength & vbCrLf
                sReply = sReply & "COMPLEXITY:" & securpassword.sPasswordComplexity & vbCrLf

                ' Jumps past DoOut because RETURN is already in sReply; only sExtraReply is added.
                GoTo DoVersion
            End If


            ' STEP 1 Send USERID and return secret questions & pin
            If Left(sVersion, 1) = "1" Then
                ' Step 1 is refused for agents whose version starts with 1.
                mydebug.message("a", "flagdesktop.incorrect version!", "")
                sReturn = "Error, You must upgrade Windows Login Agent To Version 7 or Higher"
                GoTo DoOut

            End If

            ' Step 1 looks up the user, then tells the agent which prompts to show and whether a
            ' passcode box is needed. bReplyPrompts records whether any prompt line was added.
            Dim bReplyPrompts As Boolean = False
            mydebug.message("a", "flagdesktop.Resetpassword Step 1", "")
            'check the userid has been entered
            If sUserID = "" Then
                mydebug.message("a", "flagdesktop.sUserID is blank!", "")
                sReturn = "Error, UserID is not set"
                GoTo DoOut
            End If

            securpassword.sUserID = sUserID
            Dim sStep1DomainNumber As String = auth.getusersdomain(sUserID, "1")
            envm.getconfig(sStep1DomainNumber)
            seldap.sInstallDir = "..\"
            seldap.remoteldap(sStep1DomainNumber)
            Dim sStep1UserData As String

            seldap.sUserID = sUserID
            mydebug.message("a", "flagdesktop.calling seldap.getldapuser", "")
            sStep1UserData = seldap.getldapuser()
            mydebug.message("a", "flagdesktop.suserdata=" & sStep1UserData, "")

            ' An unknown user gets RETURN:OK with AUTH:DENIED, the same reply as a wrong answer.
            If sStep1UserData = "" Or Left(sStep1UserData, 3) = "ERR" Then
                mydebug.message("a", "flagdesktop.Error unknown user", "")
                sReturn = "OK"
                sAuth = "DENIED"
                bResetPassword = False
                GoTo DoOut
            End If
            securpassword.sDN = seldap.sDN

            ' real time and voice call users don't enter a passcode in this step
            If sStep1UserData.Substring(17, 1) = "R" Then
                ' The character at index 17 of the getldapuser text selects the user's passcode
                ' method, and the same position is tested throughout this module.
                bGetPassCode = False
            End If
            If sStep1UserData.Substring(17, 1) = "V" Then
                bGetPassCode = False
            End If

            ' Get Secret Question and prompt to get response
            If envm.bUse_Secret_Questions = True Then
                mydebug.message("a", "flagdesktop.calling securpassword.getquestion", "")
                If securpassword.getquestion() = False Then
                    mydebug.message("a", "flagdesktop.Error getting secret question data, you must enrol first", "")
                    sReturn = "Error getting secret question data, you must enrol first"
                    GoTo DoOut
                End If
                ' GETPASSCODE carries envm.bPassword_Require_Passcode as True/False text.
                sExtraReply = sExtraReply & "GETPASSCODE:" & envm.bPassword_Require_Passcode & vbCrLf
                ' With secret questions on, PROMPT1 carries the stored question, and its answer
                ' returns as PROMPT1REPLY or packed in the session key.
                sExtraReply = sExtraReply & "PROMPT1:" & securpassword.sQuestion & vbCrLf
                bReplyPrompts = True
            Else
                ' User doesn't need to enter a secret but the agent should prompt for LDAP attributes
                sExtraReply = sExtraReply & "GETPASSCODE:" & envm.bPassword_Require_Passcode & vbCrLf
                ' Each configured attribute prompt adds one PROMPTn line, whose answer returns as
                ' PROMPTnREPLY.
                If envm.sPassword_Attribute_Prompt <> "" Then
                    sExtraReply = sExtraReply & "PROMPT1:" & envm.sPassword_Attribute_Prompt & vbCrLf
                    bReplyPrompts = True
                End If
                If envm.sPassword_Attribute2_Prompt <> "" Then
                    sExtraReply = sExtraReply & "PROMPT2:" & envm.sPassword_Attribute2_Prompt & vbCrLf
                    bReplyPrompts = True
                End If
                If envm.sPassword_Attribute3_Prompt <> "" Then
                    sExtraReply = sExtraReply & "PROMPT3:" & envm.sPassword_Attribute3_Prompt & vbCrLf
                    bReplyPrompts = True
                End If

            End If

            ' * Password Require Passcode is set
            If envm.bPassword_Require_Passcode = True Then
                ' With a WINDOWS pin source, a user who types no passcode and has no prompts skips
                ' the step-1 reply and goes straight to DoAuth.
                If envm.sPinSource = "WINDOWS" Then
                    If bGetPassCode = False Then
                        If bReplyPrompts = False Then
                            mydebug.message("a", "flagdesktop.no pin,secret or ldap questions required jumping to 2nd authentication", "")
                            bResetPassword = False
                            GoTo DoAuth
                        End If
                    Else
                        ' don't jump to 2nd stage
                    End If
                End If

                If bGetPassCode = False And envm.sPinSource = "WINDOWS" Then

                    ' this hides the passcode edit box if there is not pin,secret or ldap questions
                    If bReplyPrompts = False Then
                        bResetPassword = False
                        GoTo DoAuth
                    End If
                    ' Prompts exist but no passcode is needed, so HIDEENTRYBOX:True is added.
                    sExtraReply = sExtraReply & "HIDEENTRYBOX:True" & vbCrLf

                Else
                    ' Otherwise the agent gets a label for what to enter: "Passcode" for a WINDOWS
                    ' pin source, else "Pin & Passcode" or just "Pin" depending on bGetPassCode.
                    Dim sRealTimeChallange As String = ""
                    If envm.sPinSource = "WINDOWS" Then
                        sRealTimeChallange = "Passcode"
                    Else
                        If bGetPassCode = True Then
                            sRealTimeChallange = "Pin & Passcode"
                        Else
                            sRealTimeChallange = "Pin"
                        End If
                    End If
                    sExtraReply = sExtraReply & "REALTIMECHALLENGE:" & sRealTimeChallange & vbCrLf

                End If

            End If

            ' Step 1 replies RETURN:OK plus the prompt lines and skips DoOut.
            sReply = sReply & "RETURN:OK" & vbCrLf
            GoTo DoVersion

        End If
        ' * Reset Password Mode - End


        Dim bVerifyGroup As Boolean = False

        ' only do the 1st auth phase
        If sStatus = "INIT" Then

            ' * step1 - INIT - Authentication Step
            '**************************************
            ' also see if sUserID start with nopush-, if so the push message is not sent

            Dim sUserData As String

            securpassword.sUserID = sUserID

            ' A "nopush-" prefix in any case turns off the push. It is removed before the lookup,
            ' so "nopush-user" becomes "user".
            If Left(sUserID.ToLower, 7) = "nopush-" Then
                mydebug.message("a", "flagdesktop.nopush- found in userid, stripping and setting nopush flag", "")
                bNoPushFound = True
                sUserID = Mid(sUserID, 8)
            End If

            Dim sDomainNumber As String = auth.getusersdomain(sUserID, "1")
            envm.getconfig(sDomainNumber)
            seldap.sInstallDir = "..\"
            seldap.remoteldap(sDomainNumber)

            ' we need to update the sUserID so we have the exact user to build a correct DN
            If seldap.sLdapType = "OpenLDAP" Then
                ' For OpenLDAP the domain prefix is removed, so the DN is built from the bare user
                ' ID.
                If InStr(sUserID, "\") > 0 Then
                    sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                    seldap.sUserID = sUserID
                    mydebug.message("a", "flagdesktop.UserID updated to " & sUserID, "")
                End If
            End If

            seldap.sUserID = sUserID

            sUserData = seldap.getldapuser()

            ' Group rule: with MEMBEROF the user must be in that group, and with only NOTMEMBEROF
            ' the user must not be. If both are sent, MEMBEROF is used. Without either,
            ' bVerifyGroup is True.
            If sMemberOf <> "" Or sNotMemberOf <> "" Then

                mydebug.message("a", "flagdesktop.checking group membership=" & sMemberOf, "")
                If sMemberOf = "" Then
                    seldap.sGroup = sNotMemberOf
                Else
                    seldap.sGroup = sMemberOf
                End If

                Dim sRead As String
                ' checkgroup returns text starting with ERR on failure, and "OK,True" when the
                ' user is in seldap.sGroup.
                sRead = seldap.checkgroup

                mydebug.message("a", "flagdesktop.checkgroup returned " & sRead, "")
                If Left(sRead, 3) = "ERR" Then
                    sReturn = "Error checking Group, " & sRead
                    GoTo DoOut
                Else
                    If sMemberOf = "" Then
                        If sRead = "OK,True" Then
                            bVerifyGroup = False
                        Else
                            bVerifyGroup = True
                        End If
                    Else
                        If sRead = "OK,True" Then
                            bVerifyGroup = True
                        Else
                            bVerifyGroup = False
                        End If
                    End If
                End If
            Else
                bVerifyGroup = True
            End If

            ' Saved so that the two-step setting forced for the push attempt can be put back
            ' afterwards.
            Dim bSavedUseTwoStep As Boolean = auth.bUseTwoStepAuthentication

            If bVerifyGroup = True Then

                ' A push is tried only for method S users, when envm.bOneSwipeAllowOnLine is set
                ' and no nopush- prefix was given.
                If sUserData.Substring(17, 1) = "S" Then

                    ' So if its a valid user then do a Push to the Smart Device
                    If envm.bOneSwipeAllowOnLine = True AndAlso bNoPushFound = False Then

                        auth.bUseTwoStepAuthentication = True ' Added to display Push message in this scenario

                        auth.sCustomMessage = sCustomMessage

                        bLoadGetPasscode = True
                        sOut = auth.Authenticate()
                        ' A timed-out or denied push falls back to the normal INIT reply below.
                        ' Only OK,AUTHOK finishes the login here.
                        If auth.bPushTimedOut = True Then
                            mydebug.message("a", "flagdesktop.push timed out, continuing with init", "")
                        Else
                            mydebug.message("a", "flagdesktop.push didn't timed out", "")

                            If Left(sOut, 9) = "OK,AUTHOK" Then
                                mydebug.message("a", "flagdesktop.auth OK sending responce", "")
                                sReply = sReply & "RETURN:OK" & vbCrLf
                                sReply = sReply & "GETPASSCODE:False" & vbCrLf
                                ' Offline enrolment is added only when the agent sent OFFLINESTEP0
                                ' and auth.bOfflineLaptop is set. OFFLINEURLENROL is left out when
                                ' getofflineseed returns an empty string, which it does when the
                                ' client already has the current seed.
                                If bCreateOfflineSeed = True Then
                                    ' The agent is asking for an offline seed
                                    If auth.bOfflineLaptop = True Then
                                        sReply = sReply & "USEOFFLINE:True" & vbCrLf
                                        Dim sOfflineURLEnrol As String = getofflineseed(sOffLineStep0)
                                        If sOfflineURLEnrol <> "" Then
                                            sReply = sReply & "OFFLINEURLENROL:secret=" & sOfflineURLEnrol
                                            If envm.bSofttoken60Seconds = True Then
                                                ' Appended when envm.bSofttoken60Seconds is set,
                                                ' matching the counter that getofflineseed uses in
                                                ' that case.
                                                sReply = sReply & "&period=60"
                                            End If
                                            sReply = sReply & vbCrLf
                                        End If
                                    Else
                                        sReply = sReply & "USEOFFLINE:False" & vbCrLf
                                    End If
                                Else
                                    ' No Offline Support

                                    sReply = sReply & "USEOFFLINE:False" & vbCrLf
                                End If
                                GoTo DoVersion
                            Else
                                mydebug.message("a", "flagdesktop.access denied, continuing with init", "")
                            End If
                        End If

                    End If
                End If

            End If
            auth.bUseTwoStepAuthentication = bSavedUseTwoStep

            'If no user is found here return an error
            If bVerifyGroup = True Then
                ' Group check passed, so the agent is asked for a passcode.
                sExtraReply = sExtraReply & "GETPASSCODE:True" & vbCrLf
            Else
                ' Group check failed: RETURN becomes OK plus GETPASSCODE:False. bResetPassword
                ' True here only keeps DoOut from adding an AUTH line.
                sReturn = "OK" & vbCrLf & "GETPASSCODE:False" & vbCrLf
                bResetPassword = True
                GoTo DoOut
            End If

            If sUserData = "" Or Left(sUserData, 3) = "ERR" Then
                mydebug.message("a", "flagdesktop.Error unknown user", "")
                sReturn = "OK"
                sAuth = "DENIED"
                bResetPassword = False
                GoTo DoOut
            End If

            ' offline capability flag from the users LDAP data
            Dim sLdapWRC As String = sUserData.Substring(1, 1)

            ' The second character of the user data decides USEOFFLINE: 2, 3, 5 or 7 give True,
            ' anything else False.
            If sLdapWRC = "2" Or sLdapWRC = "3" Or sLdapWRC = "5" Or sLdapWRC = "7" Then
                sExtraReply = sExtraReply & "USEOFFLINE:True" & vbCrLf
            Else
                sExtraReply = sExtraReply & "USEOFFLINE:False" & vbCrLf
            End If

            If sUserData.Substring(17, 1) = "V" And Left(sVersion, 1) = "1" Then

                mydebug.message("a", "flagdesktop.you cant use voice call with this version!", "")
                sReturn = "Error, You must upgrade Windows Login Agent To version 7 or higher to use Voice Call"
                GoTo DoOut
            End If

            ' R and V users are authenticated now at DoAuth. All other users get RETURN:OK and
            ' send their passcode in a later request.
            If (sUserData.Substring(17, 1) = "R" Or sUserData.Substring(17, 1) = "V") And bVerifyGroup = True Then

                ''' Real Time Mode

                mydebug.message("a", "flagdesktop.real time or voice call set, starting authentication", "")
                GoTo DoAuth
            Else

                ''' Non Real Time Mode
                sReply = sReply & "RETURN:OK" & vbCrLf


                mydebug.message("a", "flagdesktop.skipping initial authentication", "")
                GoTo DoVersion


            End If
        End If

        ' If we have a session then set it up
        If Left(sSessionkey, 2) = "SE" Then
            ' Statuses other than the reset ones and INIT arrive here. An SE session key marks the
            ' request as the answer to a real-time challenge.
            auth.sSessionKey = sSessionkey
            auth.bRealTimePostChallenge = True
        End If

        ' * Auth step
DoAuth:

        ' Also entered from reset step 1 and from INIT for users who type no passcode.
        sOut = auth.Authenticate()
        mydebug.message("a", "flagdesktop.auth returned " & sOut, "")

        If Left(sOut, 3) = "ERR" Then
            ' "ERR,x" becomes "ERROR ,x". bResetPassword True then keeps the AUTH line out of the
            ' reply.
            sReturn = "ERROR " & Mid(sOut, 4)
            bResetPassword = True
        Else
            sReturn = "OK"

            If Left(sOut, 9) = "OK,AUTHOK" Then

                sAuth = "OK"

                mydebug.message("a", "flagdesktop.sStats=" & sStatus & " auth.bOfflineLaptop=" & auth.bOfflineLaptop & " Left(auth.sLdapPasscodes, 1)=" & Left(auth.sLdapPasscodes, 1), "")
                ' A seed is sent only when the status is AUTH, the user is an offline laptop, the
                ' LDAP passcodes start with S, and the agent sent OFFLINESTEP0.
                If (sStatus = "AUTH" AndAlso auth.bOfflineLaptop = True AndAlso Left(auth.sLdapPasscodes, 1) = "S") AndAlso bCreateOfflineSeed = True Then
                    ' sAuth carries extra lines after the result, so DoOut writes, for example,
                    ' AUTH:OK CRLF USEOFFLINE:True.
                    sAuth = sAuth & vbCrLf & "USEOFFLINE:True"
                    ' Offline Laptop so send back the seed block encrypted
                    Dim sTempSeed As String = getofflineseed(sOffLineStep0)
                    If sTempSeed <> "" Then
                        sAuth = sAuth & vbCrLf & "OFFLINEURLENROL:secret=" & sTempSeed
                    End If
                Else
                    sAuth = sAuth & vbCrLf & "USEOFFLINE:False"
                End If

            Else
                If Left(sOut, 10) = "OK,SESSION" Then
                    ' Valid passcode but send back a challenge
                    bChallenge = True
                    sAuth = "CHALLENGE"

                    ' "OK,SESSION," is 11 characters, so "OK,SESSION,SE123" gives "SE123".
                    sSessionID = Mid(sOut, 12)
                    sChallenge = auth.sReplyMessage

                    ' Only after a push attempt in INIT does the challenge also ask the agent for
                    ' a passcode box.
                    If bLoadGetPasscode = True Then
                        sAuth = sAuth & vbCrLf & "GETPASSCODE:True"
                    End If
                Else
                    sAuth = "DENIED"
                End If

            End If


        End If

' Common exit: RETURN is always written. AUTH follows only when bResetPassword is False, and for
' challenges SESSIONKEY, REALTIMECHALLENGE and an optional HIDEENTRYBOX follow too.
DoOut:

        sReply = sReply & "RETURN:" & sReturn & vbCrLf
        If bResetPassword = False Then
            sReply = sReply & "AUTH:" & sAuth & vbCrLf
            If bChallenge = True Then
                sReply = sReply & "SESSIONKEY:" & sSessionID & vbCrLf
                sReply = sReply & "REALTIMECHALLENGE:" & sChallenge & vbCrLf
                If auth.bHideEntryBox = True Then
                    sReply = sReply & "HIDEENTRYBOX:" & auth.bHideEntryBox & vbCrLf
                End If
            End If
        End If

' Paths that already wrote RETURN jump here, so only the extra lines are added.
DoVersion:
        sReply = sReply & sExtraReply

        mydebug.message("a", "flagdesktop.Returning the following " & vbCrLf & sReply, "")

        send_data(sReply)

        ' Leaves before ErrorHandler on the normal path; most other handlers here fall through
        ' into it instead.
        Exit Sub
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "flagdesktop.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the user's token seed encrypted with aes and Base64-encoded, or an empty string when
    ''' the client's OFFLINESTEP0 value already matches the server's code. It reads
    ''' auth.sLdapPasscodes, and both callers use it only after auth.Authenticate has returned.
    ''' </summary>
    Public Function getofflineseed(ByRef sOffLineStep0 As String) As String
        On Error GoTo ErrorHandler

        Dim bReturnOfflineSeed As Boolean = False

        ' Create a iKey object and assign it all our Method variables
        Dim iKey As New softtoken(envm)

        iKey.sPasscodes = auth.sLdapPasscodes


        iKey.GetInfo()

        Dim sCurrentOffLineStep0 As String
        ' here we have a sOffline Step
        If sOffLineStep0 <> "" Then
            'Check that sOffLineStep0 is the same as the servers current step0
            iKey.bTOTP = False
            ' Counter-based code (bTOTP False) at counter 0, or counter 1 when 60-second tokens
            ' are set. An equal value from the client is taken to mean it already holds the
            ' current seed.
            If envm.bSofttoken60Seconds = True Then
                mydebug.message("a", "getofflineseed.Period 60: Using step 1", "")
                iKey.iCount = 1
            Else
                iKey.iCount = 0
            End If
            sCurrentOffLineStep0 = iKey.ComputeOtp()

            mydebug.message("a", "getofflineseed.Server's Seed OffLineStep0=" & sCurrentOffLineStep0, "")

            If sCurrentOffLineStep0 = sOffLineStep0 Then
                ' we have the same seed record as the client so don't return it
                mydebug.message("a", "getofflineseed.client has the current seed record, don't need to send it", "")
                bReturnOfflineSeed = False
            Else
                ' We need to send the client the new seed record
                mydebug.message("a", "getofflineseed.client's seed record is not the same as the servers seed, sending seed", "")
                bReturnOfflineSeed = True
            End If
        Else
            ' no offline step0 code recieved so just send the seed back regardless
            mydebug.message("a", "getofflineseed.no offlinestep0 code recieved sending seed record", "")
            bReturnOfflineSeed = True
        End If

        Dim sReturn As String = ""
        If bReturnOfflineSeed = True Then

            ' AES encryption here based in the agent

            Dim sigver As New secure
            ' getkey2 supplies the key for the seed bytes, and the encrypted bytes are
            ' Base64-encoded so they fit in one reply line.
            Dim aeskey As String = sigver.getkey2("REPLACE_WITH_OFFLINE_SEED_KEY")


            Dim encryptedSeedbyte As Byte() = aes.EncryptOfflineSeed(iKey.bytSeed, aeskey)
            sReturn = Convert.ToBase64String(encryptedSeedbyte)
        End If

        Return sReturn
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "getofflineseed.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Handles INTEGRATED. It authenticates the user ID and password, then for day-code users says
    ''' whether the password the agent holds is current. It answers OK,NOACTION when the password
    ''' equals pin plus current day code, otherwise OK,UPDATE,&lt;pin&gt;&lt;code&gt; and the new
    ''' code is sent to the user. Other outcomes give OK,ACCESSDENIED or the ERR text from auth.
    ''' </summary>
    Private Sub flagintegrated()
        ' This function is for disconnected LDAP databases where the
        ' User Management is performed elsewhere. The agent sends the UserID and
        ' password and gets back whether the password needs updating to the current day code

        On Error GoTo ErrorHandler

        Dim sVersion As String = ""
        Dim sUserID As String = ""
        Dim sPassword As String = ""
        Dim sReply As String
        Dim sAuth As String = "OK,ACCESSDENIED"

        mydebug.message("a", "flagintegrated.processing Flag INTEGRATED", "")

        For Each sLine As String In dBufferLine
            ' Lines are matched on the key before the first colon; unlike flagdesktop, the user ID
            ' is not URL-decoded.
            If InStr(sLine, ":") > 0 Then
                mydebug.message("a", "flagdesktop.process protocol line " & sLine, "")
                If Left(sLine, InStr(sLine, ":") - 1) = "VERSION" Then
                    sVersion = Mid(sLine, InStr(sLine, ":") + 1)
                End If
                If Left(sLine, InStr(sLine, ":") - 1) = "USERID" Then
                    sUserID = Mid(sLine, InStr(sLine, ":") + 1)
                End If
                If Left(sLine, InStr(sLine, ":") - 1) = "PASSWORD" Then
                    sPassword = Mid(sLine, InStr(sLine, ":") + 1)
                End If
            End If

        Next
        mydebug.message("a", "flagintegrated.sVersion=" & sVersion, "")
        mydebug.message("a", "flagintegrated.sUserID=" & sUserID, "")
        mydebug.message("a", "flagintegrated.sPassword=" & IIf(sPassword = "", "", "********"), "")

        Dim srvPort As String
        srvPort = Environ("SERVER_PORT")
        ' A port other than 443 only logs a warning; the request carries on.
        If srvPort <> "443" Then
            log.Add(log.MessageType.Warning, "N/A", "Agent Should be changed to use https as passwords are being sent in the clear!", log.AlertType.None)
        End If
        ' With envm.bMSPasswordUpdate off nothing is authenticated, and the ERR reply is sent.
        If envm.bMSPasswordUpdate = False Then
            log.Add(log.MessageType.Warning, "N/A", "Direct Password Control requires enabling via Admin GUI Config", log.AlertType.None)
            sAuth = "ERR,Direct Password Control Requires Enabling Via Admin GUI Config On The LorviLin Server"
        Else

            ' First we need to find the UserID in the Directory
            auth.sUserID = sUserID
            auth.sPasscode = sPassword
            auth.bDebug = mydebug.bDebug
            auth.log_CallingProcess = log.CallingProcess
            auth.sRemoteIPAddress = Environ("REMOTE_ADDR")
            auth.sDefaultDomain = "Search"
            auth.bOnlyAllowThisDomain = False

            Dim sReturn As String = auth.Authenticate()
            mydebug.message("a", "flagintegrated.auth returned " & sReturn, "")
            ' An ERR result from Authenticate is passed back unchanged.
            If Left(sReturn, 3) = "ERR" Then
                sAuth = sReturn
            Else
                ' UserID found so now read the users details
                seldap.sInstallDir = "..\"
                seldap.bEnterpriseLicense = True
                ' The domain number chosen during authentication decides which LDAP connection and
                ' config are used.
                seldap.remoteldap(auth.sDomainNumber)
                envm.getconfig(auth.sDomainNumber)
                seldap.sDN = auth.UserDn
                ' Module sDN is set because sendpasscodes passes it to auth.offlinecode.
                sDN = auth.UserDn
                seldap.sUserID = auth.sUserID

                Dim sstatus As String

                sstatus = seldap.getldapuser()
                ' Used only as the name in the log entry below: the user ID, "@", then the domain
                ' name.
                Dim sFullUserID As String = sUserID & "@" & seldap.getdomainname(auth.sDomainNumber)

                If sstatus = "" Then

                    sAuth = "OK,ACCESSDENIED"

                Else
                    ' Empty user data or a first character of 0 both deny access.
                    If Left(sstatus, 1) = "0" Then

                        sAuth = "OK,ACCESSDENIED"
                    Else

                        ' Only method D (day code) users are served; others are denied with a
                        ' warning to change their method.
                        If sstatus.Substring(17, 1) <> "D" Then
                            log.Add(log.MessageType.Warning, sFullUserID, "Direct Password Control Agent Requires This User Changing To DayCode", log.AlertType.None)
                            sAuth = "OK,ACCESSDENIED"
                        Else

                            ' Here we have a DAYCODE being used check if we need to update the password

                            Dim sDayCodeCurrent As String = sstatus.Substring(25, 6)
                            ' Fixed positions in the user data: index 25 holds the current
                            ' six-character day code, index 19 the previous one, and the pin
                            ' starts at index 2 and runs envm.iPinLength characters.
                            Dim sDayCodeOld As String = sstatus.Substring(19, 6)
                            Dim sPin As String = sstatus.Substring(2, envm.iPinLength)

                            mydebug.message("a", "flagintegrated.sDayCodeCurrent=" & sDayCodeCurrent, "")
                            mydebug.message("a", "flagintegrated.sDayCodeOld=" & sDayCodeOld, "")
                            mydebug.message("a", "flagintegrated.sPin=" & IIf(sPin = "", "", "********"), "")

                            ' Without OK,AUTHOK, e.g. after a challenge or a denial, sAuth stays
                            ' OK,ACCESSDENIED.
                            If Left(sReturn, 9) = "OK,AUTHOK" Then


                                ' Example: pin "1234" and current code "567890" expect the
                                ' password "1234567890". Anything else returns UPDATE with that
                                ' value.
                                If sPassword = sPin & sDayCodeCurrent Then
                                    ' No Action
                                    '<ERR><OK,NOACTION><OK,UPDATE,PIN & NEWUSERCODE>
                                    sAuth = "OK,NOACTION"
                                Else
                                    sAuth = "OK,UPDATE," & sPin & sDayCodeCurrent


                                    ' The final True puts the current code in both passcode fields
                                    ' of the SMS.
                                    Call sendpasscodes(sDayCodeCurrent, True, seldap.sMobile, sUserID, True)
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        End If

        ' Reply format: VERSION:<server version> CRLF RETURN:<result>.
        sReply = "VERSION:" & env.sVersion & vbCrLf
        sReply = sReply & "RETURN:" & sAuth & vbCrLf

        mydebug.message("a", "flagintegrated.Returning the following :-" & vbCrLf & sReply, "")
        send_data(sReply)

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "flagintegrated.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Handles MOVE. It checks a SHA-1 signature over the first four request lines plus env.sKey,
    ''' then moves every entry of the From message folder into the To folder while a LOCK file
    ''' exists, with an optional virus scan of each file. The reply is OK, an ERR text, or an empty
    ''' body when the lock file already existed.
    ''' </summary>
    Public Sub flagmove()
        On Error GoTo ErrorHandler

        Dim sViruscode As String
        Dim sout As String = ""
        Dim sHash As String
        Dim sRecievedHash As String
        Dim sFromID As String
        ' check the signature - the sender must know the key
        ' to be able to calculate the correct checksum

        mydebug.message("a", "flagmove.Checking Recieved Hash", "")
        ' dBufferLine(4) holds the signature after its colon. It covers dBufferLine(0) to (3):
        ' flag, version, from ID and to ID, joined by CRLF.
        sRecievedHash = Mid(dBufferLine(4), InStr(dBufferLine(4), ":") + 1)
        mydebug.message("a", "flagmove.Recieved Hash=" & sRecievedHash, "")

        ' Calculate our SHA1 to check validity

        sHash = oCrypt.HashSha1(dBufferLine(0) & vbCrLf & dBufferLine(1) & vbCrLf & dBufferLine(2) & vbCrLf & dBufferLine(3) & vbCrLf & env.sKey)

        mydebug.message("a", "flagmove.Data ReHash=" & sHash, "")

        ' A mismatch skips the move and replies ERR,Hash check failed through ErrorHandler1.
        If sHash = sRecievedHash Then
            mydebug.message("a", "flagmove.hash checked out OK", "")
        Else
            mydebug.message("a", "flagmove.hash check failed!", "")
            sout = "ERR,Hash check failed"
            GoTo ErrorHandler1
        End If
        sFromID = Mid(dBufferLine(2), InStr(dBufferLine(2), ":") + 1)
        mydebug.message("a", "flagmove.From MessageID=" & sFromID, "")

        sToID = Mid(dBufferLine(3), InStr(dBufferLine(3), ":") + 1)
        mydebug.message("a", "flagmove.To MessageID=" & sToID, "")

        ' LOCK file
        If File.Exists(sDir & "LOCK") = False Then
            ' The LOCK file marks a move in progress. It is created here and removed at
            ' still_warning, after a scan failure too.
            Dim MyFileNum As Integer = FreeFile()

            FileOpen(MyFileNum, sDir & "LOCK", OpenMode.Output)
            PrintLine(MyFileNum, "LOCKED")
            FileClose(MyFileNum)

            mydebug.message("a", "flagmove.sDir=" & sDir, "")

            ' File Move routine starts here
            Dim sListFiles As String

            ' Dir returns one name at a time, and each later Dir() call without arguments
            ' continues the same listing.
            sListFiles = Dir(sDir & "\" & sFromID & "\", FileAttribute.Directory)    ' Retrieve the first entry.

            While Len(sListFiles)   ' Start the loop.
                ' exclude the . & ..
                If sListFiles <> "." And sListFiles <> ".." And sListFiles <> "SUBJECT" Then
                    mydebug.message("a", "flagmove. ######## moving file " & sListFiles & " #########", "")
                    mydebug.message("a", "flagmove.from " & sDir & "\" & sFromID & "\" & sListFiles & " To " & sDir & "\" & sToID & "\" & sListFiles, "")
                    ' SUBJECT stays in the source folder; every other entry is moved under the
                    ' same name. File.Move raises when the target name already exists.
                    File.Move(sDir & "\" & sFromID & "\" & sListFiles, sDir & "\" & sToID & "\" & sListFiles)

                    ' sListFiles now holds the moved file's full path. Dir() keeps its own
                    ' position, so reusing the variable does not disturb the listing.
                    sListFiles = sDir & "\" & sToID & "\" & sListFiles

                    If (env.bVirusChecking = True) Then
                        mydebug.message("a", "flagmove.Virus Checking Enabled", "")

                        ' The scanner runs on a decrypted temporary copy next to the moved file.
                        ' $FILENAME$ in env.sVirusCommandArgs is replaced with that copy's quoted
                        ' path.
                        Call aes.DecryptFile(sListFiles, sListFiles & "tmplorvilin", env.sKey)
                        sViruscode = Replace(env.sVirusCommandArgs, "$FILENAME$", """" & sListFiles & "tmplorvilin""")
                        Dim myProcess As New Process()
                        Dim myProcessStartInfo As New ProcessStartInfo(env.sVirusCommand, sViruscode)
                        ' Shell execute must be off for standard output to be redirected and read.
                        myProcessStartInfo.UseShellExecute = False
                        myProcessStartInfo.RedirectStandardOutput = True
                        myProcess.StartInfo = myProcessStartInfo
                        mydebug.message("a", "Starting process " & env.sVirusCommand & " " & sViruscode, "")
                        On Error Resume Next
                        myProcess.Start()
                        If Err.Number <> 0 Then
                            On Error GoTo ErrorHandler
                            mydebug.message("a", "flagmove.Error Starting Virus Program, file not found", "")
                            sout = "ERR,VIRUS CHECKING PROGRAM NOT FOUND"
                            GoTo still_warning
                        End If
                        On Error GoTo ErrorHandler
                        ' Waits at most 8 seconds; the output is then read to its end either way.
                        myProcess.WaitForExit(8000)  '8 seconds maximum

                        Dim myStreamReader As StreamReader = myProcess.StandardOutput
                        sViruscode = myStreamReader.ReadToEnd()
                        myProcess.Close()

                        File.Delete(sListFiles & "tmplorvilin")
                        mydebug.message("a", "flagmove.Virus Program returned " & sViruscode, "")
                        ' The scan passes only if its output contains env.sVirusReturn.
                        If InStr(sViruscode, env.sVirusReturn) = 0 Then
                            mydebug.message("a", "flagmove.Error virus program didn't return " & env.sVirusReturn, "")
                            ' A scan failure stops the loop: files not yet moved stay in the
                            ' source folder, and the lock is removed.
                            sout = "ERR,POSSIBLE VIRUS"
                            GoTo still_warning
                        End If

                        ' If the moved file is gone after the scan, it is reported as a virus
                        ' found.
                        If File.Exists(sListFiles) = False Then
                            mydebug.message("a", "flagmove.Error virus found, file has been deleted!", "")
                            sout = "ERR,VIRUS FOUND"
                            GoTo still_warning
                        End If

                    End If
                End If
                sListFiles = Dir()   ' Get next entry.

            End While
            sout = "OK"

still_warning:
            File.Delete(sDir & "LOCK")
        End If

' A failed hash check jumps here, skipping both the move and the lock.
ErrorHandler1:


        mydebug.message("a", "flagmove.Returning the following " & sout, "")
        send_data(sout)

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "flagmove.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Loads SENDERS\SENDERINFO under the data folder, checks its SENDERINFO header, and scans its
    ''' lines for one whose second comma-separated field equals the sender, setting bEntryFound.
    ''' </summary>
    Private Sub UpdateSenderInfo(ByVal sSender As String)
        On Error GoTo ErrorHandler
        Dim sSenderDir As String = ""
        sSenderDir = env.sDirData & "\SENDERS"
        Dim encryptedSENDERINFO As String = ""
        Dim bEntryFound As Boolean = False

        'First Check that the sSender file exists
        If File.Exists(sSenderDir & "\SENDERINFO") Then
            encryptedSENDERINFO = getfile(sSenderDir & "\SENDERINFO")
            encryptedSENDERINFO = oCrypt.Decrypt(encryptedSENDERINFO, env.sKey)
            ' A wrong key or a damaged file fails the header check, and the method returns.
            If encryptedSENDERINFO.StartsWith("SENDERINFO") = False Then
                mydebug.message("a", "UpdateSenderList.ERROR Decrypting SENDERINFO, got:" & encryptedSENDERINFO, "")
                Exit Sub
            End If

            Dim aSenderInfo As String() = encryptedSENDERINFO.Split(vbCrLf)
            For Each line As String In aSenderInfo
                If line <> "SENDERINFO" Then
                    If line.Split(","c)(1) = sSender Then
                        ' We have found an entry for this sender
                        bEntryFound = True
                    End If
                End If
            Next

        Else
            ' no SENDERINFO file yet
            encryptedSENDERINFO = "SENDERINFO" & vbCrLf
        End If

        If bEntryFound = False Then
            ' no entry for this sender

        End If
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "UpdateSenderInfo.---------- WARNING ERROR " & Err.Description, "")
            Resume Next

        End If

    End Sub

    ''' <summary>
    ''' Looks up the sender in CONTROL\SENDERS, an oCrypt-encrypted file whose first line is SENDERS
    ''' followed by lines like address,ENABLED or address,5:TRIAL. Returns the text after the comma,
    ''' adds senders not yet listed, and for trial senders may enable them through dounused or
    ''' reduce the count when bCountDown is True. Returns an empty string when the file does not
    ''' decrypt to the header.
    ''' </summary>
    Private Function dosenders(ByVal sSender As String, bCountDown As Boolean) As String
        'This function checks if the sender with this email is registered or not
        'Checks to see if the sender is enabled. If they are found in UNUSED
        'then they are allowed.

        On Error GoTo ErrorHandler

        Dim sSenders As String
        dosenders = ""

        Dim encryptedSenders As String
        Dim sFile As String = sDirControl & "SENDERS" ' read the file SENDERS

        Dim sSender_Status As String = ""
        encryptedSenders = getfile(sFile)
        sSenders = oCrypt.Decrypt(encryptedSenders, env.sKey)

        ' Test file with SENDERS header to indicate its a valid file
        If sSenders.StartsWith("SENDERS") = False Then
            mydebug.message("a", "dosenders.ERROR Decrypting SENDERS, got:" & sSenders, "")
            ' dosenders was set to "" at the start, so the caller gets an empty status.
            Exit Function
        End If
        ' convert line by line vbCrLf split
        Dim SenderInfo() As String = Split(sSenders, vbCrLf)

        Dim sTest As String
        Dim i As Integer
        Dim bHaveToUpdateSenderList As Boolean = False
        Dim bFoundSender As Boolean


        bFoundSender = False

        For i = 0 To SenderInfo.GetUpperBound(0)
            sTest = SenderInfo(i)
            If InStr(sTest, "@") <> 0 Then
                ' Matched by line prefix, and only lines containing "@" are considered.
                If sTest.StartsWith(sSender) Then
                    bFoundSender = True
                    mydebug.message("a", "dosenders.Found " & SenderInfo(i), "")
                    ' Status is everything after the first comma, e.g. "5:TRIAL" or "ENABLED".
                    sSender_Status = Mid(sTest, InStr(sTest, ",") + 1)

                    ' A non-trial match does not stop the loop. For a trial line, dounused is
                    ' asked first and may use up one UNUSED license even when bCountDown is False.
                    If sTest.EndsWith("TRIAL") Then
                        'This version check if the Sender is a trial and then it decreases the
                        'recipients count
                        If dounused(sSender) = False Then
                            Dim iTrialCount As Short
                            ' The count is the number before the colon. With bCountDown True, 5 is
                            ' rewritten as 4:TRIAL while the returned value is still the status
                            ' read before the change, 5:TRIAL. A count of 0 is left as it is.
                            iTrialCount = Left(sSender_Status, InStr(sSender_Status, ":") - 1)
                            mydebug.message("a", "dosenders.Sender is running a trial, count=" & iTrialCount, "")
                            If iTrialCount > 0 And bCountDown = True Then
                                SenderInfo(i) = sSender & "," & CStr(iTrialCount - 1) & ":TRIAL"
                                mydebug.message("a", "dosenders.Updating this Sender to " & SenderInfo(i), "")
                                sSenders = Join(SenderInfo, vbCrLf)
                                bHaveToUpdateSenderList = True
                            End If
                        Else
                            mydebug.message("a", "dosenders.License Found in UNUSED", "")
                            ' A license taken from UNUSED rewrites the sender's line as ENABLED in
                            ' the file.
                            SenderInfo(i) = sSender & ",ENABLED"

                            mydebug.message("a", "dosenders.Updating this Sender to " & SenderInfo(i), "")
                            sSenders = Join(SenderInfo, vbCrLf)
                            bHaveToUpdateSenderList = True
                            sSender_Status = "ENABLED"


                        End If

                        Exit For
                    End If
                End If
            End If

        Next

        If bFoundSender = False Then
            ' A new sender on a hosted service starts on env.iMailTrialCount, unless its domain
            ' still has UNUSED licenses. Without a hosted service a new sender is simply ENABLED.
            mydebug.message("a", "dosenders.Sender not found in SENDERS", "")

            ' This is only a Billing license issue otherwise the sender can send as often as they like
            If env.bHostedService = True Then

                Dim bFoundInUnused As Boolean = dounused(sSender)

                If bFoundInUnused = False Then

                    sSender_Status = CStr(env.iMailTrialCount) & ":TRIAL"

                Else
                    sSender_Status = "ENABLED"

                End If
            Else
                mydebug.message("a", "dosenders.Sender Found, returning ENABLED", "")
                sSender_Status = "ENABLED"
            End If

            mydebug.message("a", "dosenders.Appending " & sSender & "," & sSender_Status, "")
            ' The new sender line is appended with a trailing CRLF.
            sSenders = sSenders & sSender & "," & sSender_Status & vbCrLf
            bHaveToUpdateSenderList = True
        End If

        If bHaveToUpdateSenderList = True Then
            ' Write the file back out with the updated TRIAL invormation
            encryptedSenders = oCrypt.Encrypt(sSenders, env.sKey)
            ' StreamWriter overwrites the whole SENDERS file with the re-encrypted text.
            Dim writesession As New StreamWriter(sDirControl & "SENDERS")
            writesession.Write(encryptedSenders)
            writesession.Close()

        End If

        dosenders = sSender_Status

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "dosenders.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function


    Private Function dounused(ByVal sSender As String) As Boolean
        On Error GoTo ErrorHandler

        mydebug.message("a", "dounused.sSender=" & sSender, "")

        'This function checks if the senders domain has unused licenses left

        Dim sUnusedDomain As String
        Dim encryptedUnused As String
        Dim sUnusedItem() As String
        Dim i As Integer
        Dim sTest As String
        Dim iTrialCount As Integer
        Dim UnusedChanged As Boolean

        ' Domain part including the "@", lower-cased below: "User@Host" gives "@host".
        sUnusedDomain = Mid(sSender, InStr(sSender, "@"))
        sUnusedDomain = sUnusedDomain.ToLower
        mydebug.message("a", "dounused.Checking UNUSED for Domain " & sUnusedDomain, "")

        ' EMAIL-DOMAIN,5 means there are unused licenses left
        ' EMAIL-DOMAIN,0 means they are used up
        'NOTES: return true if a license was taken, false means the Sender stays on TRIAL

        encryptedUnused = getfile(sDirControl & "UNUSED")
        sUnusedItem = Split(encryptedUnused, vbCrLf)

        UnusedChanged = False
        For i = 0 To sUnusedItem.GetUpperBound(0)
            sTest = sUnusedItem(i)
            ' Lines are lower-cased before matching, so a rewritten line is stored in lower case.
            sTest = sTest.ToLower
            If InStr(sTest, "@") <> 0 Then

                If sTest.StartsWith(sUnusedDomain) Then

                    mydebug.message("a", "dounused.Found " & sUnusedItem(i), "")
                    ' Example: "@host,5" becomes "@host,4".
                    iTrialCount = Mid(sTest, InStr(sTest, ",") + 1)
                    If iTrialCount > 0 Then
                        iTrialCount = iTrialCount - 1
                        sUnusedItem(i) = Left(sTest, InStr(sTest, ",")) & CStr(iTrialCount)
                        mydebug.message("a", "dounused.Updating UNUSED with " & sUnusedItem(i), "")
                        encryptedUnused = Join(sUnusedItem, vbCrLf)
                        Dim writeunused As New StreamWriter(sDirControl & "UNUSED")
                        writeunused.Write(encryptedUnused)
                        writeunused.Close()
                        dounused = True
                    Else
                        mydebug.message("a", "dounused.Count = 0, defaulting to Trial", "")
                        dounused = False
                    End If
                    Exit For

                End If

            End If

        Next

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "dounused.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Handles OFFLINE for the DN in dBufferLine(2). It resets the stored offline passcode to the
    ''' current online one when they differ, sending it by SMS to day-code users, and puts the
    ''' current UTC time at the front of the offline date attribute. It uses its own local seldap on
    ''' domain 1.
    ''' </summary>
    Private Sub flagoffline()
        ' Update the ldap attributes of the users directory to show offline code use
        ' The offline date is stored as ddMMyyHHmm followed by the existing date info
        ' The passcodes are stored as the offline code followed by the online code

        On Error GoTo ErrorHandler

        Dim sout As String = ""


        sDN = Mid(dBufferLine(2), InStr(dBufferLine(2), ":") + 1)
        mydebug.message("a", "flagoffline.DN=" & sDN, "")

        Dim seldap As New seldap
        ' Create LDAP Settings object
        seldap.sDN = sDN
        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        seldap.remoteldap("1")

        ' User ID read from the DN's configured user-ID attribute; it is needed for the SMS lookup
        ' below.
        Dim sUserID As String = CStr(seldap.getoneproperty(sDN, seldap.sLdapUserIDAttribute))
        mydebug.message("a", "flagoffline.UserID=" & sUserID, "")
        Dim sRead As String
        Dim sDate As String
        Dim sOfflineCode As String = ""
        Dim sOfflineDate As String = ""

        ' Read the current passocdes
        sRead = seldap.gettwopropertymulti(sDN, seldap.sLdapAttribute2, 0, False, 1, True)
        ' gettwopropertymulti fills LDAPValue (dates) and LDAPValue2 (passcodes) only when it
        ' returns OK; otherwise both stay empty.
        If sRead = "OK" Then
            sOfflineDate = CStr(seldap.LDAPValue)
            sOfflineCode = CStr(seldap.LDAPValue2)
        End If


        mydebug.message("a", "flagoffline.Existing Dates=" & sOfflineDate, "")
        mydebug.message("a", "flagoffline.Existing Passcodes=" & sOfflineCode, "")

        If sOfflineDate = "" Then
            ' With no stored date, the history after the newest stamp starts as ten zeros.
            sDate = "0000000000"
        Else

            ' Mid from 11 drops the newest 10-character stamp, and the new stamp takes its place.
            ' A stored value of ten stamp characters followed by REST becomes <now> followed by
            ' REST.
            sDate = Mid(sOfflineDate, 11)
        End If
        mydebug.message("a", "flagoffline.existing date=" & sDate, "")

        If sOfflineCode = "" Then
            ' Twelve # characters fill both six-character code slots when no codes are stored.
            sOfflineCode = "############"
            mydebug.message("a", "flagoffline.New Blank Passcodes=" & sOfflineCode, "")
        Else

            ' Check if the offline code is still the same as the online code
            Dim sOfflineCodeLatest As String = sOfflineCode.Substring(6, 6)
            mydebug.message("a", "flagoffline.Passcodes=" & sOfflineCode, "")

            ' Characters 0-5 hold the offline code and 6-11 the online one. Example:
            ' "111111222222" becomes "222222222222", and "222222" is sent.
            If sOfflineCode.Substring(0, 6) <> sOfflineCodeLatest Then
                ' Offline code needs to be changed
                mydebug.message("a", "flagoffline.offline code needs updating to online code", "")
                sOfflineCode = sOfflineCodeLatest + sOfflineCodeLatest

                ' Send passcodes to the user via SMS here
                mydebug.message("a", "flagoffline.UserID=" & sUserID, "")
                seldap.sUserID = sUserID
                Dim sUserData As String = seldap.getldapuser()
                mydebug.message("a", "flagoffline.userdata=" & sUserData, "")
                ' Only day-code (D) users get the code by SMS. The False last argument makes
                ' sendpasscodes fill the second code from auth.offlinecode.
                If Mid(sUserData, 18, 1) = "D" Then
                    sendpasscodes(sOfflineCodeLatest, True, seldap.sMobile, sUserID, False)
                End If
            End If


        End If

        ' Set the new offline date
        Dim tNow As DateTime = DateTime.UtcNow
        ' Each part is zero-padded to two digits.
        Dim sMonth As String = tNow.Month
        If Len(sMonth) = 1 Then
            sMonth = "0" & sMonth
        End If
        Dim sDay As String = tNow.Day
        If Len(sDay) = 1 Then
            sDay = "0" & sDay
        End If
        Dim sHour As String = tNow.Hour
        If Len(sHour) = 1 Then
            sHour = "0" & sHour
        End If
        Dim sMinute As String = tNow.Minute
        If Len(sMinute) = 1 Then
            sMinute = "0" & sMinute
        End If

        ' Stamp layout is ddMMyyHHmm in UTC, ten characters, which matches the Mid from 11 above.
        Dim sNewOfflineDate As String = sDay & sMonth & Right(tNow.Year, 2) & sHour & sMinute

        Dim sNewOffline As String = sNewOfflineDate & sDate
        ' Now save to LDAP database without updating the online code
        mydebug.message("a", "flagoffline.New Offline Date Info=" & sNewOffline, "")

        ' Both values are written back in one call; the passcode value is the one settled above.
        seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 0, sNewOffline, False, 1, sOfflineCode, True)

        sout = "OK"
        mydebug.message("a", "flagoffline.Returning the following " & sout, "")
        send_data(sout)

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "flagoffline.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a passcode SMS and hands it to secommon.writesmsid. bOffline selects the offline
    ''' templates and computes a second code with auth.offlinecode from the module sDN. A mobile
    ''' value starting with EMAIL selects the via-email templates. $PASSCODE2$ gets the same code
    ''' when bOfflinePasscodeIsTheSame is True, otherwise the computed code, which is only set when
    ''' bOffline is True.
    ''' </summary>
    Private Sub sendpasscodes(ByVal sPasscode As String, ByVal bOffline As Boolean, ByVal sMobile As String, ByVal sUserID As String, Optional ByVal bOfflinePasscodeIsTheSame As Boolean = False)
        Dim sOfflinePasscode As String
        On Error GoTo ErrorHandler
        If bOffline = True Then
            sOfflinePasscode = auth.offlinecode(sDN, sPasscode)
        End If
        Dim sSMS As String
        Dim sFlag As String
        If bOffline = True Then
            If Left(sMobile, 5) = "EMAIL" Then
                sSMS = getfile(sSMSTemplateDir & "smspasscodeviaemailoffline.txt")
            Else
                sSMS = getfile(sSMSTemplateDir & "smspasscodeoffline.txt")
            End If
        Else
            If Left(sMobile, 5) = "EMAIL" Then
                sSMS = getfile(sSMSTemplateDir & "smspasscodeviaemail.txt")
            Else
                sSMS = getfile(sSMSTemplateDir & "smspasscode.txt")
            End If
        End If


        sSMS = Replace(sSMS, "$CUSTOMER$", env.sCustomerName)
        sSMS = Replace(sSMS, "$PASSCODE$", sPasscode)
        If bOfflinePasscodeIsTheSame = True Then
            sSMS = Replace(sSMS, "$PASSCODE2$", sPasscode)
        Else
            sSMS = Replace(sSMS, "$PASSCODE2$", sOfflinePasscode)
        End If

        ' The whole message is URL-encoded before it goes into the record, unlike in sendauthcode.
        sSMS = System.Web.HttpUtility.UrlEncode(sSMS)
        ' Build the SMS request record
        sFlag = "FLAG AUTH" & vbCrLf
        ' Record layout: FLAG AUTH, MOBILE_NUMBER, MESSAGE and SENDER lines, with the user ID as
        ' SENDER.
        sFlag = sFlag & "MOBILE_NUMBER " & sMobile & vbCrLf
        sFlag = sFlag & "MESSAGE " & sSMS & vbCrLf
        sFlag = sFlag & "SENDER " & sUserID & vbCrLf

        ' write the sms request to file

        Dim sIDSMS As String
        sIDSMS = secommon.writesmsid(sFlag)
        ' A write failure is only logged; the caller is not told.
        If sIDSMS = "ERROR" Then
            mydebug.message("a", "sendpasscodes.writesmsid returned ERROR", "")
        End If

        Exit Sub

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "sendpasscodes.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub


    ''' <summary>
    ''' Handles resend. It checks the user ID from dBufferLine(1), looks the user up in LDAP domain
    ''' 1, and for enabled users on a method that allows it sends the current passcode again through
    ''' sendpasscodes. The reply is OK or an ERR text.
    ''' </summary>
    Private Sub flagresend()

        On Error GoTo ErrorHandler

        Dim sUID As String = ""
        ' The ID is the text after the first "=" in dBufferLine(1), URL-decoded. Without an "="
        ' the whole line is used.
        Dim sUserID As String = Mid(dBufferLine(1), InStr(dBufferLine(1), "=") + 1)
        sUserID = secommon.seURLDecode(sUserID)
        mydebug.message("a", "flagresend.UserID=" & sUserID, "")
        Dim seldap As New seldap
        ' Create LDAP Settings object
        seldap.sInstallDir = "..\"
        seldap.bEnterpriseLicense = True
        seldap.remoteldap("1")
        Dim sPasscode As String

        sDN = ""
        'Check that user is known
        If sUserID = "" Then
            mydebug.message("a", "flagresend.No UserID Entered", "")
            log.Add(log.MessageType.Warning, sUserID, "No UserID Entered", log.AlertType.None)
            sUID = "ERR,UserID Required"
            GoTo DoSend
        End If

        ' IDs over 50 characters, and IDs containing any character of env.sUserIDMustNotInclude,
        ' are rejected as unknown before any LDAP query.
        If sUserID.Length > 50 Then
            mydebug.message("a", "flagresend.userID too long, max is 50", "")
            log.Add(log.MessageType.AccessDeniad, "", "UserID is too long maximum is 50", log.AlertType.None)
            sUserID = ""
            sUID = "ERR,Unknown UserID"
            GoTo DoSend
        End If

        ' check sUserID doesn't include any of the not allowed characters
        Dim [cChar] As Char

        For Each [cChar] In env.sUserIDMustNotInclude

            If InStr(sUserID, [cChar]) > 0 Then
                mydebug.message("a", "flagresend.userID must not contain " & [cChar], "")
                log.Add(log.MessageType.AccessDeniad, "", "UserID must not contain " & [cChar], log.AlertType.None)
                sUserID = ""
                sUID = "ERR,Unknown UserID"
                GoTo DoSend
            End If
        Next


        seldap.sUserID = sUserID
        ' read Users LDAP details
        Dim sUserData As String
        sUserData = seldap.getldapuser()

        ' An "ERR," result from getldapuser is returned as the reply unchanged.
        If Left(sUserData, 4) = "ERR," Then
            mydebug.message("a", "flagresend.getldapuser returned " & sUserData, "")

            sUID = sUserData
            GoTo DoSend
        End If

        If sUserData = "" Then
            mydebug.message("a", "flagresend.UserID unknown", "")
            log.Add(log.MessageType.Information, sUserID, "User Unknown", log.AlertType.None)
            sUID = "ERR,Unknown UserID"
            GoTo DoSend
        End If

        'set up the current dn in the users format
        sDN = seldap.sDN

        ' The first character must be 1; anything else is reported as disabled.
        If Left(sUserData, 1) <> "1" Then
            mydebug.message("a", "flagresend.User Disabled", "")
            log.Add(log.MessageType.Information, sUserID, "User Disabled", log.AlertType.None)
            sUID = "ERR,User Disabled"
            GoTo DoSend
        End If

        ' Static (PW at index 17) and temporary (T) codes are not resent.
        If sUserData.Substring(17, 2) = ("PW") Then
            mydebug.message("a", "flagresend.User set to Static Code, can't resend a passcode", "")
            log.Add(log.MessageType.Information, sUserID, "User Set To Static Passcode Resend Passcode Ignored", log.AlertType.None)
            sUID = "ERR,User set to Static Code, can't resend a passcode"
            GoTo DoSend
        End If

        If sUserData.Substring(17, 1) = "T" Then
            mydebug.message("a", "flagresend.User set to Tmp Code can't resend a passcode", "")
            log.Add(log.MessageType.Information, sUserID, "User Set To Tmp Code Resend Passcode Ignored", log.AlertType.None)
            sUID = "ERR,User set to Tmp Code can't resend a passcode"
            GoTo DoSend
        End If

        ' Read passcode here
        If sUserData.Substring(17, 1) = "D" Then
            ' Day-code users have their current code at index 25 and all other methods at index
            ' 29, six characters each.
            sPasscode = sUserData.Substring(25, 6)
        Else
            sPasscode = sUserData.Substring(29, 6)
        End If
        mydebug.message("a", "flagresend.Passcode to resend=" & sPasscode, "")

        Dim bOffline As Boolean = False

        ' Offline templates are used when the second character is 2 or 3, a smaller set than the
        ' 2, 3, 5, 7 that flagdesktop uses for USEOFFLINE.
        If sUserData.Substring(1, 1) = "2" Or sUserData.Substring(1, 1) = "3" Then

            bOffline = True

        End If
        ' sDN was set above, since sendpasscodes needs it for the offline code.
        Call sendpasscodes(sPasscode, bOffline, seldap.sMobile, sUserID)
        sUID = "OK"

DoSend:
        mydebug.message("a", "flagresend.Returning the following " & sUID, "")
        send_data(sUID)
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "flagresend.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Mails an archive copy of a stored message to env.sMailArchive. The recipient list and the
    ''' decrypted BODY form the text, and the other files in the message folder are decrypted into a
    ''' setmp subfolder and attached. SMTP host, port, timeout, credentials and SSL come from env,
    ''' and the mail password is decrypted with aes.
    ''' </summary>
    Friend Sub doEmailArchive(ByRef sMessageid As String, ByRef sRecipient_mobile_list As String, ByRef sSender As String, ByRef sMailSubject As String)

        On Error GoTo ErrorHandler

        mydebug.message("a", "doEmailArchive.called", "")

        Dim sMailMessage As String


        sMailMessage = "Recipient Details: " & sRecipient_mobile_list & vbCrLf & vbCrLf

        ' get the body of the mail
        Dim lTest As Long
        ' BODY is decrypted to a temporary file, read and deleted straight away, so no plain copy
        ' stays in the folder.
        lTest = aes.DecryptFile(sDir & "\" & sMessageid & "\BODY", sDir & "\" & sMessageid & "\BODYtmplorvilin", env.sKey)
        sMailMessage = sMailMessage & getfile(sDir & "\" & sMessageid & "\BODYtmplorvilin")
        File.Delete(sDir & "\" & sMessageid & "\BODYtmplorvilin")

        mydebug.message("a", "doEmailArchive.Sender=" & sSender, "")
        mydebug.message("a", "doEmailArchive.Recipient=" & env.sMailArchive, "")
        mydebug.message("a", "doEmailArchive.Subject=" & sMailSubject, "")
        mydebug.message("a", "doEmailArchive.Mail Host=" & env.sMailHost, "")

        Dim sfrom As String = ""

        ' if hosted service change the sender to be the system MailAdmin name
        If (env.bHostedService = True) Then
            sfrom = env.sMailAdmin
        Else
            sfrom = sSender
        End If

        Dim MyMailMessage As New System.Net.Mail.MailMessage(sfrom, env.sMailArchive, sMailSubject, sMailMessage)
        Dim SmtpMail As New SmtpClient(env.sMailHost)

        ' work out how many attachements
        Dim sDirEntry As String


        Dim iFiles As Integer
        Dim iCount As Integer
        ' iFiles is only logged; the loop below walks the folder with Dir.
        iFiles = Directory.GetFiles(sDir & "\" & sMessageid).Length
        mydebug.message("a", "doEmailArchive.Number of files in " & sDir & "\" & sMessageid & " = " & iFiles, "")

        Dim sFilename As String

        sDirEntry = Dir(sDir & "\" & sMessageid & "\", FileAttribute.Directory)

        ' setmp must exist before the loop writes decrypted copies into it, and the exclusion list
        ' below keeps it out of the attachments.
        Directory.CreateDirectory(sDir & "\" & sMessageid & "\setmp")


        Do While Len(sDirEntry) > 0
            ' "_SECRYPT" is removed from each name before the exclusion check and before the paths
            ' are built.
            sFilename = sDirEntry.Replace("_SECRYPT", "")
            If sFilename <> "." And sFilename <> ".." And sFilename <> "CONTROL" And sFilename <> "BODY" And sFilename <> "setmp" Then
                mydebug.message("a", "doEmailArchive.found attachment " & sFilename, "")
                Dim sFile As String = sDir & "\" & sMessageid & "\" & sFilename
                Dim sTmpFile As String = sDir & "\" & sMessageid & "\setmp\" & sFilename
                mydebug.message("a", "doEmailArchive.decrypted file: " & sFile & " to: " & sTmpFile, "")
                lTest = aes.DecryptFile(sFile, sTmpFile, env.sKey)


                MyMailMessage.Attachments.Add(New System.Net.Mail.Attachment(sTmpFile)) 'Attachment File

            End If
            sDirEntry = Dir()
        Loop

        mydebug.message("a", "doEmailArchive.Sending archive mail to " & env.sMailArchive, "")
        Dim sPassword As String = ""

        If (env.sMailPasswordEnc <> "") Then
            sPassword = aes.DecryptStrStr(env.sMailPasswordEnc, env.sKey, True)
            mydebug.message("a", "secommon.Decrypted sMailPassword", "")
        End If

        ' host:port is split at the first colon, so "mailhost:587" gives host "mailhost" and port
        ' 587. Without a colon the client keeps its default port.
        If InStr(env.sMailHost, ":") > 0 Then
            SmtpMail.Host = Left(env.sMailHost, InStr(env.sMailHost, ":") - 1)
            SmtpMail.Port = Mid(env.sMailHost, InStr(env.sMailHost, ":") + 1)
        Else
            SmtpMail.Host = env.sMailHost
        End If
        ' SmtpClient.Timeout takes milliseconds, so env.sMailTimeout is expected in milliseconds.
        SmtpMail.Timeout = CInt(env.sMailTimeout)
        If env.sMailUserID <> "" Then
            SmtpMail.Credentials = New System.Net.NetworkCredential(env.sMailUserID, sPassword)
        End If
        SmtpMail.EnableSsl = CBool(env.bMailUseSSL)

        SmtpMail.Send(MyMailMessage)
        ' Disposing the message also disposes its attachments and releases their files, which lets
        ' the setmp folder be deleted next.
        MyMailMessage.Dispose()
        mydebug.message("a", "doEmailArchive.Email Sent completed", "")

        Directory.Delete(sDir & "\" & sMessageid & "\setmp", True)

        Exit Sub
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "doEmailArchive.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

End Module
