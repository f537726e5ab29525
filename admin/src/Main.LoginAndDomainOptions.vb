' Handles sign-in to the admin console and builds the domain drop-downs for its pages.
' authenticate works through the posted form fields in stages. A plain-HTTP request is redirected
' to HTTPS when HTTP is not allowed. An empty post gets the user ID page. A post with step=1 has
' its user ID checked and gets the password/passcode page. Any later post sends the combined
' secret to Authenticator, which grants one of four admin roles, asks for a real-time session
' challenge, or leads to an access-denied page. A successful login sets module-level role flags
' and sHelpdeskAdmin_DomainNumber, which ConstructDomainOptions and domainsetup read later to
' limit helpdesk admins to one domain unless multi-domain helpdesk is enabled.
Imports System.Web
Imports adminAPI
Imports System.Web.Script.Serialization
Imports System.Net.Mail

Imports System.IO
Imports System.DirectoryServices
Imports SerialNET

Partial Module Main

#Region "this version of authenticate is the correct way to do it using groupauthenticate function"
    Private Function authenticate(ByVal sPost As String) As Boolean
        ' Any runtime error goes to PROC_ERR, which logs it and resumes at the statement after the
        ' one that failed, so a failing step can still fall through to later pages and labels.
        On Error GoTo PROC_ERR
        'authenticate
        'PURPOSE: a) Gets Request.form values if coming from POST (not "").
        '         b) Calls authenticate with LDAPMODE returns false if session key has been set (_ when groups are being used). _
        '            Password will be blank unless resetting password or 2 step authentication is being used.
        '         c) If blank runs challenge (once only) which searches the domains in the directory. _
        '            When re-directed to secoidc.htm application displays user id prompt and sends form back to itself as a POST.
        '         d) OK,SESSION prompts user for extra information and re-sends back as next login.

        Dim sUserIDLetter As Char
        Dim sTmp As String
        Dim server_port As String = Environ("SERVER_PORT")
        mydebug.message("a", "authenticate.server port=" & server_port)
        ' Only port 443 counts as secure here; any other port, when HTTP is not allowed, gets the
        ' redirect page and a False result.
        If server_port <> "443" And AppEnvironment.bAllowhttp = False Then
            Dim sRedirect As String
            mydebug.message("a", "authenticate.http redirect required, sending redirect")
            If InStr(sAdminURL, "https") > 0 Then
                sRedirect = sAdminURL
            Else
                sRedirect = Replace(sAdminURL, "http", "https")
            End If
            mydebug.message("a", "authenticate.redirect URL=" & sAdminURL)
            PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "redirecthttps.htm", sUserID)
            PageHtml = Replace(PageHtml, "$REDIRECT$", sRedirect)
            mydebug.message("a", "authenticate.Sending Redirecthttp.htm")
            bDelCookie = True
            send_data(PageHtml)
            authenticate = False
            Exit Function
        End If

        ' The cookie is marked for deletion by default; only the four successful role branches
        ' below set bDelCookie back to False.
        bDelCookie = True

        'if posted only a userID and must send back html page asking for enter your password
        If sPost.Length > 0 Then GoTo PROC_22
' Sends the first-stage page with step 1 and an empty user ID. Invalid user IDs from the step-1
' checks below also return here.
PROC_21:
        mydebug.message("a", "authenticate.first authenticate phase, sending auth.html")
        sTmp = secommon.GetMultiDomainTemplate(sTemplate, "shared\login.html", sUserID)
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "auth.html", sUserID)
        PageHtml = sTmp.Replace("$CONTENT$", PageHtml)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STEP$", "1")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USERID$", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECENROLURL$", AppEnvironment.sURLSetpin)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VERSION$", AppEnvironment.sVersion)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ACCESSDENIED$", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MESSAGE$", "")
        send_data(PageHtml)
        authenticate = False
        GoTo PROC_EXIT
