Imports System.Web
Imports System.Security.Cryptography

Module OneswipeHandler

    ''' <summary>
    ''' HandleRequest only tests for the NFC prefix. Any query string that does not start with it is
    ''' treated as an online request, whether or not it starts with this prefix.
    ''' </summary>
    Public Const QueryStringPrefixOneswipeOnline As String = "OneswipeOnline="
    Public Const QueryStringPrefixOneswipeNFC As String = "OneswipeNfc="

    ''' <summary>
    ''' These shared objects start as Nothing and are called without null checks, so they must be
    ''' assigned before HandleRequest runs.
    ''' </summary>
    Friend mydebug As mydebug = Nothing
    Friend admin As lorvilin.admin = Nothing
    Friend secommon As secommon = Nothing

    Friend env As AppEnvironment = Nothing
    Friend auth As Authenticator = Nothing
    Friend log As AuditLog = Nothing
    ''' <summary>
    ''' Replaced with a fresh DomainConfig for the user's domain on each request that reaches the
    ''' soft token branch. NFC resource inclusion reads it after that point.
    ''' </summary>
    Dim envm As DomainConfig = Nothing

    ''' <summary>
    ''' Maps a lower-case resource name to its bytes. It stays Nothing until ReadResources runs, and
    ''' send_response only syncs resources when it is set.
    ''' </summary>
    Dim resources As Hashtable = Nothing

    Dim nfc_apps As List(Of datadir.NFCTEMPLATE.NfcApplication) = Nothing
    Dim nfc_resource_prefix As String = Nothing
    Dim push_dir As datadir = Nothing
    Dim nfctemplate_dir As datadir = Nothing
    Dim app_strings As String = Nothing ' version of app strings to use

    Public Const ProtocolVersion As Integer = 1

    ''' <summary>
    ''' The two templates with {0} are filled with String.Format, using the app name or template
    ''' file name. They are only used on the NFC path.
    ''' </summary>
    Const ErrBadRequest As String = "Bad request"
    Const ErrAppNotFound As String = "Application {0} not found"
    Const ErrTemplateNotFound As String = "Template {0} not found"

    ''' <summary>
    ''' Returns the 32-byte SHA-256 digest of the whole array and creates a new hasher on each call.
    ''' It is used for request signatures, resource hashes and the NFC decryption key.
    ''' </summary>
    Public Function SHA256(ByRef tohash() As Byte) As Byte()
        Dim sha As SHA256Managed = New SHA256Managed()
        Return sha.ComputeHash(tohash)
    End Function

    Private Function getfile(ByRef sFile As String) As String
        ' Any error jumps to L0, where it is logged and execution resumes at the statement after
        ' the one that failed. Failures therefore never reach the caller as exceptions.
        On Error GoTo L0

        Dim oReader As System.IO.StreamReader = New System.IO.StreamReader(sFile)
        mydebug.message("a", "getfile.opening file " & sFile)
        Dim sContents As String = oReader.ReadToEnd()
        oReader.Close()
        getfile = sContents
