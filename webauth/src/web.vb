Imports System.Web
Module Web

    ''' <summary>
    ''' Shared debug logger. Main names its output file and the Webauth_Debug setting turns it on or
    ''' off; Main and most helpers below write through it, and secret values are passed as the
    ''' separate third argument.
    ''' </summary>
    Public mydebug As New mydebug
    ''' <summary>
    ''' Request-wide state. sHtmlDir starts as WebTemplateDir and can be moved to a sibling folder
    ''' by a dir parameter. sQueryString and sPostData hold the raw CGI input. sSecure is the cookie
    ''' attribute suffix: Main clears it, and create_cookie sets it once HTTPS is known.
    ''' </summary>
    Public sHtmlDir, sInactive, sQueryString, sPostData, sSecure As String
    ''' <summary>
    ''' One SkinnyAes instance is shared by every encrypt and decrypt in this module: the ini shared
    ''' secrets, the seiis.db agent key, the pin carried through a challenge round and the password
    ''' inside the login cookie.
    ''' </summary>
    Dim aes As New SkinnyAes(False, "UTF-8")
    ''' <summary>
    ''' Agent key that getkey decrypts from seiis.db. Main stops unless it has at least 32
    ''' characters. It encrypts the pin and is appended to the cookie data before hashing in
    ''' create_cookie.
    ''' </summary>
    Dim sKey As String
    ''' <summary>
    ''' Together with bSkipHostCheck, decides in create_cookie whether the client IP becomes a
    ''' cookie field.
    ''' </summary>
    Dim bFingerPrint As Boolean
    Dim bSkipHostCheck As Boolean
    ''' <summary>
    ''' When non-empty, adds a Domain attribute to the login and logout cookies and lets
    ''' IsLocalRedirect accept hosts under that domain.
    ''' </summary>
    Dim sCookieDomain As String = ""
    ''' <summary>
    ''' When true, create_cookie leaves the HttpOnly attribute off the login cookie.
    ''' </summary>
    Dim bCookieExcludeHttpOnly As Boolean

    ''' <summary>
    ''' CGI entry point. It loads seiis.ini, reads the request from environment variables and
    ''' standard input, then takes one path: HTTPS redirect, logout, login form, basic auth from the
    ''' query string, or a posted login form. The last two send a RADIUS request through seradius
    ''' and render a success, challenge or access-denied page. Each path writes its own header
    ''' block, a blank line and a body, then jumps to finish.
    ''' </summary>
    Sub Main()
        ' Every runtime error is logged at errhandle and execution resumes at the next statement.
        ' A failed conversion or read therefore leaves its variable at the default set here
        ' instead of ending the request.
        On Error GoTo errhandle

        sSecure = ""

        Dim sName As String = ""

        Dim Version As String = ""
        Dim SecurityServer1 As String = ""
        Dim SecurityServer2 As String = ""
        Dim SharedSecret1 As String = ""
        Dim SharedSecret2 As String = ""
        ' Both RADIUS ports stay at 1812 unless RadiusPort1 or RadiusPort2 is configured.
        Dim RadiusPort1 As Integer = 1812
        Dim RadiusPort2 As Integer = 1812
        ' The ini value goes through CDbl but is stored in an Integer, so a fractional value is
        ' rounded on assignment. It is logged as milliseconds and passed to seradius as iTimeout.
        Dim ServerTimeout As Integer
        Dim ServerRetry As Short
        Dim sConfigDB As String = ""

        Dim sUserIDMustNotInclude As String = ""
        Dim sDefaultDomain As String = ""

        Dim Dratavan_URI As String = ""
        Dim allow_http As String = ""
        Dim passpin As Boolean
        Dim bGET As Boolean

        Dim RedirectHttp As Boolean

        Dim sRadiusStringEncoding As String = ""

        ' Relative file name for the debug log. It is copied to seradius later so both write to
        ' the same file.
        Webauth.mydebug.sDebugFile = "webauth.txt"
        Dim sMasterKey = "r6b1bwTf9LE8cvt98cNt"
        ' obviscate returns this literal with generated text appended. The result is the key that
        ' decrypts SharedSecret1 and SharedSecret2 from the ini.
        sMasterKey = Webauth.Web.obviscate(sMasterKey)

        Dim bSyncSessionLength As Boolean
        Dim sEncryptedSharedSecret1 As String = ""
        Dim sEncryptedSharedSecret2 As String = ""

        Dim sConfigFile As String
        ' seiis.ini sits in the Windows directory. If it cannot be read, getfile returns an empty
        ' result, the loop below sees no lines and every setting keeps its default.
        sConfigFile = Environ("windir") & "\seiis.ini"
        sConfigDB = getfile(sConfigFile)

        mydebug.bDebug = False
        Dim tmp() As String
        Dim sLine As String
        ' Settings are split on CRLF, so the file needs Windows line endings.
        tmp = Split(sConfigDB, vbCrLf)
        For Each sLine In tmp
            ' Lines starting with # or [, blank lines and lines without = are skipped.
            If (Left(sLine, 1) <> "#" And Left(sLine, 1) <> "[" And sLine <> "" And (InStr(sLine, "=")) <> 0) Then
                ' The key is the text before the first = and the value is everything after it, so
                ' a value may itself contain =. Keys match case-sensitively, unknown keys are
                ' ignored, and a key given twice keeps its last value. A CBool or CInt that fails
                ' is logged and skipped, leaving the default.
                Dim sSetting As String = Left(sLine, InStr(sLine, "=") - 1)
                Dim sSettingValue As String = Mid(sLine, InStr(sLine, "=") + 1)

                Select Case sSetting
                    Case "Version"
                        Version = sSettingValue
                    Case "WebTemplateDir"
                        sHtmlDir = sSettingValue
                    Case "SecurityServer1"
                        SecurityServer1 = sSettingValue
                    Case "SecurityServer2"
                        SecurityServer2 = sSettingValue
                    Case "ServerTimeout"
                        ServerTimeout = CDbl(sSettingValue)
                    Case "ServerRetry"
                        ServerRetry = CShort(sSettingValue)
                    Case "Dratavan_URI"
                        Dratavan_URI = sSettingValue
                    Case "Webauth_Debug"
                        mydebug.bDebug = CBool(sSettingValue)
                    Case "Allow_http"
                        allow_http = sSettingValue
                    Case "passpin"
                        passpin = CBool(sSettingValue)
                    Case "DefaultDomain"
                        sDefaultDomain = sSettingValue
                    Case "RedirectHttp"
                        RedirectHttp = CBool(sSettingValue)
                    Case "SharedSecret1"
                        sEncryptedSharedSecret1 = sSettingValue
                    Case "SharedSecret2"
                        sEncryptedSharedSecret2 = sSettingValue
                    Case "RadiusPort1"
                        RadiusPort1 = CInt(sSettingValue)
                    Case "RadiusPort2"
                        RadiusPort2 = CInt(sSettingValue)
                    Case "FingerPrint"
                        bFingerPrint = CBool(sSettingValue)
                    Case "SkipHostCheck"
                        bSkipHostCheck = CBool(sSettingValue)
                    Case "UserIDMustNotInclude"
                        sUserIDMustNotInclude = sSettingValue
                    Case "CookieDomain"
                        sCookieDomain = sSettingValue
                    Case "RadiusStringEncoding"
                        sRadiusStringEncoding = sSettingValue
                    Case "CookieExcludeHttpOnly"
                        bCookieExcludeHttpOnly = CBool(sSettingValue)

                End Select
            End If
        Next


        ' Shared secrets are stored encrypted in the ini and decrypted with the obviscate key. An
        ' absent entry leaves the secret empty.
        If sEncryptedSharedSecret1 <> "" Then
            SharedSecret1 = aes.DecryptStrStr(sEncryptedSharedSecret1, sMasterKey, False)
        End If

        If sEncryptedSharedSecret2 <> "" Then
            SharedSecret2 = aes.DecryptStrStr(sEncryptedSharedSecret2, sMasterKey, False)
        End If

        ' The "o" message here pairs with the "c" message written at finish.
        mydebug.message("o", "", "")
        mydebug.message("a", "main.Version=" & Version, "")
        mydebug.message("a", "main.WebTemplateDir=" & sHtmlDir, "")
        mydebug.message("a", "main.SecurityServer1=" & SecurityServer1, "")
        mydebug.message("a", "main.SecurityServer2=" & SecurityServer2, "")
        mydebug.message("a", "main.SharedSecret1=", SharedSecret1)
        mydebug.message("a", "main.SharedSecret2=", SharedSecret2)
        mydebug.message("a", "main.RadiusPort1=" & CStr(RadiusPort1), "")
        mydebug.message("a", "main.RadiusPort2=" & CStr(RadiusPort2), "")
        mydebug.message("a", "main.ServerTimeout(Milliseconds)=" & CStr(ServerTimeout), "")
        mydebug.message("a", "main.ServerRetry=" & CStr(ServerRetry), "")
        mydebug.message("a", "main.sRadiusStringEncoding=" & sRadiusStringEncoding, "")
        mydebug.message("a", "main.Dratavan_URI=" & Dratavan_URI, "")
        mydebug.message("a", "main.Allow_http=" & allow_http, "")
        mydebug.message("a", "main.Pass Pin=", CStr(passpin))
        mydebug.message("a", "main.DefaultDomain=" & sDefaultDomain, "")
        mydebug.message("a", "main.Redirecthttp=" & CStr(RedirectHttp), "")
        mydebug.message("a", "main.FingerPrint=" & CStr(bFingerPrint), "")
        mydebug.message("a", "main.SkipHostCheck=" & CStr(bSkipHostCheck), "")
        mydebug.message("a", "main.UserIDMustNotInclude=" & sUserIDMustNotInclude, "")
        mydebug.message("a", "main.CookieDomain=" & sCookieDomain, "")
        mydebug.message("a", "main.CookieExcludeHttpOnly=" & CStr(bCookieExcludeHttpOnly), "")

        Dim sHttp As String
        If CBool(allow_http) = True Then
            sHttp = "http://"
            sSecure = ""
        Else
            sHttp = "https://"
            sSecure = ""
        End If

        Dim intReturn As Integer
        Dim passcode As String = ""
        ' CONTENT_LENGTH sets how many Console.Read calls make up the body. Each value read
        ' becomes one character through Chr, so a request with length 0 leaves sPostData empty.
        Dim CONTENT_LENGTH As Integer = CInt(Environ("CONTENT_LENGTH"))
        Dim intIndex As Integer
        mydebug.message("a", "main.CONTENT_LENGTH=" & CStr(CONTENT_LENGTH), "")

        sPostData = ""

        For intIndex = 1 To CONTENT_LENGTH
            intReturn = Console.Read

            sPostData = sPostData & Chr(intReturn)
        Next

        mydebug.message("a", "main.POST Data=", sPostData)

        Dim HTTP_COOKIE As String = ""
        Dim sCookieName As String
        HTTP_COOKIE = Environ("HTTP_COOKIE")
        mydebug.message("a", "main.HTTP_COOKIE " & HTTP_COOKIE, "")

        Dim myCookies() As String
        Dim sCookie As String
        Dim LorviLin4 As String = ""

        ' The Cookie header is split on ";". A name is accepted with or without one leading space,
        ' because browsers separate cookies with "; ". The value is everything after the first =,
        ' so "LorviLin4=a=1&redirect=x" keeps "a=1&redirect=x". LorviLin4 holds the query string
        ' saved when the login form was served.
        If (HTTP_COOKIE <> "") Then
            myCookies = Split(HTTP_COOKIE, ";")
            For Each sCookie In myCookies
                If sCookie = "" Or sCookie = " " Then
                    Continue For
                End If
                sCookieName = Left(sCookie, InStr(sCookie, "=") - 1)
                If sCookieName = "LorviLin4" Or sCookieName = " LorviLin4" Then
                    LorviLin4 = Mid(sCookie, InStr(sCookie, "=") + 1)
                End If
            Next
        End If
        mydebug.message("a", "main.LorviLin4=" & LorviLin4, "")
        sQueryString = ""

        sQueryString = Environ("QUERY_STRING")
        mydebug.message("a", "main.QUERY_STRING=" & sQueryString, "")
        Dim https As String
        https = Environ("HTTPS")


        mydebug.message("a", "main.HTTPS=" & https, "")

        Dim sOutput As String
        ' With RedirectHttp on, a plain HTTP request answers with a page that sends the browser on
        ' to an HTTPS address. With it off, the same request gets an error page.
        If RedirectHttp = True Then
            If (https = "off" And allow_http = False) Then
                mydebug.message("a", "main.http redirect required, sending redirect", "")

                Dim redirectURL As String
                ' The target is the redirect parameter up to the next &. It is not URL-decoded
                ' before the locality check.
                redirectURL = Mid(sQueryString, InStr(sQueryString, "redirect=") + 9)
                If InStr(redirectURL, "&") > 0 Then
                    redirectURL = Left(redirectURL, InStr(redirectURL, "&") - 1)
                End If
                ' Any target that IsLocalRedirect rejects is replaced by the HTTPS root of
                ' SERVER_NAME, so this page only points at this server or the cookie domain.
                If Not IsLocalRedirect(redirectURL) Then
                    redirectURL = "https://" & Environ("SERVER_NAME") & "/"
                End If
                mydebug.message("a", "main.redirect URL=" & redirectURL, "")

                ' ReplaceVar escapes quotes and angle brackets in both values before they go into
                ' redirecthttps.htm.
                sOutput = getfile(sHtmlDir & "\redirecthttps.htm")
                sOutput = ReplaceVar(sOutput, "$MESSAGE$", "Redirecting To HTTPS, Please Wait")
                sOutput = ReplaceVar(sOutput, "$REDIRECT$", redirectURL)
                ' CGI response format: header lines end in CRLF, and an empty line separates them
                ' from the body.
                Console.Write("Content-Type: text/html; charset=UTF-8" & vbCrLf)
                Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf)
                Console.Write("X-Frame-Options: DENY" & vbCrLf)
                Console.Write(vbCrLf)
                mydebug.message("a", "main.Sending Redirecthttp.htm", "")
                Console.Write(sOutput)
                GoTo finish
            End If
        Else
            If (https = "off" And allow_http = False) Then
                mydebug.message("a", "main.http is not allowed and redirect to https is disabled", "")
                senderr("You must only connect via https as allow_http is set to false")
                GoTo finish
            End If
        End If

        Dim sKeyDB As String
        ' seiis.db holds the encrypted agent key. getkey builds the decryption key from the
        ' literal passed here.
        sKeyDB = getfile(Environ("windir") & "\seiis.db")

        sKey = getkey("r6b1bwTf9LE8cvt98cNt", sKeyDB)

        ' Guards every empty or failed result. When seiis.db is empty, getkey returns -1, which
        ' becomes the two-character string "-1" and fails this test.
        If Len(sKey) < 32 Then
            mydebug.message("a", "main.Failed to get Master key!", "")
            senderr("Failed to get IIS agent key from " & Environ("windir") & "\seiis.db")
            GoTo finish
        End If


        Dim sLogonName As String = ""
        Dim sUserID As String = ""
        Dim PasscodeOnly As String = ""
        Dim sSession As String = ""
        Dim Pin As String = ""
        Dim bValidSession As Boolean = False
        Dim Domain As String = ""
        Dim Custom1 As String = ""
        Dim Custom2 As String = ""
        Dim Custom3 As String = ""
        Dim Custom4 As String = ""
        Dim Custom5 As String = ""
        Dim Custom6 As String = ""
        Dim Custom7 As String = ""
        Dim Custom8 As String = ""
        Dim Custom9 As String = ""
        Dim UserIDOrig As String = ""

        ' Any non-empty query string is handled here as logout, basic auth or a login-form
        ' request. Only a request with no query string falls through to the posted-field parsing
        ' below.
        If Len(sQueryString) > 0 Then
            ' Logout returns logout.htm and expires the LorviLin login cookie.
            If (InStr(sQueryString, "action=logout")) > 0 Then
                mydebug.message("a", "Getting logout.htm Template", "")

                sOutput = getfile(sHtmlDir & "\logout.htm")

                Console.Write("Content-Type: text/html; charset=UTF-8" & vbCrLf)
                Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf)
                Console.Write("X-Frame-Options: DENY" & vbCrLf)
                Console.Write("Set-cookie: LorviLin= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)
                If (sCookieDomain.Length > 0) Then
                    ' A cookie set with a Domain attribute is a separate cookie from the host-only
                    ' one, so when CookieDomain is configured both must be expired.
                    Console.Write("Set-cookie: LorviLin= ; Domain=" & sCookieDomain & "; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)
                End If
                Console.Write(vbCrLf)
                mydebug.message("a", "Sending logout.htm", "")
                Console.Write(sOutput)
                GoTo finish
            End If

            ' handle authbasic from apache
            '
            If (InStr(sQueryString, "authbasic")) > 0 Then
                ' bGET False sends the later lookups of redirect, ip and dir to the query string
                ' rather than the LorviLin4 cookie, and selects accessdeniedbasic.htm on failure.
                bGET = False
                ' Authorize=Basic YWRtaW46cGFzc3dvcmQ=
                Dim sIncomingAuth As String = Mid(sQueryString, InStr(sQueryString, "&auth=") + 6)

                mydebug.message("a", "Auth From URL=", sIncomingAuth)

                Dim sAuthType As String = Left(sIncomingAuth, 5)
                If (sAuthType <> "Basic" And sAuthType <> "BASIC" And sAuthType <> "basic") Then
                    mydebug.message("a", "Auth Header doesn't have Basic Authentication", "")
                    senderr("Your Browser Must only Send a HTTP 401 Basic authentication request")
                    GoTo finish
                End If

                ' Everything after the first space of the auth value is Base64-decoded as ASCII.
                ' The prefix test above accepts only the three casings listed.
                sAuthType = Mid(sIncomingAuth, InStr(sIncomingAuth, " ") + 1)
                Dim bucket As Byte() = Convert.FromBase64String(sAuthType)
                Dim sDecodedLogon As String = System.Text.Encoding.ASCII.GetString(bucket)
                mydebug.message("a", "Decoded Logon Data=", sDecodedLogon)

                If InStr(sDecodedLogon, ":") = 0 Then
                    mydebug.message("a", "Failed To decode UserID & Passcode, No : found", "")
                    senderr("Failed To decode UserID & Passcode From Authorization Header")
                    GoTo finish
                End If

                ' The split is at the first colon, so a passcode may contain colons: decoded text
                ' "user1:ab:cd" gives user "user1" and passcode "ab:cd".
                sUserID = Left(sDecodedLogon, InStr(sDecodedLogon, ":") - 1)
                passcode = Mid(sDecodedLogon, InStr(sDecodedLogon, ":") + 1)
                GoTo processuser
            End If

            ' This is a plain GET for the login form. bGET stays True through the posted round
            ' that follows.
            bGET = True
            ' Only "&dir=" is matched, so dir cannot be the first query parameter.
            If (InStr(sQueryString, "&dir=") > 0) Then


                Dim q As String = Mid(sQueryString, InStr(sQueryString, "&dir=") + 5)
                If (InStr(q, "&") > 0) Then
                    q = Left(q, InStr(q, "&") - 1)
                End If
                mydebug.message("a", "Web Template from Query String=" & q, "")

                If q.Contains("..") OrElse q.Contains(":") Then
                    mydebug.message("a", "Web Template has invalid characters", "")
                Else
                    ' GetDirectoryName drops the last folder of the configured path and the dir
                    ' value takes its place. For example, "C:\web\tpl\default" with dir=blue
                    ' becomes "C:\web\tpl\blue". A value containing ".." or ":" is refused and the
                    ' configured folder stays.
                    sHtmlDir = System.IO.Path.GetDirectoryName(sHtmlDir)
                    sHtmlDir = sHtmlDir & "\" & q
                    mydebug.message("a", "Web Template Directory Updated To=" & sHtmlDir, "")
                End If
            End If

            mydebug.message("a", "Getting auth.htm Template", "")
            Dim sAuthHtml As String
            sAuthHtml = getfile(sHtmlDir & "\auth.htm")
            ' getfile returns an empty result when the template is missing or unreadable, so an
            ' empty template is treated as a failure.
            If (sAuthHtml = "") Then
                mydebug.message("a", "Error, Failed to get auth.htm template file ", "")
                senderr("Error, Failed to open " & sHtmlDir & "\auth.htm template file")
                GoTo finish
            End If

            ' username and userid both prefill the form. userid is read second, so it wins when
            ' both are present. Each value runs to the next & and is URL-decoded.
            If (InStr(sQueryString, "&username=") > 0) Then
                Dim sTmp As String
                sTmp = Mid(sQueryString, InStr(sQueryString, "&username=") + 10)
                If (InStr(sTmp, "&") > 0) Then
                    sTmp = Left(sTmp, InStr(sTmp, "&") - 1)
                End If

                sUserID = seURLDecode(sTmp)
            End If

            If (InStr(sQueryString, "&userid=") > 0) Then
                Dim sTmp As String
                sTmp = Mid(sQueryString, InStr(sQueryString, "&userid=") + 8)
                If (InStr(sTmp, "&") > 0) Then
                    sTmp = Left(sTmp, InStr(sTmp, "&") - 1)
                End If

                sUserID = seURLDecode(sTmp)
            End If

            ' An invalid user ID is blanked instead of refused, so the form still renders, just
            ' without a prefilled name.
            If Not (ValidateUserID(sUserID, sUserIDMustNotInclude)) Then
                sUserID = ""
            End If

            mydebug.message("a", "User Name from Query String=" & sUserID, "")
            sAuthHtml = ReplaceVar(sAuthHtml, "$USERID$", sUserID)
            sAuthHtml = ReplaceVar(sAuthHtml, "$SERVERURL$", "http://" & SecurityServer1 & "/secenrol")

            Dim sCookie2 As String
            ' The whole query string is stored in LorviLin4. The posted form that follows has no
            ' query string, so the redirect, ip and dir values are recovered from this cookie.
            sCookie2 = "LorviLin4=" & sQueryString

            mydebug.message("a", "Sending Cookie " & sCookie2, "")

            Console.Write("Content-Type: text/html; charset=UTF-8" & vbCrLf)
            Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf)
            Console.Write("X-Frame-Options: DENY" & vbCrLf)
            ' sSecure is still empty here because only create_cookie sets it.
            Console.Write("Set-cookie:" & sCookie2 & "; path=/; " & sSecure & vbCrLf)
            Console.Write(vbCrLf)

            mydebug.message("a", "Sending auth.htm, UserID & Passcode Request", "")
            Console.Write(sAuthHtml)
            GoTo finish
        End If

        ' The posted-form path. Field names match case-sensitively and in upper case.
        bGET = True
        Dim sPostFields() As String
        Dim sPostField As String

        sPostFields = Split(sPostData, "&")

        For Each sPostField In sPostFields
            mydebug.message("a", "Processing query loop start...", "")
            ' Splitting on = happens before URL-decoding, so an encoded %3D survives in a value
            ' while a raw = cuts it short: "SESSION=ab=cd" gives "ab".
            Dim parts() As String = sPostField.Split("=")
            Dim field As String = parts(0)
            Dim value As String = IIf(parts.Length > 1, parts(1), String.Empty)
            value = seURLDecode(value)
            If field <> "PIN" Then
                mydebug.message("a", " - '" & field & "' = '" & value & "'", "")

            Else
                mydebug.message("a", " - '" & field & "' = ", value)
            End If
            Select Case field
                Case "USERID"
                    sUserID = value
                    UserIDOrig = sUserID
                    mydebug.message("a", "UserID=" & sUserID, "")
                Case "PIN"
                    Pin = value
                    mydebug.message("a", "Pin=", Pin)
                ' ENCRYPTPIN is the $PINENCRYPT$ value that the challenge page posts back.
                ' Decrypting it with sKey restores the pin from the first round, so the cookie and
                ' success page can still use it.
                Case "ENCRYPTPIN"
                    Dim EncryptPin As String = value
                    mydebug.message("a", "Encrypted Pin=" & EncryptPin, "")
                    If (EncryptPin <> "") Then
                        Pin = aes.DecryptStrStr(EncryptPin, sKey, False)
                    End If
                    mydebug.message("a", "Decrypted Pin=", Pin)
                Case "PASSCODEONLY"
                    PasscodeOnly = value
                    mydebug.message("a", "PasscodeOnly=" & PasscodeOnly, "")
                ' PINPASSCODE carries pin and passcode together. The pin is everything but the
                ' last six characters, so "1234987654" gives pin "1234".
                Case "PINPASSCODE"
                    passcode = value
                    Pin = Left(passcode, Len(passcode) - 6)
                    mydebug.message("a", "Passcode=", passcode)
                ' A non-empty SESSION marks this post as the answer to a RADIUS challenge. Its
                ' value is sent back to the server as sPassState.
                Case "SESSION"
                    sSession = value
                    If sSession <> "" Then bValidSession = True
                    mydebug.message("a", "SessionKey=" & sSession, "")
                Case "DOMAIN"
                    Domain = value
                    mydebug.message("a", "Domain=" & Domain, "")
                Case "CUSTOM1"
                    Custom1 = value
                    mydebug.message("a", "Custom1=" & Custom1, "")
                Case "CUSTOM2"
                    Custom2 = value
                    mydebug.message("a", "Custom2=" & Custom2, "")
                Case "CUSTOM3"
                    Custom3 = value
                    mydebug.message("a", "Custom3=" & Custom3, "")
                Case "CUSTOM4"
                    Custom4 = value
                    mydebug.message("a", "Custom4=" & Custom4, "")
                Case "CUSTOM5"
                    Custom5 = value
                    mydebug.message("a", "Custom5=" & Custom5, "")
                Case "CUSTOM6"
                    Custom6 = value
                    mydebug.message("a", "Custom6=" & Custom6, "")
                Case "CUSTOM7"
                    Custom7 = value
                    mydebug.message("a", "Custom7=" & Custom7, "")
                Case "CUSTOM8"
                    Custom8 = value
                    mydebug.message("a", "Custom8=" & Custom8, "")
                Case "CUSTOM9"
                    Custom9 = value
                    mydebug.message("a", "Custom9=" & Custom9, "")
                Case "USERIDORIG"
                    UserIDOrig = value
                    mydebug.message("a", "UserIDOrig=" & UserIDOrig, "")
                Case "LORVILIN4"
                    LorviLin4 = value

            End Select
        Next

        ' Without PINPASSCODE, the passcode is built here. In a challenge round only PASSCODEONLY
        ' is sent; otherwise the pin is prepended, so "1234" and "987654" give "1234987654".
        If passcode = "" Then
            If bValidSession = True Then
                passcode = PasscodeOnly
                mydebug.message("a", "Passcode=" & passcode, "")
            Else
                passcode = Pin & PasscodeOnly
                mydebug.message("a", "Passcode=", passcode)
            End If
        End If

' Shared by the basic-auth path and the posted-form path. It is re-entered after a selected domain
' is appended, so the 50-character limit in ValidateUserID then applies to the longer
' "user@domain" form.
processuser:
        ' If we got one - check for default domain
        If Not (ValidateUserID(sUserID, sUserIDMustNotInclude)) Then
            ' this user name is invalid
            sUserID = ""
            UserIDOrig = ""
            GoTo badpasscode
        End If

        ' Validate each User Input, change limits here
        If (Pin.Length > 64) Then
            mydebug.message("a", "Input from Pin is too long max is 64", "")
            GoTo badpasscode
        End If
        If (PasscodeOnly.Length > 50) Then
            mydebug.message("a", "Input from Passcode is too long max is 50", "")
            GoTo badpasscode
        End If
        If (sSession.Length > 54) Then
            mydebug.message("a", "Input from SessionKey is too long max is 54", "")
            GoTo badpasscode
        End If
        If (Domain.Length > 40) Then
            mydebug.message("a", "Input from Domain is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom1.Length > 40) Then
            mydebug.message("a", "Input from Custom1 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom2.Length > 40) Then
            mydebug.message("a", "Input from Custom2 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom3.Length > 40) Then
            mydebug.message("a", "Input from Custom3 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom4.Length > 40) Then
            mydebug.message("a", "Input from Custom4 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom5.Length > 40) Then
            mydebug.message("a", "Input from Custom5 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom6.Length > 40) Then
            mydebug.message("a", "Input from Custom6 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom7.Length > 40) Then
            mydebug.message("a", "Input from Custom7 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom8.Length > 40) Then
            mydebug.message("a", "Input from Custom8 is too long max is 40", "")
            GoTo badpasscode
        End If
        If (Custom9.Length > 40) Then
            mydebug.message("a", "Input from Custom9 is too long max is 40", "")
            GoTo badpasscode
        End If


        If (InStr(sUserID, "\")) = 0 And (InStr(sUserID, "@")) = 0 Then
            If sDefaultDomain <> "" Then
                ' we have a default domain, add it to the UserID
                sUserID = sUserID & "@" & sDefaultDomain
                mydebug.message("a", "Appending default domain to UserID, New UserID=" & sUserID, "")
            Else
                ' no domain in the UserID, use the selected Domain
                If Domain <> "" Then
                    ' Jumping back revalidates the new ID. It now contains "@", so the second pass
                    ' takes the Else branch and cannot loop again.
                    sUserID = sUserID & "@" & Domain
                    mydebug.message("a", "Appending selected domain to UserID, New UserID=" & sUserID, "")
                    GoTo processuser
                End If
            End If

        Else


            If bSyncSessionLength Then
                mydebug.message("a", "Checking if entered domain matches " & sDefaultDomain, "")
                Dim strUserDomain As String
                If InStr(sUserID, "@") > 0 Then

                    strUserDomain = sUserID.Substring(sUserID.IndexOf("@") + 1)
                    If strUserDomain <> sDefaultDomain Then
                        mydebug.message("a", "UserID is not in the default domain " & sDefaultDomain, "")
                        senderr("UserID must be in the domain " & sDefaultDomain & " Try Using " & Left(sUserID, InStr(sUserID, "@") - 1) & "@" & sDefaultDomain)
                        GoTo finish
                    End If
                Else
                    strUserDomain = sUserID.Substring(0, sUserID.IndexOf("\"))
                    If strUserDomain <> sDefaultDomain Then
                        mydebug.message("a", "UserID is not in the default domain " & sDefaultDomain, "")
                        senderr("UserID must be in the domain " & sDefaultDomain & " Try Using " & Mid(sUserID, InStr(sUserID, "\") + 1) & "@" & sDefaultDomain)
                        GoTo finish
                    End If
                End If
            End If
        End If

        ' The template folder is chosen again for the result page. The posted-form path reads dir
        ' from the saved LorviLin4 query string and basic auth reads it from the live one; both
        ' get the same ".." and ":" check.
        Dim sWebTemplateDir As String = Nothing
        If bGET Then
            If (InStr(LorviLin4, "&dir=") > 0) Then
                mydebug.message("a", "Getting Web Template Dir from Cookie", "")
                sWebTemplateDir = Mid(LorviLin4, InStr(LorviLin4, "&dir=") + 5)
            End If
        Else
            If (InStr(sQueryString, "&dir=") > 0) Then
                mydebug.message("a", "Getting Web Template Dir from query string", "")
                sWebTemplateDir = Mid(sQueryString, InStr(sQueryString, "&dir=") + 5)
            End If
        End If

        If sWebTemplateDir IsNot Nothing Then
            If (InStr(sWebTemplateDir, "&") > 0) Then
                sWebTemplateDir = Left(sWebTemplateDir, InStr(sWebTemplateDir, "&") - 1)
            End If
            mydebug.message("a", "Web Template:" & sWebTemplateDir, "")
            If sWebTemplateDir.Contains("..") OrElse sWebTemplateDir.Contains(":") Then
                mydebug.message("a", "Web Template has invalid characters", "")
            Else
                sHtmlDir = System.IO.Path.GetDirectoryName(sHtmlDir)
                sHtmlDir = sHtmlDir & "\" & sWebTemplateDir
                mydebug.message("a", "Web Template Directory Updated To=" & sHtmlDir, "")
            End If
        End If


        ' seradius inherits the debug settings and string encoding, so its messages land in the
        ' same log.
        Dim sc As New seradius
        sc.bDebug = mydebug.bDebug
        sc.sDebugFile = mydebug.sDebugFile
        sc.sEncoding = sRadiusStringEncoding
        ' Empty except in a challenge round, where it carries the SESSION value back as the RADIUS
        ' state.
        sc.sPassState = sSession  ' nothing from post data
        Dim sIP As String = System.Environment.GetEnvironmentVariable("REMOTE_ADDR")
        ' The IPv6 loopback is reported as the IPv4 loopback in the calling station ID.
        If sIP = "::1" Then sIP = "127.0.0.1"
        sc.sCallingStationID = sIP
        sc.sServerAddress = SecurityServer1
        sc.iPort = RadiusPort1
        sc.sSharedSecret = SharedSecret1
        sc.iTimeout = ServerTimeout
        Dim answer As String = ""
        ' The reply is text compared exactly against the strings below, including their spelling.
        answer = sc.Send(sUserID, passcode)
        mydebug.message("a", "Radius returned:" & answer, "")
        ' Failover to the second server happens only on this exact timeout reply, and only when
        ' SecurityServer2 is configured. Any other error is not retried.
        If (answer = "ERR,Connection Timed Out" And SecurityServer2 <> "") Then
            sc.sServerAddress = SecurityServer2
            sc.iPort = RadiusPort2
            sc.sSharedSecret = SharedSecret2
            sc.iTimeout = ServerTimeout
            answer = ""
            answer = sc.Send(sUserID, passcode)
        End If
        Dim sLogonAns As String
        ' RADIUS replies map to AUTHOK, SESSION or DENIED. Any other reply gets an error page
        ' naming the last server tried. DENIED matches neither branch below, so it reaches the
        ' access-denied page.
        If answer = "OK,Access Accepted" Then
            sLogonAns = "OK,AUTHOK"
        ElseIf answer = "OK,Access Challange" Then
            sLogonAns = "OK,SESSION"
        ElseIf answer = "OK,Access Denied" Then
            sLogonAns = "OK,DENIED"
        Else
            mydebug.message("a", "Error, Server returned " & answer, "")
            senderr("security server " & sc.sServerAddress & " responded with Error Message " & answer)
            GoTo finish
        End If
        ' The text after the first comma, so "OK,AUTHOK" gives "AUTHOK".
        Dim sAns As String = Mid(sLogonAns, InStr(sLogonAns, ",") + 1)

        If Left(sAns, 6) = "AUTHOK" Then
            mydebug.message("a", "----- AUTHENTICATION OK ------", "")

            Dim sAdmin As String = Mid(sAns, InStr(sAns, ",") + 1)
            mydebug.message("a", "Admin status=" & sAdmin, "")


            Dim sTmp As String

            ' On the posted-form path the redirect value runs to the end of the saved cookie
            ' string and is not cut at &, so parameters after redirect= stay part of it. Basic
            ' auth cuts it at the next &.
            If bGET Then
                sTmp = Mid(LorviLin4, InStr(LorviLin4, "redirect=") + 9)
                mydebug.message("a", "Redirect URI from lorviLin4 Cookie=" & sTmp, "")
            Else
                sTmp = Mid(sQueryString, InStr(sQueryString, "redirect=") + 9)
                sTmp = Left(sTmp, InStr(sTmp, "&") - 1)
                mydebug.message("a", "Redirect URI from QueryString=" & sTmp, "")
            End If


            Dim ip As String = ""

            ' The ip value, read up to the next &, goes into the cookie when create_cookie
            ' includes an IP field.
            If bGET Then
                If (InStr(LorviLin4, "&ip=") > 0) Then
                    ip = Mid(LorviLin4, InStr(LorviLin4, "ip=") + 3)
                    ip = Left(ip, InStr(ip, "&") - 1)
                    mydebug.message("a", "IP address from LorviLin4 Cookie=" & ip, "")
                End If
            Else
                If (InStr(sQueryString, "&ip=") > 0) Then
                    ip = Mid(sQueryString, InStr(sQueryString, "ip=") + 3)
                    ip = Left(ip, InStr(ip, "&") - 1)
                    mydebug.message("a", "IP address from QueryString=" & ip, "")
                End If
            End If
            ' The suffix is matched without regard to case. The trimming below shortens the pin
            ' before it reaches the cookie, TMPPIN and the success page.
            If Right(Pin.ToLower, 8) = "-nfconly" Then
                mydebug.message("a", "-nfconly found on the end of passcode, stripping and setting nfconly flag", "")
                Pin = Left(Pin, Pin.Length - 8)
                Pin = Left(Pin, Pin.Length - 12)
            End If
            ' The LorviLin4 helper cookie is expired now that login succeeded, before the LorviLin
            ' cookie is issued.
            Console.Write("Set-cookie: LorviLin4= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)

            ' create_cookie writes its Set-cookie line straight to the output, so it must run
            ' before the blank line that ends the headers.
            create_cookie(sUserID, Pin, ip)

            ' TMPPIN carries the pin as plain cookie text. By now create_cookie has set sSecure
            ' from HTTPS.
            If passpin = True Then
                mydebug.message("a", "sending cookie TMPPIN=" & Pin, "")
                Console.Write("Set-cookie: TMPPIN=" & Pin & "; path=/; " & sSecure & vbCrLf)
            End If

            Console.Write("Content-Type: text/html; charset=UTF-8" & vbCrLf)
            Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf)
            Console.Write("X-Frame-Options: DENY" & vbCrLf)
            Console.Write(vbCrLf)
            ' passcodeok.htm placeholders are filled below with escaped values from ReplaceVar.
            sOutput = getfile(sHtmlDir & "\passcodeok.htm")
            If (sOutput = "") Then
                mydebug.message("a", "Error, Failed to get passcodeok.htm template file ", "")
                senderr("Error, Failed to open " & sHtmlDir & "\passcodeok.htm template file")
                GoTo finish
            End If

            mydebug.message("a", "setting up passcodeok.htm with Redirect=" & sTmp, "")
            sOutput = ReplaceVar(sOutput, "$REDIRECT$", sTmp)


            Dim sValue2 As String
            sValue2 = System.Uri.EscapeDataString(sTmp)
            mydebug.message("a", "setting up passcodeok.htm with RedirectEnc=" & sValue2, "")
            sOutput = ReplaceVar(sOutput, "$REDIRECTENC$", sValue2)

            Dim sPath As String
            Dim uri As New System.Uri(sTmp)

            sPath = uri.AbsolutePath
            mydebug.message("a", "setting up passcodeok.htm with RedirectPath=" & sPath, "")
            sOutput = ReplaceVar(sOutput, "$REDIRECTPATH$", sPath)
            sPath = System.Uri.EscapeDataString(sPath)
            mydebug.message("a", "setting up passcodeok.htm with RedirectPathEnc=" & sPath, "")
            sOutput = ReplaceVar(sOutput, "$REDIRECTPATHENC$", sPath)


            mydebug.message("a", "setting up passcodeok.htm with UserID=" & sUserID, "")
            sOutput = ReplaceVar(sOutput, "$USERID$", sUserID)
            mydebug.message("a", "setting up passcodeok.htm with Password=", Pin)
            sOutput = ReplaceVar(sOutput, "$PASSWORD$", Pin)
            mydebug.message("a", "setting up passcodeok.htm with Domain=" & Domain, "")
            sOutput = ReplaceVar(sOutput, "$DOMAIN$", Domain)
            mydebug.message("a", "setting up passcodeok.htm with Custom1=" & Custom1, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM1$", Custom1)
            mydebug.message("a", "setting up passcodeok.htm with Custom2=" & Custom2, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM2$", Custom2)
            mydebug.message("a", "setting up passcodeok.htm with Custom3=" & Custom3, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM3$", Custom3)
            mydebug.message("a", "setting up passcodeok.htm with Custom4=" & Custom4, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM4$", Custom4)
            mydebug.message("a", "setting up passcodeok.htm with Custom5=" & Custom5, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM5$", Custom5)
            mydebug.message("a", "setting up passcodeok.htm with Custom6=" & Custom6, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM6$", Custom6)
            mydebug.message("a", "setting up passcodeok.htm with Custom7=" & Custom7, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM7$", Custom7)
            mydebug.message("a", "setting up passcodeok.htm with Custom8=" & Custom8, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM8$", Custom8)
            mydebug.message("a", "setting up passcodeok.htm with Custom9=" & Custom9, "")
            sOutput = ReplaceVar(sOutput, "$CUSTOM9$", Custom9)

            ' The body goes to raw standard output through a UTF-8 writer. Close flushes it, so it
            ' must come after all headers written with Console.Write.
            Dim strWriter As New System.IO.StreamWriter(Console.OpenStandardOutput(), System.Text.Encoding.UTF8)
            strWriter.Write(sOutput)
            strWriter.Close()
        ElseIf Left(sAns, 7) = "SESSION" Then
            mydebug.message("a", "----- REAL TIME 2ND AUTH REQUIRED ------", "")

            ' The server's new state replaces the posted SESSION and comes back in the next post
            ' as SESSION.
            sSession = sc.sState

            mydebug.message("a", "SessionKey=" & sSession, "")

            Dim sPasscodePrompt As String
            sPasscodePrompt = sc.sReplyMessage
            mydebug.message("a", "Passcode Prompt=" & sPasscodePrompt, "")
            ' CR and LF are removed so the ciphertext fits on one line inside the page.
            Dim sPass As String = aes.EncryptStrStr(Pin, sKey, False)
            sPass = Replace(sPass, vbCr, "")
            sPass = Replace(sPass, vbLf, "")
            mydebug.message("a", "Encrypted Password=" & sPass, "")

            ' Output
            Console.Write("Content-Type: text/html; charset=UTF-8" & vbCrLf)
            Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf)
            Console.Write("X-Frame-Options: DENY" & vbCrLf)
            Console.Write(vbCrLf)
            Dim sOut As String
            sOut = getfile(sHtmlDir & "\realtime.htm")

            Dim strWriter As System.IO.StreamWriter

            ' The form's posted fields are parsed by the loop above: $SESSION$ returns as SESSION
            ' and $PINENCRYPT$ as ENCRYPTPIN.
            sOut = ReplaceVar(sOut, "$SESSION$", sSession)
            sOut = ReplaceVar(sOut, "$USERID$", sUserID)
            sOut = ReplaceVar(sOut, "$PINENCRYPT$", sPass)
            sOut = ReplaceVar(sOut, "$DOMAIN$", Domain)
            sOut = ReplaceVar(sOut, "$CUSTOM1$", Custom1)
            sOut = ReplaceVar(sOut, "$CUSTOM2$", Custom2)
            sOut = ReplaceVar(sOut, "$CUSTOM3$", Custom3)
            sOut = ReplaceVar(sOut, "$CUSTOM4$", Custom4)
            sOut = ReplaceVar(sOut, "$CUSTOM5$", Custom5)
            sOut = ReplaceVar(sOut, "$CUSTOM6$", Custom6)
            sOut = ReplaceVar(sOut, "$CUSTOM7$", Custom7)
            sOut = ReplaceVar(sOut, "$CUSTOM8$", Custom8)
            sOut = ReplaceVar(sOut, "$CUSTOM9$", Custom9)
            sOut = ReplaceVar(sOut, "$USERIDORIG$", UserIDOrig)
            sOut = ReplaceVar(sOut, "$PROMPT$", sPasscodePrompt)
            ' seradius decides whether the response box is shown: hidden when bHideEntryBox is
            ' set, a password input otherwise.
            If (sc.bHideEntryBox) Then
                sOut = ReplaceVar(sOut, "$PROMPTTYPE$", "hidden")
            Else
                sOut = ReplaceVar(sOut, "$PROMPTTYPE$", "password")
            End If
            strWriter = New System.IO.StreamWriter(Console.OpenStandardOutput(), System.Text.Encoding.UTF8)
            strWriter.Write(sOut)
            strWriter.Close()
        Else


' Reached through the DENIED reply and through each validation GoTo. Values blanked before the
' jump show as empty on the page.
badpasscode:            ' bad passcode jump here if sUserID corrupt, etc. empty vars above


            mydebug.message("a", "----- BAD PASSCODE ------", "")


            ' The posted-form path shows accessdenied.htm with the user ID as originally typed.
            ' Basic auth shows accessdeniedbasic.htm instead.
            If bGET Then
                mydebug.message("a", "accessdenied.Getting accessdenied.htm Template", "")
                sOutput = getfile(sHtmlDir & "\accessdenied.htm")
                If (sOutput = "") Then
                    mydebug.message("a", "Error, Failed to get accessdenied.htm template file ", "")
                    senderr("Error, Failed to open " & sHtmlDir & "\accessdenied.htm template file")
                    GoTo finish
                End If
                sOutput = ReplaceVar(sOutput, "$USERID$", UserIDOrig)
                sOutput = ReplaceVar(sOutput, "$SERVERURL$", "http://" & SecurityServer1 & "/secenrol")

            Else
                mydebug.message("a", "accessdenied.Getting accessdeniedbasic.htm Template", "")
                sOutput = getfile(sHtmlDir & "\accessdeniedbasic.htm")

                Dim sTmp As String
                sTmp = Mid(sQueryString, InStr(sQueryString, "redirect=") + 9)
                sTmp = Left(sTmp, InStr(sTmp, "&") - 1)

                ' $RETRY$ is filled with Replace plus HtmlEncode rather than ReplaceVar, so
                ' ampersands in the redirect are encoded as well.
                sOutput = Replace(sOutput, "$RETRY$", HttpUtility.HtmlEncode(sTmp))

                ' The LorviLin4 cookie value is overwritten with the text "AccessDenied" on a
                ' failed basic-auth attempt.
                sName = "LorviLin4=AccessDenied"
                Console.Write("Set-cookie:" & sName & "; path=/; " & sSecure & vbCrLf)
            End If
            Console.Write("Content-Type: text/html; charset=UTF-8" & vbCrLf)
            Console.Write("X-Frame-Options: deny" & vbCrLf)
            Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf & vbCrLf)
            mydebug.message("a", "Sending acessdenied.htm", "")
            Dim strWriter2 As New System.IO.StreamWriter(Console.OpenStandardOutput(), System.Text.Encoding.UTF8)
            strWriter2.Write(sOutput)
            strWriter2.Close()

        End If
' Every path ends here. The "c" message closes the log entry opened at the start of Main.
finish:
        mydebug.message("c", "", "")
        Exit Sub

' Exit Sub above keeps the normal path out of this handler. Resume Next continues after whichever
' statement failed.
errhandle:
        If (Err.Number <> 0) Then
            mydebug.message("a", "---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Builds and sends the LorviLin login cookie. It holds colon-separated fields: URL-encoded
    ''' user ID, time, date, an optional IP and the AES-encrypted password, followed by an MD5 of
    ''' those fields with sKey appended. All three arguments are only read.
    ''' </summary>
    Private Function create_cookie(ByRef sUserID As String, ByRef sPassword As String, ByRef sIP As String) As String
        On Error GoTo errhandle
        ' URL-encoding turns a colon in the user ID into %3a, so it cannot shift the
        ' colon-separated fields.
        Dim sUserIDURL As String = seURLEncode(sUserID)
        Dim sCookie As String
        Dim sHash, sCookieData As String
        ' Line breaks are removed from the ciphertext so the cookie stays on one header line.
        Dim sPass As String = aes.EncryptStrStr(sPassword, sKey, False)
        mydebug.message("a", "Encrypted Password=" & sPass, "")
        sPass = Replace(sPass, vbCr, "")
        sPass = Replace(sPass, vbLf, "")
        sCookie = ""

        Dim sHour As String
        Dim sMinute As String
        Dim sTime As String
        Dim sMonth As String
        Dim sDay As String
        Dim sDate As String

        ' Each string part is compared numerically with 10 and zero-padded, so 9:05 gives "0905"
        ' and then "090500" with seconds fixed at zero.
        sHour = CStr(DatePart(DateInterval.Hour, TimeOfDay))
        If sHour < 10 Then sHour = "0" & sHour
        sMinute = CStr(DatePart(DateInterval.Minute, TimeOfDay))
        If sMinute < 10 Then sMinute = "0" & sMinute
        sTime = sHour & sMinute & "00"
        mydebug.message("a", "create_cookie.Time=" & sTime, "")

        sMonth = CStr(DatePart(DateInterval.Month, Today))
        If sMonth < 10 Then sMonth = "0" & sMonth
        sDay = CStr(DatePart(DateInterval.Day, Today))
        If sDay < 10 Then sDay = "0" & sDay
        ' The date reads day, month and a four-digit year.
        sDate = sDay & sMonth & CStr(DatePart(DateInterval.Year, Today))
        mydebug.message("a", "create_cookie.Date=" & sDate, "")

        ' The IP field is left out only when FingerPrint is false and SkipHostCheck is true. In
        ' every other case it is included.
        If bFingerPrint Or bSkipHostCheck = False Then
            sCookieData = sUserIDURL & ":" & sTime & ":" & sDate & ":" & sIP & ":" & sPass
        Else
            sCookieData = sUserIDURL & ":" & sTime & ":" & sDate & ":" & sPass
        End If
        mydebug.message("a", "create_cookie.Cookie Data=" & sCookieData, "")

        ' The MD5 covers the cookie fields followed by sKey, so a different key or any edited
        ' field changes the hash.
        sHash = HashMD5(sCookieData & sKey)
        mydebug.message("a", "create_cookie.Hash=" & sHash, "")
        sCookie = "LorviLin=" & sCookieData & ":" & sHash

        ' Sets the module-wide sSecure that Main reuses for TMPPIN, so the secure flag follows the
        ' HTTPS variable of this request.
        If Environ("HTTPS") = "off" Then
            sSecure = ""
        Else
            sSecure = " secure"
        End If

        Dim httpCookieOptions As String = " HttpOnly;"
        If bCookieExcludeHttpOnly Then
            httpCookieOptions = ""
        End If

        sCookie = "LorviLin=" & sCookieData & ":" & sHash

        ' With a cookie domain the cookie is shared across its subdomains; without one it is
        ' host-only.
        If (sCookieDomain.Length > 0) Then
            sCookie = sCookie & "; Domain=" & sCookieDomain
        End If

        ' Final form: "LorviLin=fields:hash; Domain=d; path=/; HttpOnly; secure", with Domain,
        ' HttpOnly and secure each present only when enabled.
        sCookie = sCookie & "; path=/;" & httpCookieOptions & sSecure

        mydebug.message("a", "create_cookie.Sending Cookie " & sCookie, "")
        Console.Write("Set-cookie:" & sCookie & vbCrLf)

' Normal execution also falls through to this label. Err.Number is 0 then, so nothing is logged.
errhandle:
        If (Err.Number <> 0) Then
            mydebug.message("a", "create_cookie.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Returns the input with a generated code appended. The code comes from two integers derived
    ''' from powers and joined with fixed text. All three arguments are only read.
    ''' </summary>
    Private Function obviscate(ByRef sKey As String) As String

        On Error GoTo errhandle
        Dim ManagedThreadId As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"

        Dim m As New mydebug
        Dim securcode As String = ""
        Dim pow = 8
        Dim pow1 As Double
        ' Each label block ends with a GoTo, so execution follows getpow1, secondpass, getpow2,
        ' addcodes, addsuffix, buildf2, getsquare, secondpasspart3, extendf3, buildresult rather
        ' than top to bottom.
        GoTo getpow1
secondpass:
        Dim f As Integer = pow1 - 45767944570396.0#
        pow = 50
        GoTo getpow2
addcodes:
        Dim f1 As Integer = pow1 - 1953124999999992.0#
        securcode = securcode & f.ToString & "dQKGDy" & f1.ToString & "anP2cp"
        GoTo addsuffix
buildf2:
        Dim f2 As String = "Gqj47hg"
        f2 = f2 & "£q568rPs47d"
        GoTo getsquare
secondpasspart3:
        Dim f3 As String = "egv6j98sxsq356hbw67jke"
        GoTo extendf3
buildresult:
        Dim f4 As String = securcode & f3 & f2 & "4%3fdgnrW!anP2cpbMKw!31SzJr3W,Gqj47hgD)+>DfREqdWaB£dsZ"
        ' Only the input and securcode make up the return value.
        obviscate = sKey & securcode

        Exit Function
getpow1:
        pow1 = 51 ^ pow
        GoTo secondpass
getsquare:
        pow1 = pow ^ 2
        GoTo secondpasspart3
addsuffix:
        securcode = securcode & "qgcanx"
        GoTo buildf2
getpow2:
        pow1 = pow ^ 9
        GoTo addcodes
extendf3:
        f3 = f3 & "3$c&)12Za|1@gs"
        GoTo buildresult
errhandle:
        If (Err.Number <> 0) Then
            m.message("a", "Main.obviscate.---------- WARNING ERROR " & Err.Description & Err.Number, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Reads a whole text file. Any failure, such as a missing file or no access, is logged and
    ''' resumed past, so the result is empty and callers test it against "".
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        On Error GoTo errhandle
        Dim mystreamreader As New System.IO.StreamReader(sFile)
        mydebug.message("a", "getfile.opening file " & sFile, "")
        Dim tmp As String
        tmp = mystreamreader.ReadToEnd()
        mystreamreader.Close()

        ' Falls through into errhandle, where a zero Err.Number does nothing.
        getfile = tmp
errhandle:
        If (Err.Number <> 0) Then
            mydebug.message("a", "getfile.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Decodes query and form values as UTF-8 and turns "+" into a space, so "a%40b+c" becomes "a@b
    ''' c". An error is logged and an empty result returned.
    ''' </summary>
    Public Function seURLDecode(ByRef StringToDecode As String) As String

        On Error GoTo errhandle

        Dim ManagedThreadId As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"

        Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")

        seURLDecode = HttpUtility.UrlDecode(StringToDecode, code)

        Exit Function

errhandle:

        If Err.Number <> 0 Then
            mydebug.message("a", ManagedThreadId & "seURLDecode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' The inverse of seURLDecode, using UTF-8: a space becomes "+", and "user1@corp" becomes
    ''' "user1%40corp".
    ''' </summary>
    Public Function seURLEncode(ByRef StringToEncode As String) As String

        On Error GoTo errhandle

        Dim ManagedThreadId As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"

        Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")

        seURLEncode = HttpUtility.UrlEncode(StringToEncode, code)

        Exit Function
errhandle:

        If Err.Number <> 0 Then
            mydebug.message("a", ManagedThreadId & "seURLEncode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Sends error.htm with $MESSAGE$ filled in. Without that template it sends the HTML-encoded
    ''' message alone. It writes its own header block, so it must be the first output of the
    ''' response. It reads the template from the current sHtmlDir, which a dir parameter may already
    ''' have moved.
    ''' </summary>
    Public Sub senderr(ByRef sMessage As String)
        On Error GoTo errhandle
        Dim sOutput As String


        sOutput = getfile(sHtmlDir & "\error.htm")
        If (sOutput = "") Then
            sOutput = HttpUtility.HtmlEncode(sMessage)
        Else
            sOutput = ReplaceVar(sOutput, "$MESSAGE$", sMessage)
        End If

        Console.Write("Content-Type: text/html; charset=UTF-8" & vbCrLf)
        Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf & vbCrLf)
        mydebug.message("a", "senderr.Sending error.htm", "")
        Console.Write(sOutput)
errhandle:
        If (Err.Number <> 0) Then
            mydebug.message("a", "senderr.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    Public Function ValidateUserID(ByVal sUserID As String, ByVal sUserIDMustNotInclude As String) As Boolean
        ' Limit checked before the character test. An empty user ID passes both tests.
        If sUserID.Length > 50 Then
            mydebug.message("a", "ValidateUserID: UserID is too long, max is 50", "")
            Return False
        End If
        If sUserIDMustNotInclude.Length = 0 Then sUserIDMustNotInclude = "/[]:;|=,+*?<>"
        For Each c As Char In sUserIDMustNotInclude
            If InStr(sUserID, c) > 0 Then
                mydebug.message("a", "ValidateUserID: UserID must not contain " & c, "")
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Decides whether a redirect target may be used: rooted relative paths, or http and https URLs
    ''' whose host is SERVER_NAME or lies within the cookie domain.
    ''' </summary>
    Private Function IsLocalRedirect(ByVal sUrl As String) As Boolean
        Dim u As System.Uri = Nothing
        ' Text that System.Uri cannot parse is rejected outright.
        If Not System.Uri.TryCreate(sUrl, System.UriKind.RelativeOrAbsolute, u) Then Return False
        If Not u.IsAbsoluteUri Then
            ' A relative target must start with one "/". "//" and "/\" are refused because
            ' browsers read them as a host name.
            Return sUrl.StartsWith("/") AndAlso Not sUrl.StartsWith("//") AndAlso Not sUrl.StartsWith("/\")
        End If
        ' Other schemes, such as javascript or ftp, are rejected even when parsed as absolute.
        If u.Scheme <> System.Uri.UriSchemeHttp AndAlso u.Scheme <> System.Uri.UriSchemeHttps Then Return False
        If String.Equals(u.Host, Environ("SERVER_NAME"), System.StringComparison.OrdinalIgnoreCase) Then Return True
        ' The login cookie is for the whole cookie domain, so its hosts are local too.
        Dim sDom As String = sCookieDomain.TrimStart("."c)
        Return sDom <> "" AndAlso (String.Equals(u.Host, sDom, System.StringComparison.OrdinalIgnoreCase) OrElse u.Host.EndsWith("." & sDom, System.StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Replaces every occurrence of name in str with value after escaping double quotes, "&lt;" and
    ''' "&gt;". For example, a"b&lt;c&gt; becomes a&amp;quot;b&amp;lt;c&amp;gt;. Ampersands are not
    ''' escaped, and none of the ByRef arguments is changed.
    ''' </summary>
    Public Function ReplaceVar(ByRef str As String, _
                               ByRef name As String, _
                               ByRef value As String) As String

        ' Fixed at True, so the escaping branch is the one that runs.
        Dim safe As Boolean = True
        Dim sResult As String = Nothing
        If safe Then
            Dim val As String = value
            val = Replace(val, """", "&quot;")
            val = Replace(val, "<", "&lt;")
            val = Replace(val, ">", "&gt;")
            sResult = Replace(str, name, val)
        Else
            sResult = Replace(str, name, value)
        End If
        Return sResult

    End Function

    ''' <summary>
    ''' Hashes the string with MD5 and returns 32 upper-case hex characters, two per byte.
    ''' </summary>
    Public Function HashMD5(ByVal sStringToHash As String) As String
        Dim UE As New System.Text.UnicodeEncoding
        Dim ByteSource() As Byte
        ' UnicodeEncoding hashes UTF-16 little-endian bytes, so the same text hashed as UTF-8
        ' elsewhere gives a different result.
        ByteSource = UE.GetBytes(sStringToHash)

        Dim Md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim ByteHash() As Byte
        ByteHash = Md5.ComputeHash(ByteSource)

        Dim sHash As String
        sHash = ""
        ' Bytes up to 15 get a leading zero, so 10 gives "0A" and 16 gives "10", keeping two
        ' characters per byte.
        For Each byt As Byte In ByteHash
            If byt > 15 Then
                sHash = sHash & Hex(byt)
            Else
                sHash = sHash & "0" & Hex(byt)
            End If
        Next
        sHash = sHash.ToUpper
        Return sHash
    End Function

    ''' <summary>
    ''' Extends sTmp through the same label sequence as obviscate to form a decryption key, then
    ''' decrypts the seiis.db contents with it. An empty database returns -1 instead.
    ''' </summary>
    Friend Function getkey(ByVal sTmp As String, ByVal sConfigDB As String) As String

        On Error GoTo errhandle

        Dim pow = 8
        Dim pow1 As Double
        ' Execution follows getpow1, secondpass, getpow2, addcodes, addsuffix, buildf2, getsquare,
        ' secondpasspart3, extendf3 and buildresult, each block jumping to the next.
        GoTo getpow1
secondpass:
        Dim f As Integer = pow1 - 45767944570396.0#
        pow = 50
        GoTo getpow2
addcodes:
        Dim f1 As Integer = pow1 - 1953124999999992.0#
        sTmp = sTmp & f.ToString & "dQKGDy" & f1.ToString & "anP2cp"
        GoTo addsuffix
buildf2:
        Dim f2 As String = "Gqj47hg"
        f2 = f2 & "£q568rPs47d"
        GoTo getsquare
secondpasspart3:
        Dim f3 As String = "egv6j98sxsq356hbw67jke"
        GoTo extendf3
buildresult:
        Dim f4 As String = sTmp & f3 & f2 & "4%3fdgnrW!anP2cpbMKw!31SzJr3W,Gqj47hgD)+>DfREqdWaB£dsZ"
        Dim sTmp2 As String = sConfigDB
        ' Only a non-empty database is decrypted.
        If Len(sTmp2) > 0 Then
            getkey = aes.DecryptStrStr(sTmp2, sTmp, False)
            Return getkey
        Else
            ' The Integer -1 is converted to the string "-1", which Main's 32-character check
            ' rejects.
            Return -1
        End If
getpow1:
        pow1 = 51 ^ pow
        GoTo secondpass
getsquare:
        pow1 = pow ^ 2
        GoTo secondpasspart3
addsuffix:
        sTmp = sTmp & "qgcanx"
        GoTo buildf2
getpow2:
        pow1 = pow ^ 9
        GoTo addcodes
extendf3:
        f3 = f3 & "3$c&)12Za|1@gs"
        GoTo buildresult

errhandle:
        If (Err.Number <> 0) Then
            mydebug.message("a", "getkey.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

End Module