PROC_22:

        Dim auth As New Authenticator(envm)
        auth.bDebug = dratavan.mydebug.bDebug
        Dim sRemoteID As String = System.Environment.GetEnvironmentVariable("REMOTE_ADDR")
        If sRemoteID = "::1" Then
            sRemoteID = "127.0.0.1"
        End If
        auth.sRemoteID = sRemoteID
        auth.sRemoteIPAddress = "LocalHost"
        sRemoteIPAddress = "LocalHost"

        auth.log_CallingProcess = AuditLog.CallingProcess
        auth.bOnlyAllowThisDomain = False

        'if passcode exists then "login" user, check hotp
        Dim sLoginUserID As String = ""
        Dim sPassword As String = ""
        Dim sPasscode As String = ""
        Dim sStep As String = ""
        ' Parses an urlencoded body such as "userid=bob&step=1&PASSWORD=x" into fields. Key names
        ' must match exactly, including case. A later duplicate key overwrites an earlier one.
        If sPost.Length > 0 Then
            Dim sPostArr() As String
            If (InStr(sPost, "&")) > 0 Then
                sPostArr = Split(sPost, "&") 'secoidc
            Else
                ReDim sPostArr(0)
                sPostArr(0) = sPost 'secoidc
            End If

            For Each sTmp In sPostArr

                ' Entries that are blank, a single space or lack "=" are skipped; without this,
                ' Left would be asked for a negative length and raise an error.
                If sTmp = "" Or sTmp = " " Or InStr(sTmp, "=") = 0 Then
                    Continue For
                End If
                If Left(sTmp, InStr(sTmp, "=") - 1) = "userid" Then
                    sLoginUserID = Mid(sTmp, InStr(sTmp, "=") + 1)
                    ' userid, PASSWORD, PASSCODE and SESSION values are URL-decoded; step is
                    ' compared as posted.
                    sLoginUserID = seURLDecode(sLoginUserID)
                End If
                If Left(sTmp, InStr(sTmp, "=") - 1) = "step" Then
                    sStep = Mid(sTmp, InStr(sTmp, "=") + 1)
                End If
                If Left(sTmp, InStr(sTmp, "=") - 1) = "PASSWORD" Then
                    sPassword = Mid(sTmp, InStr(sTmp, "=") + 1)
                    sPassword = seURLDecode(sPassword)
                End If
                If Left(sTmp, InStr(sTmp, "=") - 1) = "PASSCODE" Then
                    sPasscode = Mid(sTmp, InStr(sTmp, "=") + 1)
                    sPasscode = seURLDecode(sPasscode)
                End If
                ' A SESSION field exists only when the real-time challenge page posts back. It
                ' gives the authenticator the key issued earlier and flags the request as the
                ' answer to that challenge.
                If Left(sTmp, InStr(sTmp, "=") - 1) = "SESSION" Then
                    auth.sSessionKey = Mid(sTmp, InStr(sTmp, "=") + 1)
                    auth.sSessionKey = seURLDecode(auth.sSessionKey)
                    auth.bRealTimePostChallenge = True
                End If
            Next
        End If
        mydebug.message("a", "authenticate.userID=" & sLoginUserID)
        mydebug.message("a", "authenticate.sStep=" & sStep)
        ' The password goes to mydebug as a separate argument, not concatenated; for the passcode
        ' only whether one was entered is logged.
        mydebug.message("a", "authenticate.Password(PIN)=", sPassword)
        mydebug.message("a", "authenticate.Passcode entered=" & (sPasscode.Length > 0))

        ' Step 1 only checks the user ID and sends the second-stage page; no credentials are
        ' verified in this branch.
        If sStep = "1" Then

            If sLoginUserID.Length = 0 Then