L0:
        If Err.Number Then
            mydebug.message("a", "getfile.---------- WARNING ERROR " + Err.Description)
            Resume Next

        End If
    End Function

    ''' <summary>
    ''' Replaces every occurrence of name in str with value. The value is first made safe to place
    ''' in HTML attribute text or content by rewriting the double quote and the angle brackets.
    ''' </summary>
    Private Function ReplaceVar(str As String, name As String, value As String) As String
        Dim escape As Integer = 1 ' needed for encoding method ??

        Dim rv As String = Nothing

        ' escape is fixed at 1 above, so this branch is the one always taken.
        If escape Then
            Dim evalue As String = value

            evalue = Replace(evalue, """", "&quot;")
            evalue = Replace(evalue, "<", "&lt;")
            evalue = Replace(evalue, ">", "&gt;")

            rv = Replace(str, name, evalue)
        Else
            rv = Replace(str, name, value)
        End If
        Return rv
    End Function

    ''' <summary>
    ''' Rebuilds resources from scratch for one request. It holds the app strings under the key
    ''' app_strings, followed by every file in the platform's PUSH subdirectory. A file that cannot
    ''' be read is logged and skipped; a failure of the whole step is logged and leaves whatever was
    ''' added so far.
    ''' </summary>
    Private Sub ReadResources(phone_type As softtoken.PhoneType, os_version As String, app_version As Integer, ByRef strings As datadir.KeyValueFile)

        mydebug.message("a", "OneswipeHandler.ReadResources: begin")
        Try
            resources = New Hashtable

            mydebug.message("a", "OneswipeHandler.ReadResources: adding app_strings.txt...")
            ' The strings are stored under the chosen strings file name, serialised again from the
            ' parsed key/value file. The hash sent to the app is therefore taken over that text,
            ' not over the file on disk.
            resources(app_strings) = System.Text.Encoding.UTF8.GetBytes(strings.ToFileString())

            mydebug.message("a", "OneswipeHandler.ReadResources: initializing resources dir...")
            ' The subdirectory name comes from the enum name, for example PUSH\Android for
            ' PhoneType.Android.
            Dim resource_dir As datadir = datadir.GetDataDir("PUSH\" + phone_type.ToString())
            mydebug.message("a", "OneswipeHandler.ReadResources: finding resource files...")
            Dim resource_files() As String = resource_dir.getfiles()
            mydebug.message("a", "OneswipeHandler.ReadResources: found " + resource_files.Length.ToString() + " resource files")
            For Each file_name As String In resource_files
                Try
                    mydebug.message("a", "OneswipeHandler.ReadResources: file " + file_name)
                    resources(file_name) = resource_dir.getfilebytes(file_name)
                Catch ex As Exception
                    mydebug.message("a", "OneswipeHandler.ReadResources: loop ex " + ex.Message)
                End Try
            Next
        Catch ex As Exception
            mydebug.message("a", "OneswipeHandler.ReadResources: ex:" + ex.Message)
        End Try

        mydebug.message("a", "OneswipeHandler.ReadResources: end")

    End Sub

    ''' <summary>
    ''' Builds a per-seed, lower-case name prefix of the form cache_&lt;hash&gt;_. HandleRequest
    ''' appends nfc_ to it to name the NFC icon and control resources sent to the app.
    ''' </summary>
    Private Function ResourcesPrefix(softtoken As softtoken) As String
        Return ("cache_" + softtoken.GenerateSeedHash(softtoken.bytSeed, "", 215, 311) + "_").ToLower
    End Function

    ''' <summary>
    ''' Checks the signature that must be the last pair of the query string. The signed text is
    ''' every pair between the first and the last ampersand, followed by two hashes derived from the
    ''' seed bytes or the seed string. Its SHA-256 is compared as hex text, case-sensitively, with
    ''' the received value.
    ''' </summary>
    Private Function CheckSignature(sQueryString As String, bytSeed() As Byte, sSeed32 As String) As Boolean

        ' Example: for V=1&A=x&B=y&KKKKKKKKK=sig, first is 4 and last is 11, so the signed text is
        ' A=x&B=y. The leading version pair and the trailing signature pair are both left out.
        Dim first As Integer = sQueryString.IndexOf("&") + 1
        Dim last As Integer = sQueryString.LastIndexOf("&")
        ' With no ampersand at all, last - first is -1 and Substring throws. The error reaches
        ' HandleRequest's handler, which reports Bad request.
        Dim sParamsData As String = sQueryString.Substring(first, last - first) + softtoken.GenerateSeedHash(bytSeed, sSeed32, 83, 73) + softtoken.GenerateSeedHash(bytSeed, sSeed32, 71, 78)
        ' Skips the ampersand plus the next ten characters, the key and equals sign of the final
        ' pair. In the example above it starts at index 22 and yields sig.
        Dim sParamSignature As String = sQueryString.Substring(last + 11)

        Dim sCalcSignature As String = byteutils.ByteArrayToHexString(SHA256(System.Text.Encoding.UTF8.GetBytes(sParamsData)))

        mydebug.message("a", "OneswipeHandler.CheckSignature (received):  " + sParamSignature)
        mydebug.message("a", "OneswipeHandler.CheckSignature (generated): " + sCalcSignature)

        If sParamSignature <> sCalcSignature Then
            Return False
        End If

        Return True
    End Function

    '-----------------------------------------------------------------------
    Sub HandleRequest(ByRef qs As String)
        ' The handler at L56 turns the first runtime error into a Bad request reply. Malformed
        ' input that throws, such as a pair without an equals sign or a non-numeric version, ends
        ' the request this way.
        On Error GoTo L56

        mydebug.message("a", "OneswipeHandler.HandleRequest begin")

        Dim sError As String

        Dim version As Integer
        Dim action As String
        Dim userid As String
        Dim challenge As String
        Dim challenge_resonse As String

        Dim data As String
        Dim platform As String
        Dim message As String
        Dim nfc As Boolean
        Dim softtoken_url As String
        Dim passcode As String

        ' The client's view of its cached files, built from HASHES. Names are lower-cased and
        ' hashes upper-cased so they can be compared with the server's resource table.
        Dim current_files As New Hashtable

        Dim query As String

        Dim do_enrol As Boolean
        Dim do_register As Boolean
        Dim do_getpending As Boolean
        Dim do_accept_deny As Boolean
        Dim do_nfc As Boolean
        Dim do_debug As Boolean
        ' Stays True unless the action is DEBUG or the enrolment path has already checked the
        ' signature against the enrolment seed.
        Dim require_signature As Boolean
        Dim retry As Boolean

        Dim challenge_hex As String
        Dim remoteip As String
        Dim sldap As seldap
        Dim softtoken As softtoken

        sError = ""
        version = 0
        action = ""
        userid = ""
        challenge = ""
        challenge_resonse = ""
        platform = ""
        data = ""
        message = ""
        nfc = False
        softtoken_url = ""
        passcode = ""
        query = ""
        do_enrol = False
        do_register = False
        do_getpending = False
        do_accept_deny = False
        do_nfc = False
        do_debug = False
        require_signature = True
        challenge_hex = ""
        remoteip = ""
        sldap = Nothing
        softtoken = Nothing
        ' Looked up again on every request and held in module fields for the later template and
        ' strings reads.
        push_dir = datadir.GetDataDir("PUSH")
        nfctemplate_dir = datadir.GetDataDir("NFCTEMPLATE")
        query = ""

        ' NFC requests return an HTML page, so they get an HTML content type and action NFC. Any
        ' ACTION pair later in the query overrides that action.
        If qs.StartsWith(QueryStringPrefixOneswipeNFC) Then
            mydebug.message("a", "OneswipeHandler.HandleRequest OneswipeNfc found: setting action NFC")
            action = "NFC"
            query = query & "Content-Type: text/html; charset=UTF-8" + vbCrLf
        Else
            mydebug.message("a", "OneswipeHandler.HandleRequest OneswipeOnline found")
            query = query & "Content-Type: text/plain" + vbCrLf
        End If

        ' The blank line ends the header block. Everything appended to query after this is the
        ' body.
        query = query & "Cache-Control: no-store, no-cache, must-revalidate" + vbCrLf
        query = query & vbCrLf

        mydebug.message("a", "OneswipeHandler.HandleRequest Parsing query string...")
        ' Only the value after the first equals sign in each pair is used. A pair with no equals
        ' sign makes kvp(1) fail and goes to the error handler.
        For Each pair As String In qs.Split("&")

            mydebug.message("a", "OneswipeHandler.HandleRequest pair:" + pair)

            Dim kvp() As String = pair.Split("=")
            Dim key As String = secommon.seURLDecode(kvp(0))
            mydebug.message("a", "OneswipeHandler.HandleRequest - key:  " + key)
            Dim value As String = softtoken.SoftTokenUrlDecode(kvp(1)) ' NOTE not the same as secommon.seURLDecode

            mydebug.message("a", "OneswipeHandler.HandleRequest - value:" + value)

            Select Case key
                Case "OneswipeOnline"
                    ' Both prefixes carry the app version as an integer, and it selects the
                    ' strings file below. Integer.Parse throws on non-numeric text, which ends in
                    ' Bad request.
                    version = Integer.Parse(value)
                Case "OneswipeNfc"
                    version = Integer.Parse(value)
                Case "ACTION"
                    action = value
                Case "USERID"
                    userid = value
                Case "CHALLENGE"
                    challenge = value
                Case "CHALLENGERESPONSE"
                    challenge_resonse = value
                Case "PLATFORM"
                    platform = value
                Case "DATA"
                    data = value
                Case "HASHES"
                    If value.Length Then
                        For Each file As String In value.Split(",")
                            ' Each entry has the form name:hash. An entry without a colon fails on
                            ' kvp(1) and goes to the error handler.
                            kvp = file.Split(":")
                            mydebug.message("a", "OneswipeHandler.HandleRequest - - app has file:" + kvp(0).PadRight(32) + " with hash:" + kvp(1))
                            current_files(kvp(0).ToLower()) = kvp(1).ToUpper()
                        Next
                    End If
                Case "NFC"
                    If value = "1" Then
                        nfc = True ' softtokenapp supports nfc template functionality
                    End If
                Case "SOFTTOKENURL"
                    softtoken_url = value
                Case "CHECKCODE"
                    passcode = value

            End Select

        Next


        mydebug.message("a", "OneswipeHandler.HandleRequest Validating values...")

        ' Each valid action sets exactly one flag. DENY also forces the response text to DENY, so
        ' a DENY request passes the CHALLENGERESPONSE check without sending one.
        Select Case action
            Case "ENROL"
                do_enrol = True
            Case "REGISTER"
                do_register = True
            Case "GETPENDING"
                do_getpending = True
            Case "ACCEPT"
                do_accept_deny = True
            Case "DENY"
                do_accept_deny = True
                challenge_resonse = "DENY"
            Case "NFC"
                do_nfc = True
            Case "DEBUG"
                do_debug = True
                require_signature = False
            Case Else
                mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, ACTION missing or invalid")
                sError = ErrBadRequest
                GoTo send_response
        End Select

        ' Version 0 means no version pair was parsed. A non-zero version other than 8000 or 9000
        ' leaves app_strings as it was from an earlier request, or Nothing.
        Select Case version
            Case 0
                mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no version")
                sError = ErrBadRequest
                GoTo send_response
            Case 8000
                app_strings = "app_strings.txt"
            Case 9000
                app_strings = "app_strings_v9.txt"

        End Select

        ' These two error branches have no GoTo. Because all further work sits in the Else parts,
        ' control still falls through to send_response.
        If userid.Length = 0 Then

            mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no USERID")
            sError = ErrBadRequest

        Else
            If do_enrol Then
                If softtoken_url.Length = 0 Then

                    mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no SOFTTOKENURL")
                    sError = ErrBadRequest
                    GoTo send_response
                End If

                If passcode.Length = 0 Then
                    mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no CHECKCODE")
                    sError = ErrBadRequest
                    GoTo send_response
                End If

            End If

            If do_register Then
                If platform.Length = 0 Then

                    mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no PLATFORM")
                    sError = ErrBadRequest
                    GoTo send_response

                End If
            End If

            If do_accept_deny Then
                If challenge.Length = 0 Then

                    mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no CHALLENGE")
                    sError = ErrBadRequest
                    GoTo send_response
                End If
                If challenge_resonse.Length = 0 Then

                    mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no CHALLENGE_RESPONSE")
                    sError = ErrBadRequest
                    GoTo send_response

                End If

            End If

            If do_debug Then
                If data.Length = 0 Then

                    mydebug.message("a", "OneswipeHandler.HandleRequest error: bad request, no DATA")
                    sError = ErrBadRequest
                    GoTo send_response

                End If
            End If

            If userid.Length > 50 Then

                mydebug.message("a", "OneswipeHandler.HandleRequest userid too long, max is 50")

                mydebug.message("a", "OneswipeHandler.HandleRequest error: Bad request, USERID too long")
                sError = ErrBadRequest

            Else

                ' Rejects the user id if it contains any character from the shared forbidden list.
                For Each c As Char In AppEnvironment.sUserIDMustNotInclude

                    If InStr(userid, c) > 0 Then

                        mydebug.message("a", "OneswipeHandler.HandleRequest error: Bad request, invalid character in USERID")
                        sError = ErrBadRequest
                        GoTo send_response
                    End If

                Next

                ' The user's domain is looked up first. A directory object bound to that domain
                ' then resolves the DN used by every later directory and admin call.
                auth.seldap.remoteldap("1")
                Dim domain As String = auth.getusersdomain(userid, "")

                sldap = New seldap
                sldap.remoteldap(domain)
                sldap.sUserID = userid

                sldap.getdn()
                Dim dn As String = sldap.sDN

                Dim bFirst As Boolean = True

                admin.sDomainNumber = domain

                ' The loop runs at most twice. The second pass happens only after an enrolment, so
                ' listuser re-reads the user; then Exit Do leads to the soft token mode check.
                Do

                    retry = False
                    Dim sError2 As String = ""
                    mydebug.message("a", "OneswipeHandler.HandleRequest [admin] getdn: " + dn)

                    ' A DN lookup error skips the admin checks and jumps straight to the retry
                    ' test with retry False. Only actions that need no user data still answer OK.
                    If dn.StartsWith("ERR") = False Then

                        sError2 = admin.listuser(dn)
                        mydebug.message("a", "OneswipeHandler.HandleRequest [admin] listuser: " + sError2)

                        If sError2.StartsWith("ERR") = False Then

                            '--------------------------------------------------------------------------
                            ' to avoid enrolling the same user twice we will check the seed & keys
                            '--------------------------------------------------------------------------

                            If do_enrol And bFirst Then

                                mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] checking enrol seed...")
                                ' Reads the stored enrolment seed value for the user from the soft
                                ' token attribute. It must match the seed carried in SOFTTOKENURL
                                ' before a second enrolment is allowed.
                                Dim sResult As String = sldap.getonepropertymulti(dn, sldap.sLdapAttribute2, CShort(Register.ComEnrolmentSeed), True)
                                mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] getonepropertymulti returned " + sResult)

                                If sResult = "OK" Then

                                    Dim value_serial As String = sldap.LDAPValue
                                    mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] value=" + value_serial)

                                    ' Only a 13-character stored value is accepted.
                                    If value_serial.Length = 13 Then

                                        Dim seed_serial As String = softtoken.GetSeedFromSoftTokenURL(softtoken_url)
                                        If value_serial = seed_serial Then

                                            mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol], checking signature...")

                                            ' Because seed_serial equals a 13-character stored
                                            ' value here, the 13 case is the one taken: the full
                                            ' seed is built from it and the CHECKCODE passcode.
                                            Select Case seed_serial.Length
                                                Case 13
                                                    seed_serial = softtoken.GetFullSeed(seed_serial, passcode)
                                                Case 16
                                                    ' continue with full seed
                                                Case Else
                                                    mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] bad request, query string seed length invalid")
                                                    retry = False
                                                    sError = ErrBadRequest
                                                    GoTo send_response
                                            End Select

                                            ' There is no token record yet, so the signature is
                                            ' checked against the seed string instead of the seed
                                            ' bytes.
                                            If CheckSignature(qs, Nothing, seed_serial) = False Then
                                                mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] bad request, check signature failed")
                                                retry = False
                                                sError = ErrBadRequest
                                                GoTo send_response
                                            End If

                                            ' mark the signature as already having been checked, we don't want to check it twice
                                            require_signature = False

                                            ' seed matches so continue to enrol (build the string to enrol again)
                                            GoTo enrol

                                        Else
                                            mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] bad request, seed does not match")
                                            sError = ErrBadRequest
                                            GoTo send_response

                                        End If
                                    Else
                                        mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] bad request, enrol seed length invalid ")
                                        sError = ErrBadRequest
                                        GoTo send_response

                                    End If

                                Else

                                    mydebug.message("a", "OneswipeHandler.HandleRequest. [enrol] bad request, failed to get enrol seed")
                                    sError = ErrBadRequest
                                    GoTo send_response

                                End If

                            Else
                                Exit Do
                            End If


                        Else
                            GoTo bad_admin_action
                        End If

                    Else
                        GoTo good_admin_action1
                    End If

' Reached only from the enrolment seed check above. It fills the Module1 globals that
' setinfo_softtoken relies on, then loops back so listuser re-reads the user after enrolling.
enrol:

                    mydebug.message("a", "OneswipeHandler.HandleRequest attempting enrolment...")

                    Module1.sUserID = userid
                    Module1._userDn = dn
                    Module1.sDomainNumber = domain

                    Module1.envm.getconfig(domain)
                    Module1.seldap.remoteldap(domain)
                    Module1.setinfo_softtoken(softtoken_url, passcode, True)

                    mydebug.message("a", "OneswipeHandler.HandleRequest verifying enrolment...")

                    ' do another check
                    bFirst = False

                Loop

                mydebug.message("a", "OneswipeHandler.HandleRequest [admin] user mode: " + admin.Mode.ToString())
                ' From here on, retry means the user is in soft token mode and has completed
                ' enrolment. Every later step that needs the token record is guarded by it.
                If admin.Mode = lorvilin.admin.eMode.Softtoken Then

                    mydebug.message("a", "OneswipeHandler.HandleRequest [admin] last login date: " + admin.sLastLogInDate)

                    ' A last-login value of exactly one character is treated as enrolment not yet
                    ' completed.
                    If admin.sLastLogInDate.Length <> 1 Then
                        retry = True
                    Else
                        mydebug.message("a", "OneswipeHandler.HandleRequest [admin] err: user has not completed enrolment")
                    End If
                Else

                    mydebug.message("a", "OneswipeHandler.HandleRequest [admin] err: user mode not softtoken")
                End If

                GoTo good_admin_action1

' Falls straight through into good_admin_action1 with retry still False.
bad_admin_action:

                mydebug.message("a", "OneswipeHandler.HandleRequest [admin] err: list user error")

good_admin_action1:

                ' Loads the token record only for users accepted above. Without it, softtoken
                ' stays Nothing, and the register, pending, accept and NFC steps skip their token
                ' work or reject the request.
                If retry Then

                    Dim ldapUserString As String

                    sldap.remoteldap(domain)
                    sldap.sUserID = userid

                    ldapUserString = sldap.getldapuser

                    ' Cleared so that later reads of LDAPValue see only the values fetched after
                    ' this point.
                    sldap.LDAPValue = ""

                    '********************************************************************************************
                    ' all pre requisites met, continue with the request
                    '********************************************************************************************

                    envm = New DomainConfig
                    envm.getconfig(domain)

                    softtoken = New softtoken(envm)
                    ' The token data used by GetInfo is the directory user string with its first
                    ' 17 characters removed. A shorter string throws and ends in the error
                    ' handler.
                    softtoken.sPasscodes = ldapUserString.Substring(17)

                    Dim info_err As String = softtoken.GetInfo()

                    ' A failed GetInfo clears sError before jumping, so the client receives a
                    ' RESULT:OK reply rather than an error line.
                    If info_err.StartsWith("ERR") Then

                        mydebug.message("a", "OneswipeHandler.HandleRequest softtoken.GetInfo() failed:" + info_err)
                        sError = ""
                        GoTo send_response
                    End If

                    If require_signature = True Then
                        ' Uses the seed bytes from the loaded token. Enrolment requests that
                        ' already passed the seed-string check arrive here with require_signature
                        ' False.
                        If CheckSignature(qs, softtoken.bytSeed, "") = False Then
                            retry = False
                            sError = ""
                            GoTo send_response
                        End If
                    End If

                    If do_register OrElse do_getpending OrElse do_nfc Then

                        nfc_resource_prefix = ResourcesPrefix(softtoken) + "nfc_"
                        mydebug.message("a", "OneswipeHandler.HandleRequest nfc prefix:" + nfc_resource_prefix)
                    End If

                    ' The two directory values are base64-decoded into SEB and SEF. Both are
                    ' needed to find a pending challenge; an empty value decodes to an empty
                    ' array.
                    If do_getpending OrElse do_accept_deny Then

                        mydebug.message("a", "OneswipeHandler.HandleRequest getting SEB/SEF ...")

                        Dim sResult As String = sldap.gettwopropertymulti(sldap.sDN, sldap.sLdapAttribute2, CShort(Register.ComOSBInformation), False, CShort(Register.ComEnterpriseServerInformation), True)
                        mydebug.message("a", "OneswipeHandler.HandleRequest ldap oneswipeonline result" + sResult)

                        Dim bytSeb() As Byte = Convert.FromBase64String(sldap.LDAPValue)
                        Dim bytSef() As Byte = Convert.FromBase64String(sldap.LDAPValue2)

                        mydebug.message("a", "OneswipeHandler.HandleRequest ldap SEB:" + sldap.LDAPValue)
                        mydebug.message("a", "OneswipeHandler.HandleRequest ldap SEB len:" + bytSeb.Length.ToString() + " data:" + BitConverter.ToString(bytSeb))

                        mydebug.message("a", "OneswipeHandler.HandleRequest ldap SEF:" + sldap.LDAPValue2)
                        mydebug.message("a", "OneswipeHandler.HandleRequest ldap SEF len:" + bytSef.Length.ToString() + " data:" + BitConverter.ToString(bytSef))

                        auth.sUserID = userid
                        auth.sRemoteIPAddress = ""
                        auth.seldap = sldap

                        If bytSef.Length Then

                            ' A challenge is read only when SEF has data and PushCheckTimeout
                            ' returns True for it.
                            If auth.PushCheckTimeout(sldap.sDN, sldap.LDAPValue2) Then

                                If bytSeb.Length >= 16 Then

                                    ' Get challenge
                                    For n As Integer = 0 To 15 Step 1
                                        ' The first 16 bytes become a 32-character upper-case hex
                                        ' challenge, two digits per byte.
                                        challenge_hex &= bytSeb(n).ToString("X2")
                                    Next

                                    mydebug.message("a", "OneswipeHandler.HandleRequest challenge: " + challenge_hex)

                                    ' Bytes 16 to 19, when present, are printed as a dotted
                                    ' address. For example, 192, 168, 0, 5 gives 192.168.0.5.
                                    If bytSeb.Length >= 20 Then

                                        ' Get remote IP address
                                        remoteip = String.Format("{0:D}.{1:D}.{2:D}.{3:D}", bytSeb(16), bytSeb(17), bytSeb(18), bytSeb(19))

                                        mydebug.message("a", "OneswipeHandler.HandleRequest remoteip: " + remoteip)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Default result. Each action block below replaces it with an empty string when it
                ' finishes, except DEBUG, which leaves it set.
                sError = ErrBadRequest

                Dim strings As datadir.KeyValueFile = Nothing

                If do_enrol Then
                    sError = ""
                End If

                If do_register OrElse do_getpending Then

                    ' The strings file picked by the version is read for both register and pending
                    ' requests. GETPENDING looks up its message texts in it.
                    strings = push_dir.getkeyvaluefile(app_strings, "=", True, Nothing, "$")

                    If retry Then

                        If platform.Length > 0 Then

                            ' PLATFORM must have the form name:version. Without a colon,
                            ' platform_parts(1) fails and the error handler answers Bad request.
                            Dim platform_parts() As String = platform.Split(":".ToCharArray(), 2)
                            Dim platform_name As String = platform_parts(0)
                            Dim platform_version As String = platform_parts(1)

                            Dim phone_type As softtoken.PhoneType = softtoken.PhoneType.None

                            ' Matching ignores case. An unknown name leaves PhoneType.None, which
                            ' is still stored and used to pick the resource directory.
                            Select Case platform_name.ToUpper()
                                Case "IOS"
                                    phone_type = softtoken.PhoneType.iOS
                                Case "ANDROID"
                                    phone_type = softtoken.PhoneType.Android
                                Case "WINDOWSPHONE"
                                    phone_type = softtoken.PhoneType.WindowsPhone
                                Case "BLACKBERRY"
                                    phone_type = softtoken.PhoneType.Blackberry
                            End Select

                            If data.Length > 0 Then

                                mydebug.message("a", "OneswipeHandler.HandleRequest registering device: " + platform + " data:" + data + "...")

                                ' mark us for add push registration if needed
                                Dim add_push As Boolean = False
                                ' A current value of 0 means the user had no registered device
                                ' type. Only in that case is the outcome written to the audit log
                                ' below.
                                If softtoken.OneSwipeOnline = 0 Then
                                    add_push = True
                                End If

                                softtoken.OneSwipeOnline = phone_type

                                ' The updated token record is saved, and its passcode text is
                                ' passed to admin so edituser writes the same data back to the
                                ' user.
                                softtoken.SetInfo()
                                admin.sPasscodeUpdate = softtoken.sPasscodes

                                Dim sEditResult As String = admin.edituser()
                                mydebug.message("a", "OneswipeHandler.HandleRequest edituser: " + sEditResult)

                                Dim compress As Boolean = softtoken.bCompressPushData()

                                Dim current_push_data As String = sldap.getpushdata(dn, compress)

                                ' The push data is rewritten only when it differs from what is
                                ' stored, so repeated registrations with the same data leave the
                                ' directory unchanged.
                                If current_push_data IsNot Nothing AndAlso current_push_data = data Then

                                    mydebug.message("a", "OneswipeHandler.HandleRequest registration data has not changed")

                                Else

                                    Dim err_setpushdata As String = sldap.setpushdata(dn, data, compress)

                                    If add_push = True Then
                                        If err_setpushdata = "OK" Then
                                            log.Add(AuditLog.MessageType.Information, userid, "Soft Token App Registration Complete (" & phone_type.ToString & ")", AuditLog.AlertType.None)
                                        Else
                                            log.Add(AuditLog.MessageType.Information, userid, "Soft Token App Registration Error:" + err_setpushdata, AuditLog.AlertType.None)
                                        End If
                                    End If

                                End If

                            End If

                            ' Runs for every accepted register or pending request that sends a
                            ' PLATFORM, even when DATA is empty. That way the app's resource set
                            ' is synced on each call.
                            ReadResources(phone_type, platform_version, version, strings)

                            ' NFC resources are added only when the app reports NFC support and
                            ' the domain allows it. Each icon is added once under the per-seed
                            ' prefix, and the control file is added only when at least one
                            ' template exists.
                            If nfc AndAlso envm.bOneSwipeAllowNFC Then
                                nfc_apps = datadir.NFCTEMPLATE.ReadControl()
                                Dim resource_name As String
                                For Each nfc_template As datadir.NFCTEMPLATE.NfcApplication In nfc_apps
                                    resource_name = (nfc_resource_prefix + nfc_template.icon).ToLower()
                                    If Not resources.ContainsKey(resource_name) Then
                                        mydebug.message("a", "OneswipeHandler.HandleRequest adding resource:" + resource_name)
                                        resources.Add(resource_name, nfctemplate_dir.getfilebytes(nfc_template.icon))
                                    End If
                                Next
                                resource_name = (nfc_resource_prefix + "control.txt").ToLower()
                                If nfc_apps.Count > 0 Then
                                    resources.Add(resource_name, nfctemplate_dir.getfilebytes("nfc_control.txt"))
                                End If
                            End If
                        Else
                            mydebug.message("a", "OneswipeHandler.HandleRequest registeration skipped: platform/data not received")

                        End If

                    Else
                        mydebug.message("a", "OneswipeHandler.HandleRequest registeration skipped: invalid user")
                    End If

                    sError = ""
                End If

                If do_getpending Then
                    If challenge_hex.Length > 0 Then

                        ' The message is built from the login-attempt text. The URL-encoded
                        ' display name, the customer name and the IP address read from SEB are put
                        ' in its placeholders.
                        message = strings("OneswipeOnlineView.LoginAttempt")

                        Dim sDisplayName As String = softtoken.GetSoftTokenDisplayName(userid)
                        sDisplayName = softtoken.SoftTokenUrlEncode(sDisplayName)

                        message = message.Replace("$USERID$", sDisplayName)
                        message = message.Replace("$CUSTOMER$", AppEnvironment.sCustomerName)
                        message = message.Replace("$IPADDRESS$", remoteip)

                        ' Setting challenge makes send_response add a CHALLENGE line carrying the
                        ' pending challenge hex.
                        challenge = challenge_hex
                    Else
                        message = strings("OneswipeOnlineView.NoPendingAuthentications")
                    End If
                    ' The whole message is URL-encoded so it stays on its single MESSAGE line. An
                    ' empty or missing result becomes the fixed text No message.
                    message = secommon.seURLEncode(message)

                    If message Is Nothing OrElse message.Length = 0 Then
                        message = "No message"
                    End If

                    sError = ""
                End If

                If do_accept_deny Then
                    If challenge_hex.Length > 0 Then
                        ' The response is written to the directory only when the challenge echoed
                        ' by the app equals the pending challenge exactly, including case.
                        If challenge <> challenge_hex Then
                        Else

                            mydebug.message("a", "OneswipeHandler.HandleRequest writing challenge response to SEC: '" + challenge_resonse + "'")

                            sldap.getldapuser()

                            ' Stores ACCEPT's CHALLENGERESPONSE value, or the text DENY, in the
                            ' challenge response value of the user's soft token attribute.
                            sldap.setonepropertymulti(sldap.sDN, sldap.sLdapAttribute2, CShort(Register.ComOSBChallengeResponse), challenge_resonse, True)

                        End If
                    End If

                    ' Cleared so the reply carries no CHALLENGE line. The reply is OK whether or
                    ' not the challenge matched.
                    challenge = ""

                    sError = ""
                End If

                If do_nfc Then

                    ' NFC needs the loaded token record, because its seed is the decryption key.
                    If retry = False Then
                        mydebug.message("a", "OneswipeHandler.HandleRequest NFC: user not managed / not softtoken")
                        sError = ErrBadRequest
                        GoTo send_response
                    End If

                    Dim content As String = Nothing
                    Dim password As String = Nothing
                    Dim passcode1 As String = Nothing
                    Dim passcode2 As String = Nothing

                    mydebug.message("a", "OneswipeHandler.HandleRequest NFC: blob: " + data)

                    ' The hex DATA blob is a 16-byte IV followed by the ciphertext. A blob shorter
                    ' than 16 bytes gives a negative array size and ends in the error handler.
                    Dim bDataHex() As Byte = byteutils.HexStringToByteArray(data)
                    Dim bIV() As Byte = New Byte(15) {}
                    Dim bContent() As Byte = New Byte(bDataHex.Length - 16 - 1) {}

                    Array.Copy(bDataHex, 0, bIV, 0, 16)
                    Array.Copy(bDataHex, 16, bContent, 0, bContent.Length)

                    mydebug.message("a", "OneswipeHandler.HandleRequest NFC: iv: " + BitConverter.ToString(bIV))
                    Dim aes As New AesCipher
                    ' The key text is the hex form of the SHA-256 of the token's seed bytes. The
                    ' app must derive the same value to encrypt the blob.
                    Dim sHash As String = byteutils.ByteArrayToHexString(SHA256(softtoken.bytSeed))

                    aes.SetIV256(bIV)
                    Dim bResult() As Byte = aes.DecryptBinInBinOut(bContent, sHash)

                    data = New String(System.Text.Encoding.UTF8.GetChars(bResult))

                    mydebug.message("a", "OneswipeHandler.HandleRequest NFC: decrytped: " + Len(data).ToString() + " chars")

                    ' The decrypted text is a set of name=value pairs joined by ampersands, with
                    ' UTF-8 URL-encoded values. A: app name, P: password, p1 and p2: passcodes.
                    For Each part As String In data.Split("&")
                        Dim nv() As String = part.Split("=")
                        Dim n As String = nv(0)
                        Dim v As String = HttpUtility.UrlDecode(nv(1), New System.Text.UTF8Encoding)

                        Select Case n
                            Case "A"
                                content = v
                            Case "P"
                                password = v
                            Case "p1"
                                passcode1 = v
                            Case "p2"
                                passcode2 = v
                            Case "L"

                                ' NFC template customisation - obsolete but not-supported


                                Dim sPath As String = AppEnvironment.sDirData + "\NFCTEMPLATE\"
                                Dim app_names As String() = IO.Directory.GetFiles(sPath)
                                For Each app_name As String In app_names

                                Next

                        End Select
                    Next

                    ' An app name and a password are required. A missing p1 only affects the
                    ' placeholders below.
                    If content Is Nothing Then
                        mydebug.message("a", "OneswipeHandler.HandleRequest NFC blob: A not found")
                        sError = ErrBadRequest
                        GoTo send_response
                    End If

                    If password Is Nothing Then
                        mydebug.message("a", "OneswipeHandler.HandleRequest NFC blob: P not found")
                        sError = ErrBadRequest
                        GoTo send_response
                    End If

                    If passcode1 Is Nothing Then
                        mydebug.message("a", "OneswipeHandler.HandleRequest NFC blob: p1 not found")
                        ' Not fatal - for templates that do not include passcode.
                    End If

                    nfc_apps = datadir.NFCTEMPLATE.ReadControl()

                    Dim nfc_app As datadir.NFCTEMPLATE.NfcApplication = Nothing

                    Dim contents As String = ""

                    ' Takes the first template whose name matches the requested app, ignoring
                    ' case.
                    For Each c As datadir.NFCTEMPLATE.NfcApplication In nfc_apps

                        If c.name.ToLower() = content.ToLower() Then

                            mydebug.message("a", "OneswipeHandler.HandleRequest: found app:" + content + ", template file:" + c.template)

                            nfc_app = c
                            Exit For
                        End If
                    Next

                    If nfc_app Is Nothing Then
                        mydebug.message("a", "OneswipeHandler.HandleRequest NFC: app '" + content + "' not found in control file")
                        sError = String.Format(ErrAppNotFound, content)
                        GoTo send_response
                    End If

                    ' An empty result, whether from a missing or a zero-length file, is treated as
                    ' template not found.
                    contents = nfctemplate_dir.getfile(nfc_app.template, Nothing, "$")
                    If contents = "" Then
                        mydebug.message("a", "OneswipeHandler.HandleRequest NFC: template file not found or zero length")
                        sError = String.Format(ErrTemplateNotFound, nfc_app.template)
                        GoTo send_response
                    End If


                    ' No placeholder is contained in another, so the order of these replacements
                    ' does not matter. A missing passcode adds nothing to the combined value.
                    contents = ReplaceVar(contents, "$USERID$", userid)
                    contents = ReplaceVar(contents, "$PASSWORD$", password)
                    contents = ReplaceVar(contents, "$PASSCODE$", passcode1)
                    contents = ReplaceVar(contents, "$PASSWORDPASSCODEPASSCODE$", password + passcode1 + passcode2 + "-NFCONLY")

                    contents = ReplaceVar(contents, "$URL$", nfc_app.url)
                    contents = ReplaceVar(contents, "$WEBAUTHURL$", nfc_app.webauthurl)

                    ' On success, the body is the filled-in template placed after the HTML
                    ' headers.
                    query = query & contents

                    sError = ""
                    log.Add(AuditLog.MessageType.Success, userid, "NFC Success (app " + content + ")", AuditLog.AlertType.None)
                End If

                If do_debug Then
                    ' Turns on debug output to a per-user file just for this message, then
                    ' restores both settings. For example, user dom\bob writes to
                    ' softtokenapp_dom_bob.txt.
                    Dim debug_save As Boolean = mydebug.bDebug
                    Dim debug_file_save As String = mydebug.sDebugFile

                    Dim debug_name As String = userid.ToLower()
                    For Each bad_char As Char In IO.Path.GetInvalidFileNameChars()
                        debug_name = debug_name.Replace(bad_char, "_"c)
                    Next

                    mydebug.bDebug = True
                    mydebug.sDebugFile = "softtokenapp_" + debug_name + ".txt"

                    mydebug.message(data)

                    mydebug.bDebug = debug_save
                    mydebug.sDebugFile = debug_file_save
                End If

            End If
        End If

send_response:

        ' NFC errors are shown as an HTML page: error.htm with $MESSAGE$ filled in, or the bare
        ' error text if that template cannot be read. Either way the headers come first and the
        ' error goes to the audit log.
        If do_nfc Then
            If sError.Length > 0 Then
                Dim sHeaders As String = query
                query = nfctemplate_dir.getfile("error.htm", Nothing, "$")
                If query Is Nothing OrElse query = "" Then
                    query = sHeaders & sError
                Else
                    query = sHeaders & ReplaceVar(query, "$MESSAGE$", sError)
                End If
                log.Add(AuditLog.MessageType.Warning, userid, "NFC Error: " + sError, AuditLog.AlertType.None)
            End If
        Else
            ' Online replies are plain KEY:value lines, each ending in CRLF: VERSION, RESULT, then
            ' on success an optional CHALLENGE, RESOURCE lines and a MESSAGE line.
            query = query & "VERSION:" & AppEnvironment.sVersion & vbCrLf

            If sError.Length > 0 Then
                query = query & "RESULT:ERR " & sError & vbCrLf
            Else

                query = query & "RESULT:OK" & vbCrLf

                If challenge.Length > 0 Then
                    query = query & "CHALLENGE:" & challenge & vbCrLf

                End If

                '--------------------------------------------------------------------------
                ' deal with applications whose file set does not match ours
                '--------------------------------------------------------------------------

                If resources IsNot Nothing Then

                    mydebug.message("a", "OneswipeHandler.HandleRequest Checking hashes...")

                    ' Syncs the app's cache. Each server resource whose hash is missing on the
                    ' client or differs is sent, and matched names are removed from current_files.
                    ' For example, if the client reports a.png with the same hash and b.txt, and
                    ' the server has a.png and c.png, only c.png is sent.
                    For Each file As String In resources.Keys

                        file = file.ToLower()

                        mydebug.message("a", "OneswipeHandler.HandleRequest   file:" + file)

                        Dim file_data() As Byte = resources(file)
                        Dim sHash As String = byteutils.ByteArrayToHexString(SHA256(file_data))
                        Dim send As Boolean = False

                        If current_files.ContainsKey(file) Then

                            mydebug.message("a", "OneswipeHandler.HandleRequest     server hash:" + sHash)

                            mydebug.message("a", "OneswipeHandler.HandleRequest     client hash:" + current_files(file))

                            If sHash = current_files(file) Then

                                mydebug.message("a", "OneswipeHandler.HandleRequest     hash match, app already has this file")

                            Else

                                mydebug.message("a", "OneswipeHandler.HandleRequest     hash mismatch")

                                send = True

                            End If
                            current_files.Remove(file)

                        Else
                            mydebug.message("a", "OneswipeHandler.HandleRequest     client hash: not received")

                            send = True
                        End If

                        If send Then
                            mydebug.message("a", "OneswipeHandler.HandleRequest     sending file")
                            ' The resource is sent as name:hex of its bytes, URL-encoded into a
                            ' single RESOURCE line.
                            Dim seb As String = file + ":" + BitConverter.ToString(resources(file)).Replace("-", "")
                            Dim encoded As String = secommon.seURLEncode(seb) ' can application do this?
                            query = query & "RESOURCE:" + encoded + vbCrLf

                        End If
                    Next

                    ' Whatever is still in current_files is unknown to the server, so the app is
                    ' told to delete it. In the example above, that is b.txt.
                    For Each Name As String In current_files.Keys
                        Dim seb As String = Name + ":DELETE"
                        Dim encoded As String = secommon.seURLEncode(seb) ' can application do this?
                        query = query & "RESOURCE:" + encoded + vbCrLf
                    Next

                End If

                query = query & "MESSAGE:" & message & vbCrLf
            End If
        End If

        If do_nfc Then
            mydebug.message("a", "OneswipeHandler.HandleRequest output: " + Len(query).ToString() + " chars")
        Else
            mydebug.message("a", "OneswipeHandler.HandleRequest output:" + vbCrLf + query)
        End If

        ' The whole response, headers and body, is written in one call, and only here.
        Console.Write(query)

        mydebug.message("a", "OneswipeHandler.HandleRequest end")


        Exit Sub


L56:
        If Err.Number Then
            mydebug.message("a", "OneswipeHandler.HandleRequest.---------- WARNING ERROR " + Err.Description + "Error Number " & Err.Number)
            ' The first error answers the request as a bad one.
            If sError = "" Then sError = ErrBadRequest : Resume send_response
            ' When sError is already set, for example when an error happens during send_response
            ' after the first error, execution continues at the statement after the one that
            ' failed.
            Resume Next

        End If

    End Sub

End Module