PROC_60:
                log.Add(AuditLog.MessageType.AccessDeniad, "Unknown", "No UserID Entered", AuditLog.AlertType.None)
                GoTo PROC_26
            End If

            mydebug.message("a", "authenticate.step two authentication phase, sending auth.htm")
            ' A user ID longer than 50 characters, or one containing any character in
            ' sUserIDMustNotInclude, is logged as denied, cleared, and sent back to the
            ' first-stage page rather than the access-denied page.
            If sLoginUserID.Length > 50 Then
                mydebug.message("a", "auth.auth.userID too long, max is 50")
                log.Add(AuditLog.MessageType.AccessDeniad, "", "UserID is too long maximum is 50 ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                sLoginUserID = ""
                GoTo PROC_21
            End If

            For Each sUserIDLetter In AppEnvironment.sUserIDMustNotInclude
                If InStr(sLoginUserID, sUserIDLetter) > 0 Then
                    mydebug.message("a", "auth.auth.userID must not contain " & sUserIDLetter)
                    log.Add(AuditLog.MessageType.AccessDeniad, "", "UserID must not contain " & sUserIDLetter & " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    sLoginUserID = ""
                    GoTo PROC_21
                End If
            Next

            sTmp = secommon.GetMultiDomainTemplate(sTemplate, "shared\login.html", sLoginUserID)
            PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "auth2.html", sLoginUserID)
            PageHtml = sTmp.Replace("$CONTENT$", PageHtml)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USERID$", sLoginUserID)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECENROLURL$", AppEnvironment.sURLSetpin)
            ' The user's domain is resolved first, and that domain's configuration and LDAP
            ' settings are loaded before sPinSource and sLdapType are read for the prompt label.
            Dim sDomainNumber As String = auth.getusersdomain(sLoginUserID, "1")
            envm.getconfig(sDomainNumber)
            seldap.remoteldap(sDomainNumber)
            ' With a WINDOWS pin source the field is labelled with the LDAP type plus " Password",
            ' for example "Active Directory Password"; otherwise it is labelled "Pin".
            If envm.sPinSource = "WINDOWS" Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINTYPE$", seldap.sLdapType & " Password")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINTYPE$", "Pin")
            End If
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VERSION$", AppEnvironment.sVersion)
            send_data(PageHtml)
            authenticate = False
            GoTo PROC_33
        End If

PROC_23:
PROC_24:
        'if step 2 passcode has been entered, run auth(hotp)

PROC_31:
        ' Any post without step=1 lands here. A user ID is required; without one, control goes to
        ' PROC_28, which logs the denial.
        If sLoginUserID.Length > 0 Then
            Dim sTmp2 As String
            Dim sSessionKey As String
            auth.sUserID = sLoginUserID
            ' The PIN/password and the token passcode are sent as one string: PASSWORD "abc" with
            ' PASSCODE "123456" becomes "abc123456". Either part may be empty.
            auth.sPasscode = sPassword & sPasscode
            auth.bUseTwoStepAuthentication = True
            sTmp = auth.Authenticate()
            ' A success reply starts with "OK,AUTHOK" and ends with the role. Suffixes are tested
            ' in order CONFIG, ADMIN, HELPDESK, LOG; for example "OK,AUTHOK,ADMIN" matches
            ' Right(…,5) = "ADMIN". Each branch sets exactly one role flag.
            If Left(sTmp, 9) = "OK,AUTHOK" Then
                If Right(sTmp, 6) = "CONFIG" Then
                    mydebug.message("a", "authenticate.Passcode OK, Config")
                    ' Each role branch keeps the cookie, records the signed-in user as
                    ' sAdministrator, turns off real-time codes and returns True through PROC_33.
                    bFullAdmin = False
                    bHelpDeskAdmin = False
                    bLogAdmin = False
                    bConfigAdmin = True
                    bDelCookie = False
                    authenticate = True
                    sAdministrator = sLoginUserID
                    envm.bRealTimeCodes = False
                ElseIf Right(sTmp, 5) = "ADMIN" Then
                    mydebug.message("a", "authenticate.Passcode OK, Full Admin")
                    bFullAdmin = True
                    bHelpDeskAdmin = False
                    bLogAdmin = False
                    bConfigAdmin = False
                    bDelCookie = False
                    authenticate = True
                    sAdministrator = sLoginUserID
                    envm.bRealTimeCodes = False
                ElseIf Right(sTmp, 8) = "HELPDESK" Then
                    mydebug.message("a", "authenticate.Passcode OK, HelpDesk")
                    bFullAdmin = False
                    bHelpDeskAdmin = True
                    bLogAdmin = False
                    bConfigAdmin = False
                    bDelCookie = False
                    authenticate = True
                    sAdministrator = sLoginUserID
                    envm.bRealTimeCodes = False
                    ' Helpdesk and log admins also keep the domain number the authenticator
                    ' matched. domainsetup and ConstructDomainOptions later use it to restrict the
                    ' domain list.
                    sHelpdeskAdmin_DomainNumber = auth.sDomainNumber
                ElseIf Right(sTmp, 3) = "LOG" Then
                    mydebug.message("a", "authenticate.Passcode OK, Log")
                    bFullAdmin = False
                    bHelpDeskAdmin = False
                    bLogAdmin = True
                    bConfigAdmin = False
                    bDelCookie = False
                    authenticate = True
                    sAdministrator = sLoginUserID
                    envm.bRealTimeCodes = False
                    sHelpdeskAdmin_DomainNumber = auth.sDomainNumber
                Else
                    ' An authenticated user with no recognised admin role gets the first-stage
                    ' page with "User is not an administrator" and a False result; this path exits
                    ' before sCookie is cleared.
                    sTmp = secommon.GetMultiDomainTemplate(sTemplate, "shared\login.html", sLoginUserID)
                    PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "auth.html", sLoginUserID)
                    PageHtml = sTmp.Replace("$CONTENT$", PageHtml)
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STEP$", "1")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USERID$", "")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECENROLURL$", AppEnvironment.sURLSetpin)
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ACCESSDENIED$", "Access Denied!")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MESSAGE$", "User is not an administrator")
                    If envm.sPinSource = "WINDOWS" Then
                        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINTYPE$", "Windows Password")
                    Else
                        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINTYPE$", "Pin")
                    End If
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VERSION$", AppEnvironment.sVersion)
                    send_data(PageHtml)
                    authenticate = False
                    Exit Function
                End If
            ElseIf Left(sTmp, 10) = "OK,SESSION" Then
                'SESSION KEY sent from groupauth so that we can challenge the user for the windows password
                mydebug.message("a", "----- REAL TIME 2ND AUTH REQUIRED ------")
                ' Takes the text after the first comma, then after the next one:
                ' "OK,SESSION,abc123" gives sTmp2 "SESSION,abc123" and the session key "abc123".
                sTmp2 = Mid(sTmp, InStr(sTmp, ",") + 1)
                mydebug.message("a", "authenticate.sTmp2=" & sTmp2)
                sSessionKey = Mid(sTmp2, InStr(sTmp2, ",") + 1)
                mydebug.message("a", "authenticate.SessionKey=" & sSessionKey)
                sTmp = secommon.GetMultiDomainTemplate(sTemplate, "shared\login.html", sLoginUserID)
                PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "realtime.html", sLoginUserID)
                PageHtml = sTmp.Replace("$CONTENT$", PageHtml)
                ' The realtime page carries the session key and user ID, so its post back includes
                ' SESSION and userid and comes through the parsing loop above.
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SESSION$", sSessionKey)
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USERID$", sLoginUserID)
                ' When the authenticator hides the entry box, the input is hidden and its reply
                ' message is shown as plain text; otherwise a password input appears with the
                ' message plus a colon as its label.
                If auth.bHideEntryBox Then
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPTTYPE$", "hidden")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPT2$", auth.sReplyMessage)
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPT$", "")
                Else
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPTTYPE$", "password")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPT$", auth.sReplyMessage & ":")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPT2$", "")
                End If
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VERSION$", AppEnvironment.sVersion)
                send_data(PageHtml)
                authenticate = False
                sCookie = ""
                Return authenticate
            Else
PROC_25:
                'Access denied
                mydebug.message("a", "authenticate.Sending Access-Reject")
                GoTo PROC_26
            End If
            ' Successful role logins skip the access-denied page and go straight to the common
            ' exit.
            GoTo PROC_33
        Else
' Only reached with an empty user ID. The ID is logged as "Unknown" and control falls through to
' the access-denied page.
PROC_28:
            'if trying to login with no userid/no passcode then send to Access Denied
            If sLoginUserID.Length = 0 Then
                log.Add(AuditLog.MessageType.AccessDeniad, "Unknown", "No UserID Entered", AuditLog.AlertType.None)
            Else
                log.Add(AuditLog.MessageType.AccessDeniad, sLoginUserID, "No Passcode Entered", AuditLog.AlertType.None)
            End If
            mydebug.message("a", "authenticate.userid or passcode are blank")
        End If
' Shared access-denied page, reached by a rejected reply, an empty step-1 user ID or a missing
' user ID. It restarts at step 1 and fills the user ID from the authenticator.
PROC_26:

        sTmp = secommon.GetMultiDomainTemplate(sTemplate, "shared\login.html", sLoginUserID)
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "auth.html", sLoginUserID)
        PageHtml = sTmp.Replace("$CONTENT$", PageHtml)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STEP$", "1")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USERID$", auth.sUserID)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECENROLURL$", AppEnvironment.sURLSetpin)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ACCESSDENIED$", "Access Denied!")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MESSAGE$", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VERSION$", AppEnvironment.sVersion)
        ' The page is sent only when the assembled text is not the literal "ERROR".
        If PageHtml <> "ERROR" Then
            send_data(PageHtml)
        End If
PROC_34:
        authenticate = False
PROC_33:

' Every normal exit through here clears sCookie, whatever the result, before returning.
PROC_EXIT:
        sCookie = ""
        Return authenticate
PROC_ERR:
        ' Resume Next makes any error non-fatal: execution continues with the next statement, and
        ' the result keeps whatever value was assigned before the failure.
        If Err.Number <> 0 Then
            mydebug.message("a", "authenticate.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
    End Function

#End Region

    ''' <summary>
    ''' Returns the domain list as separate option strings in a DomainOptions object, not as ready
    ''' HTML, so the caller can render them; the error handling works the same way as in
    ''' authenticate.
    ''' </summary>
    Public Function ConstructDomainOptions(ByVal sDefaultDomain As String, ByVal bIncludeSearch As Boolean, ByVal bIncludeAllDomainsOption As Boolean,
                                           Optional sAllowedDomains As String = "all") As DomainOptions
        On Error GoTo PROC_ERR
        Dim options As New DomainOptions()

        ' A helpdesk admin without multi-domain permission gets only their own domain, marked
        ' Disabled, with a hidden DOMAIN input so the form still submits that domain.
        If bHelpDeskAdmin And AppEnvironment.bAllow_Helpdesk_MultiDomain = False Then
            Dim sHelpdeskDomain = getdomainname(sHelpdeskAdmin_DomainNumber)
            options.Disabled = True
            options.Options.Add("<option>" & sHelpdeskDomain & "</option>")
            options.DisabledReplacement = "<input id=""DOMAIN"" type=""hidden"" value=""" & sHelpdeskDomain & """name=""DOMAIN"">"
            Return options
        End If

        Dim sDefaultDomainNumber As String = domainnumber(sDefaultDomain)

        Dim domainadmin As New domainadmin
        Dim domains = domainadmin.GetDomains(False)
        Dim domainlist As New List(Of String)

        Dim sDomain As String = ""
        Dim sDomainNumber As String = ""
        ' Options follow the order of the dictionary returned by GetDomains(False). Each entry
        ' supplies the domain name as its value, and the one equal to sDefaultDomain is marked
        ' selected.
        For Each entry In domains
            mydebug.message("a", "goCustomers.sDomain = " & entry.Value)
            sDomain = entry.Value
            sDomainNumber = entry.Key
            If sDomain = sDefaultDomain Then
                options.Options.Add("<option selected>" & sDomain & "</option>")
            Else
                options.Options.Add("<option>" & sDomain & "</option>")
            End If
        Next
        ' "Search" is appended only when it is not already the default; when the default is
        ' "Search", no Search option is added at all.
        If bIncludeSearch Then
            If Not sDefaultDomain = "Search" Then
                options.Options.Add("<option>Search</option>")
            End If
        End If

        If bIncludeAllDomainsOption Then
            options.Options.Add("<option>All Domains</option>")
        End If
        Return options
PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", "admin.ConstructDomainOptions.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Returns sHTML with the $DOMAINS$ token replaced by either fixed domain text or a select list
    ''' named DOMAIN. Domain names pass through secommon.webdisplay before insertion.
    ''' </summary>
    Private Function domainsetup(ByVal sHTML As String, ByVal sDefaultDomain As String, ByVal bIncludeSearch As Boolean, ByVal bIncludeAllDomainsOption As Boolean) As String
        On Error GoTo PROC_ERR
        'domainsetup
        'PURPOSE: Populates the $DOMAINS$ token with drop-down list of domains or looks up a single domain _
        'if in helpdesk mode.

        Dim sTmp As String

        ' In restricted helpdesk mode the user cannot choose. The module-level selected domain and
        ' number are set here from the helpdesk domain, and the name is shown as text with a
        ' hidden DOMAIN input.
        If bHelpDeskAdmin And AppEnvironment.bAllow_Helpdesk_MultiDomain = False Then 'and no multidomains
            Dim sDomain = getdomainname(sHelpdeskAdmin_DomainNumber)
            sSelectedDomain = sDomain
            sSelectedDomainNumber = sHelpdeskAdmin_DomainNumber
            sTmp = secommon.webdisplay(sDomain) & "<INPUT id=""DOMAIN"" type=hidden value=""" & secommon.webdisplay(sDomain) & """name=""DOMAIN"">"
        Else
            Dim sDefaultDomainNumber As String = domainnumber(sDefaultDomain)
            ' With SaaS enabled, the default domain's number is stored as the helpdesk domain
            ' number, so later code reads this page's default domain.
            If AppEnvironment.bSAASEnabled Then
                sHelpdeskAdmin_DomainNumber = sDefaultDomainNumber
            End If
            sTmp = "<div class=""styled-select""><select class=""form-control"" name=""DOMAIN"">"
            mydebug.message("a", "domainsetup.bIncludeSearch=" & bIncludeSearch)
            ' Option order is: Search (selected when it is the default), then in SaaS mode the
            ' primary LDAP domain for localadmin only, then the stored domains, then All Domains.
            If bIncludeSearch = True Then
                If sDefaultDomain = "Search" Then
                    sTmp &= "<option selected>Search</option>"
                Else
                    sTmp &= "<option>Search</option>"
                End If
            End If

            If AppEnvironment.bSAASEnabled Then
                If sAdministrator = "localadmin" Then
                    sTmp &= "<option>" & secommon.webdisplay(AppEnvironment.sLdapPrimaryDomain) & "</option>"
                End If
            End If
            Dim domainadmin As New domainadmin
            Dim domains = domainadmin.GetDomains(False)

            Dim sDomain As String = ""
            Dim AllDomains As New List(Of String)
            Dim sDomainNumber As String = ""
            For Each entry In domains
                mydebug.message("a", "domainsetup.sDomain = " & entry.Value)
                sDomain = entry.Value
                sDomainNumber = entry.Key
                If sDomain = sDefaultDomain Then
                    sTmp &= "<option selected>" & secommon.webdisplay(sDomain) & "</option>"
                Else
                    sTmp &= "<option>" & secommon.webdisplay(sDomain) & "</option>"
                End If
            Next
            If bIncludeAllDomainsOption Then
                ' "All Domains" is pre-selected when the caller passes it as the default, so an
                ' all-domains view keeps its choice on redisplay.
                If sDefaultDomain = "All Domains" Then
                    sTmp &= "<option selected>All Domains</option>"
                Else
                    sTmp &= "<option>All Domains</option>"
                End If

            End If
            sTmp &= "</select></div>"
        End If
        ' Replace substitutes every $DOMAINS$ token in the page; a page without the token is
        ' returned unchanged.
        domainsetup = Replace(sHTML, "$DOMAINS$", sTmp)
        Exit Function
PROC_ERR:
        ' Errors are logged and skipped, so a failure while building the list can still return a
        ' page with partial or unchanged domain markup.
        If Err.Number <> 0 Then
            mydebug.message("a", "domainsetup.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
    End Function
End Module
