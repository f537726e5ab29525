Imports System.Web
Imports lorvilin.Log
Imports lorvilin.sms
Imports System.DirectoryServices

Partial Module Main

#Region "Directory Synchronisation"
    ''' <summary>
    ''' Renders the empty group search page for a full admin, or for a help desk admin when CSP is
    ''' enabled. It saves the whole query string in the LorviLinGroup cookie. The group handlers
    ''' later parse sCookieGroup for the same keys (action, CN, btnSource, ajax) to find where the
    ''' search started. A blank sDomain selects the primary LDAP domain in the dropdown.
    ''' </summary>
    Private Sub goGROUPSEARCH(Optional ByVal sDomain As String = "")
        'ADGROUPSEARCH - This is intended for the browser
        On Error GoTo ErrorHandler
        mydebug.message("a", "goGROUPSEARCH.Called", "")

        Dim bAjax As Boolean = False

        If Not nvQuery("ajax") Is Nothing Then
            mydebug.message("a", "goGROUPSEARCH.bAjax = " & nvQuery("ajax"), "")
            ' CType turns "true"/"false" or a numeric string into a Boolean. Any other text raises
            ' an error, which the handler logs before resuming, so bAjax stays False.
            bAjax = CType(nvQuery("ajax"), Boolean)
        End If

        'First Check If Either Full Admin or Help Desk Group
        If bFullAdmin = True Or (bHelpDeskAdmin = True AndAlso AppEnvironment.bCSPEnabled) Then
            mydebug.message("a", "goGROUPSEARCH.user menu is allowed", "")
        Else
            mydebug.message("a", "goGROUPSEARCH.user menu is blocked sending error", "")
            Call Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        Dim bRadius As Boolean = False
        Dim bConfig As Boolean = False

        If Not IsNullOrBlank(nvQuery, "action") Then
            If nvQuery("action").ToLower = "radupdate" Then
                bRadius = True
            Else
                If nvQuery("action").ToLower = "updateconf" Then
                    bConfig = True

                End If

            End If

        End If

        ' $CALLINGACTION$ carries the original action into the page so the next request can post
        ' it back.
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "group.html", sAdministrator)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CALLINGACTION$", nvQuery("action"))

        ' dolicense returns the sentinel "ERROR" when the licence check fails. The request then
        ' ends without this sub sending a page.
        PageHtml = dolicense(PageHtml, True, "1")

        If PageHtml = "ERROR" Then 'Code for what to do then the enddate as passed
            Exit Sub
        End If

        PageHtml = userdefaults(PageHtml)
        mydebug.message("a", "goGROUPSEARCH.admin.sDomainNumber=" & admin.sDomainNumber, "")

        'setup domain dropdown box
        If sDomain = "" Then
            PageHtml = domainsetup(PageHtml, AppEnvironment.sLdapPrimaryDomain, False, False)
        Else
            PageHtml = domainsetup(PageHtml, sDomain, False, False)
        End If

        ' Before any search has run, the result area is empty. $FOUND$ gets a non-breaking space
        ' so its cell still renders.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SEARCH$", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FOUND$", "&nbsp;")
        ' The query string is URL-encoded as one cookie value. goGROUPLIST and goGROUPUPDATE
        ' decode it with ParseQueryString to restore the calling screen's parameters.
        sCookie = "LorviLinGroup=" & seURLEncode(sQueryString)
        mydebug.message("a", "goGROUPSEARCH.Sending Cookie " & sCookie, "")

        ' The header goes straight to console output, so it must be written before send_data or
        ' send_ajax_data emits the body.
        Console.Write("Set-cookie: " & sCookie & "; path=/; " & sSecure & vbNewLine)

        ' A normal request wraps the fragment in the "group" frame template at $CONTENT$. An ajax
        ' request gets only the fragment.
        If bAjax = False Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AJAX$", "false")
            Dim web As String = GetTemplate("group", True)
            PageHtml = web.Replace("$CONTENT$", PageHtml)
            Call send_data(PageHtml, "")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AJAX$", "true")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CALLINGACTION$", nvQuery("action"))
            Call send_ajax_data(PageHtml)
        End If

        Exit Sub

' Resume Next continues at the statement after the one that failed. A failing step is therefore
' logged and skipped instead of ending the request, and later steps run with whatever state was
' already set.
ErrorHandler:
        'WARNING - DO NOT CHANGE THE ORDER OF err. variable
        If Err.Number <> 0 Then
            mydebug.message("a", "goGROUPSEARCH.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Runs an LDAP group search for the DOMAIN and GROUP query values and renders the matches.
    ''' When the pressed button is "deletegroup", it instead clears a group restriction and hands
    ''' control to goRADUPDATE, goCONFIG or goEDITUSER. The action saved in the LorviLinGroup cookie
    ''' decides which one.
    ''' </summary>
    Private Sub goGROUPLIST()
        ' This sub will list the attributes of the group
        On Error GoTo ErrorHandler

        mydebug.message("a", "goGROUPLIST.Called", "")

        Dim bAjax As Boolean = False

        If Not nvQuery("ajax") Is Nothing Then
            bAjax = CType(nvQuery("ajax"), Boolean)
        End If

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "group.html", sAdministrator)
        ' Here the licence check runs before the access check, so an expired licence ends the
        ' request even for users allowed this menu.
        PageHtml = dolicense(PageHtml, True, "1")

        If PageHtml = "ERROR" Then ' Licence out of date exit the sub
            Exit Sub
        End If

        If bFullAdmin = True Or (bHelpDeskAdmin = True AndAlso AppEnvironment.bCSPEnabled) Then
            mydebug.message("a", "goGROUPLIST.this menu is allowed", "")
        Else
            mydebug.message("a", "goGROUPLIST.this menu is blocked sending error", "")
            Call Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        ' Read in the query string
        Dim sDomain As String = ""
        Dim sGroup As String = ""

        If IsNullOrBlank(nvQuery, "DOMAIN") = False Then
            sDomain = seURLDecode(nvQuery("DOMAIN"))
            ' The domain number set here is used later by remoteldap and by the deploy branches.
            ' Without a DOMAIN value, the number set earlier in the request is kept.
            admin.sDomainNumber = domainnumber(sDomain)
        End If

        If IsNullOrBlank(nvQuery, "GROUP") = False Then
            sGroup = seURLDecode(nvQuery("GROUP"))
        End If

        mydebug.message("a", "goGROUPLIST.Group Part To Search For=" & sGroup, "")

        Dim bRadius As Boolean = False
        Dim bConfig As Boolean = False

        'Check We Haven't Come From An Action Screen
        Dim nvCookie As New System.Collections.Specialized.NameValueCollection
        ' NameValueCollection keys compare case-insensitively. "ACTION" therefore finds the
        ' "action" key that goGROUPSEARCH saved from its query string.
        nvCookie = HttpUtility.ParseQueryString(sCookieGroup)
        mydebug.message("a", "goGROUPLIST.nvCookie = " & nvCookie.ToString, "")

        If IsNullOrBlank(nvCookie, "ACTION") = False Then
            If nvCookie("ACTION").ToLower = "radupdate" Then
                bRadius = True
                mydebug.message("a", "goGROUPLIST.bRadius = True", "")
            Else
                If nvCookie("ACTION").ToLower = "updateconf" Then
                    bConfig = True
                    mydebug.message("a", "goGROUPLIST.bConfig = True", "")

                End If

            End If

        End If

        'Check The Domain To See Who Is DN Is
        If IsNullOrBlank(nvCookie, "CN") = False Then
            ' CN in the cookie names the user record the search was opened from. It becomes Dn for
            ' the $USER$ placeholder and for the help desk attribute reset below.
            Dn = nvCookie("CN")
        End If

        ' Connects to the LDAP server for admin.sDomainNumber. On failure, nothing else is
        ' rendered.
        If seldap.remoteldap(admin.sDomainNumber) = False Then
            Call Senderror("Multi Domain Setup Error, Check Log File For Details", False)
            Exit Sub
        End If

        Dim sSource As String = ""

        If IsNullOrBlank(nvQuery, "btnSource") = False Then
            ' Repeated form fields with the same name arrive comma-joined, so only the last one is
            ' kept. For example, "search,deletegroup" gives "deletegroup".
            sSource = nvQuery("btnSource").Split(",").Last()
            mydebug.message("a", "goGROUPLIST.sSource = " & sSource, "")
        End If


        ' "deletegroup" removes a group restriction. The target is the RADIUS client when the
        ' saved action was radupdate, deploy configuration when it was updateconf, and otherwise
        ' the help desk user named by CN.
        If sSource.ToLower = "deletegroup" Then 'They Have Deleted User

            mydebug.message("a", "goGROUPLIST.Delete Button Pressed", "")

            If bRadius = True Then
                If IsNullOrBlank(nvCookie, "btnSource") = False Then
                    ' The lower-cased compare matches "ChangeAllowGroup" in any casing.
                    If nvCookie("btnSource").ToLower = "changeallowgroup" Then
                        mydebug.message("a", "goGROUPLIST.Called from Radius HelpdeskGroup Button", "")
                        log.Add(AuditLog.MessageType.Information, sAdministrator, "Radius Client Settings Changed To Allow Users In Any Group", AuditLog.AlertType.None)
                        nvCookie.Remove("HELPDESKGROUP")
                        nvCookie.Remove("btnSource")
                        nvCookie("GROUPTOAUTHENTICATE") = ""
                        ' The cookie, with its button keys removed and the group field blanked,
                        ' replaces the request parameters. goRADUPDATE then reprocesses the
                        ' original RADIUS form with no group set.
                        nvQuery = nvCookie
                    Else
                        If nvCookie("btnSource").ToLower = "changetrustgroup" Then
                            mydebug.message("a", "goGROUPLIST.Called from Radius Trust Group Button", "")
                            nvCookie.Remove("TRUSTGROUPBUTTON")
                            nvCookie.Remove("btnSource")
                            nvCookie("grouptotrust") = ""
                            nvQuery = nvCookie
                        End If
                    End If

                End If

                ' Expiring the cookie with a past date keeps a later group screen from picking up
                ' this finished action.
                Console.Write("Set-cookie: LorviLinGroup= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)
                goRADUPDATE()
                Exit Sub
            Else
                If bConfig = True Then
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "Group Deploy Access Set To Deploy All Users", AuditLog.AlertType.None)
                    mydebug.message("a", "goGROUPUPDATE.Domain Number=" & admin.sDomainNumber, "")
                    mydebug.message("a", "goGROUPUPDATE.Group=ALL USERS IN THIS DOMAIN", "")

                    If bAjax = False Then
                        Console.Write("Set-cookie: LorviLinGroup= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)
                        ' The request parameters are rebuilt so that goCONFIG treats the call as a
                        ' deploy-section request for the whole domain. The cookie nonce is carried
                        ' over as senonce.
                        nvQuery.Clear()
                        nvQuery.Add("action", "config")
                        nvQuery.Add("senonce", sCookieNonce)
                        nvQuery.Add("section", "deploy")
                        nvQuery.Add("groupcheck", "ALL USERS IN THIS DOMAIN")
                        nvQuery.Add("domaincheck", admin.sDomainNumber)
                        nvQuery.Add("showadvanced", "true")
                        goCONFIG(False)
                    Else
                        Dim sGroupName As String = "ALL USERS IN THIS DOMAIN"
                        Dim CountOut As New GroupCount
                        ' For example, a domain number of 2 with Count 40 and UnmanagedCount 3
                        ' gives "This Will Deploy 40 Users and Unmanage 3 Users". The hidden
                        ' DeployCheck value is "2@ALL USERS IN THIS DOMAIN".
                        CountOut = GetUserCountForGroup(admin.sDomainNumber, sGroupName)
                        Dim sUnmanaged As String = ""
                        If CountOut.UnmanagedCount > 0 Then
                            sUnmanaged = " and Unmanage " & CountOut.UnmanagedCount & " Users"
                        End If
                        Dim sDeployReply As String = "<span>Group <strong>" & sGroupName & "</strong> Selected, This Will Deploy " & CountOut.Count & " Users" & sUnmanaged & "<br/>Press Update To Confirm</span><input id=""DeployCheck"" type=""hidden"" name=""DeployCheck"" value=""" & admin.sDomainNumber & "@" & sGroupName & """/>"
                        Call send_ajax_data(sDeployReply)
                    End If


                    Exit Sub

                Else
                    'Update group in Help Desk Operator's Attributes
                    'dn will still be set to his record
                    mydebug.message("a", "goGROUPUPDATE.sUserID=" & sUserID, "")
                    mydebug.message("a", "goGROUPUPDATE.sDN=" & Dn, "")
                    log.Add(AuditLog.MessageType.Information, sAdministrator, "Help Desk Administrator " & sUserID & " Access Set To Allow Any Users In Any Groups", AuditLog.AlertType.None)
                    ' Writes blank values to slots 8 and 9 of the operator's record. These are the
                    ' same slots goGROUPUPDATE fills with the group hash and the group name.
                    seldap.settwopropertymulti(Dn, seldap.sLdapAttribute2, 8, "", False, 9, "", False)
                    Console.Write("Set-cookie: LorviLinGroup= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)

                    'Now Change the use screen
                    nvCookie.Remove("btnSource")
                    mydebug.message("a", "goGROUPUPDATE.Cookie=" & nvCookie.ToString, "")
                    ' The saved edit-user parameters, minus btnSource, become the request, so
                    ' goEDITUSER re-renders the screen the operator came from.
                    nvQuery = nvCookie
                    Call goEDITUSER(False)
                    Exit Sub

                End If

            End If


        End If

        PageHtml = domainsetup(PageHtml, sDomain, False, False)

        ' searchldapgroup reads these two properties, so they must be set before the call. Its
        ' results come back in sGroupList and sGroupCount.
        seldap.sDomainName = sDomain
        seldap.sGroupToFind = sGroup

        ' do the search
        Dim sReturn As String = seldap.searchldapgroup()
        ' The search reports failure as a return string beginning with "ERR", and that string is
        ' shown as the error.
        If Left(sReturn, 3) = "ERR" Then
            Senderror(sReturn, False)
            Exit Sub
        End If

        Dim sGroupList As String = seldap.sGroupList
        PageHtml = Replace(PageHtml, "$SEARCH$", sGroupList)

        Dim Found As String = ""

        Dim lGroupCount As Long = seldap.sGroupCount
        ' The hint appears only above 200 groups. For example, 350 gives "Found 350 groups,
        ' Displaying first 200" plus the advice to narrow the search.
        If lGroupCount > 200 Then
            Found = "Found " & CStr(lGroupCount) & " groups, Displaying first 200<br/> Try narrowing your search"
        Else
            Found = "Found " & CStr(lGroupCount) & " groups"
        End If

        PageHtml = Replace(PageHtml, "$FOUND$", Found)
        PageHtml = userdefaults(PageHtml)

        ' Dn comes from the cookie's CN, if it was present.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USER$", Dn)

        If bAjax = False Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AJAX$", "false")
            Dim web As String = GetTemplate("group", True)
            PageHtml = web.Replace("$CONTENT$", PageHtml)
            Call send_data(PageHtml, "")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AJAX$", "true")
            Call send_ajax_data(PageHtml)
        End If

        Exit Sub

' As in the other handlers, the error is logged and execution resumes at the next statement.
ErrorHandler:
        'WARNING - DO NOT CHANGE THE ORDER OF err. variable
        If Err.Number <> 0 Then
            mydebug.message("a", "goGROUPLIST.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub
    ''' <summary>
    ''' Applies the group picked from the list. The saved cookie decides the destination. For
    ''' radupdate, the group goes into grouptoauthenticate or grouptotrust and goRADUPDATE runs. For
    ''' updateconf or a deploy button, it goes to goCONFIG or returns an ajax user count. Otherwise
    ''' it restricts the help desk user named by CN and returns to goEDITUSER.
    ''' </summary>
    Private Sub goGROUPUPDATE()
        ' Called from the ldap search with the user selecting the user
        ' Some information is passed in in the sDN & query string in case they have already started editing the user.
        ' Detect that by the length of the Hidden field sOriginalUserDetails

        On Error GoTo ErrorHandler

        mydebug.message("a", "goGROUPUPDATE.Called", "")

        ' The return value is discarded here, so this handler continues whatever the licence check
        ' returned.
        Call dolicense("", True, "1")

        Dim bAjax As Boolean = False
        'First Check If Either Full Admin or Help Desk Group
        If bFullAdmin = True Or (bHelpDeskAdmin = True AndAlso AppEnvironment.bCSPEnabled) Then
            mydebug.message("a", "goGROUPUPDATE.this menu is allowed", "")
        Else
            mydebug.message("a", "goGROUPUPDATE.this menu is blocked sending error", "")
            Call Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        'First of all seperate the control parameters @ the end and put them in nvCookie
        'This maybe a merge of the main form (nvCookie before it is loaded with sCookieGroup because we came from radius)
        'Read in the LorviLinGroup Cookie It Will Contain All The Extra Settings We Need
        'so if don't see any session cookies set in here no will know we're busy mergine

        'Now go get the Search Options Found at the end of the sDn (sSearchOptions)
        'Search for domain and groups so we don't get the sDN and sSearchOptions confused
        Dim sDomain As String = ""
        Dim sGroup As String = ""

        If IsNullOrBlank(nvQuery, "DOMAIN") = False Then
            sDomain = seURLDecode(nvQuery("DOMAIN"))
            admin.sDomainNumber = domainnumber(sDomain)
        End If

        If IsNullOrBlank(nvQuery, "GROUP") = False Then
            sGroup = seURLDecode(nvQuery("GROUP"))
        End If

        mydebug.message("a", "goGROUPUPDATE.Group To Add=" & sGroup, "")
        mydebug.message("a", "goGROUPUPDATE.Domain Number=" & admin.sDomainNumber, "")
        mydebug.message("a", "goGROUPUPDATE.Domain Name=" & sDomain, "")

        Dim bRadius As Boolean = False
        Dim bConfig As Boolean = False

        Dim nvCookie As New System.Collections.Specialized.NameValueCollection
        ' The cookie holds the originating request, so it, not the current query, decides the
        ' action and the reply format.
        nvCookie = HttpUtility.ParseQueryString(sCookieGroup)

        If Not nvCookie("ajax") Is Nothing Then
            bAjax = CType(nvCookie("ajax"), Boolean)
        End If

        mydebug.message("a", "goGROUPUPDATE.sCookieGroup=" & sCookieGroup, "")

        If IsNullOrBlank(nvCookie, "action") = False Then
            If nvCookie("action").ToLower = "radupdate" Then
                bRadius = True
            Else
                ' Deploy mode is chosen by an updateconf action or by a "deploy" btnsource,
                ' compared in any casing.
                If nvCookie("action").ToLower = "updateconf" OrElse (IsNullOrBlank(nvCookie, "btnsource") = False AndAlso nvCookie("btnsource").ToLower = "deploy") Then
                    bConfig = True
                Else
                    'If this not defined then were coming from Helpdesk
                End If

            End If

        End If

        If seldap.remoteldap(admin.sDomainNumber) = False Then
            Senderror("Multi Domain Setup Error, Check Log File For Details", False)
            Exit Sub
        End If
        If bRadius = True Then
            'Now Change the use screen
            If IsNullOrBlank(nvCookie, "btnSource") = False Then
                ' These comparisons are case-sensitive, unlike the lower-cased ones in
                ' goGROUPLIST.
                If nvCookie("btnSource") = "ChangeAllowGroup" Then
                    mydebug.message("a", "goGROUPUPDATE.Called from Radius HelpdeskGroup Button", "")
                    nvCookie.Remove("btnSource")
                    ' The indexer setter would add a missing key, so the check limits the update
                    ' to a field the RADIUS form already sent.
                    If Not nvCookie("grouptoauthenticate") Is Nothing Then
                        nvCookie("grouptoauthenticate") = sGroup
                    End If
                Else
                    If nvCookie("btnSource") = "ChangeTrustGroup" Then
                        mydebug.message("a", "goGROUPUPDATE.Called from Radius Trust Group Button", "")
                        nvCookie.Remove("btnSource")
                        If Not nvCookie("grouptotrust") Is Nothing Then
                            nvCookie("grouptotrust") = sGroup
                        End If
                    End If
                End If

            End If

            ' Add appends rather than replaces. If "advanced" was already present, its value
            ' becomes comma-joined, for example "false,true".
            nvCookie.Add("advanced", "true")
            Console.Write("Set-cookie: LorviLinGroup= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)
            mydebug.message("a", "goGROUPUPDATE.nvCookie is:" & nvCookie.ToString(), "")
            nvCookie.Remove("btnSource")
            nvQuery = nvCookie
            Call goRADUPDATE()

        Else 'If not its the main screen and we need to setupl from here
            If bConfig = True Then
                mydebug.message("a", "goGROUPUPDATE.Domain Number=" & admin.sDomainNumber, "")
                mydebug.message("a", "goGROUPUPDATE.Group=" & sGroup, "")
                Console.Write("Set-cookie: LorviLinGroup= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)

                If bAjax = False Then
                    nvQuery.Clear()
                    ' Clear empties the old request collection, and nvQuery then points at the
                    ' cookie values. The Boolean True is stored as the string "True".
                    nvQuery = nvCookie
                    nvQuery("action") = "CONFIG"
                    nvQuery("section") = "DEPLOY"
                    nvQuery("groupcheck") = sGroup
                    nvQuery("domaincheck") = admin.sDomainNumber
                    nvQuery("fromgroupupdate") = True
                    Call goCONFIG(False)
                Else
                    Dim CountOut As New GroupCount
                    CountOut = GetUserCountForGroup(admin.sDomainNumber, sGroup)
                    Dim sUnmanaged As String = ""
                    If CountOut.UnmanagedCount > 0 Then
                        sUnmanaged = " and Unmanage " & CountOut.UnmanagedCount & " Users"
                    End If
                    ' The group name is HTML-encoded in both the visible text and the hidden
                    ' DeployCheck value. The hidden value takes the form "domainnumber@group".
                    Dim sreturn As String = "<span>Group <strong>" & HttpUtility.HtmlEncode(sGroup) & "</strong> Selected, This Will Deploy " & CountOut.Count & " Users" & sUnmanaged & "<br/>Press Update To Confirm</span><input id=""DeployCheck"" type=""hidden"" name=""DeployCheck"" value=""" & admin.sDomainNumber & "@" & HttpUtility.HtmlEncode(sGroup) & """/>"
                    Call send_ajax_data(sreturn)
                End If


                Exit Sub
            Else
                'Update group in Help Desk Operator's Attributes
                'dn will still be set to his record
                admin.sHelpDeskGroup = sGroup
                mydebug.message("a", "goGROUPUPDATE.Group To Add=" & sGroup, "")
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " & sUserID & "Administration Access Limited to Users In Group " & sGroup, AuditLog.AlertType.None)
                'sDN is at the start of the cookie sGroup
                Dim sDNTmp As String = Mid(sCookieGroup, InStr(sCookieGroup, "&CN=") + 4)
                sDNTmp = Left(sDNTmp, InStr(sDNTmp, "&") - 1)
                mydebug.message("a", "goGROUPUPDATE.sDNTmp=" & sDNTmp, "")
                Dn = secommon.seURLDecode(sDNTmp)
                ' The hash covers the full group name plus seldap.sKey. Only after that is the
                ' stored name cut to 14 characters, so a 20-character name keeps its first 14.
                Dim sMD5Group As String = seldap.getMd5Hash(sGroup & seldap.sKey, True)
                If sGroup.Length > 14 Then
                    sGroup = sGroup.Substring(0, 14)
                End If
                mydebug.message("a", "goGROUPUPDATE.Setting SE8 to " & sMD5Group, "")
                mydebug.message("a", "goGROUPUPDATE.Setting SE9 (will be encrypted) to " & sGroup, "")

                ' Slot 8 receives the hash and slot 9 the shortened name. The final flag is True
                ' only for slot 9.
                seldap.settwopropertymulti(Dn, seldap.sLdapAttribute2, 8, sMD5Group, False, 9, sGroup, True)


                Console.Write("Set-cookie: LorviLinGroup= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbNewLine)
                ' Removing btnSource keeps goEDITUSER from treating the reloaded form as another
                ' button press.
                nvCookie.Remove("btnSource") 'don't put group check back in
                nvQuery = nvCookie
                Call goEDITUSER(True)

            End If

        End If

        Exit Sub

ErrorHandler:
        'WARNING - DO NOT CHANGE THE ORDER OF err. variable
        If Err.Number <> 0 Then
            mydebug.message("a", "goGROUPUPDATE.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub
#End Region

#Region "RADIUS"
    ''' <summary>
    ''' Opens the RADIUS client screen for full or config admins. A full admin, or any admin when
    ''' SAAS is off, sees every file in the NAS folder. A non-full admin under SAAS sees only files
    ''' matching their help desk domain number. The first file found is shown through goRADIUSGET.
    ''' </summary>
    Private Sub goRADIUS()
        ' Shows a list of all configured RADIUS clients
        On Error GoTo ErrorHandler

        mydebug.message("a", "goRADIUS.Called", "")

        If bFullAdmin = True Or bConfigAdmin = True Then
            mydebug.message("a", "goRADIUS.radius menu is allowed", "")
        Else
            mydebug.message("a", "goRADIUS.radius menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        Dim sFileName As String = Dir(AppEnvironment.sDirData & "\RADIUS\NAS\", FileAttribute.Directory)

        Dim sFile As String = ""

        Dim sFiles As String()

        If AppEnvironment.bSAASEnabled = True And bFullAdmin = False Then
            sFiles = GetRadiusFilesForSAAS(sHelpdeskAdmin_DomainNumber)
        Else
            sFiles = System.IO.Directory.GetFiles(AppEnvironment.sDirData & "\RADIUS\NAS\")
        End If

        'Get First File In Folder
        sFile = System.IO.Path.GetFileName(sFiles(0))
        ' When no file qualifies, indexing the empty array raises an error. The handler resumes,
        ' and goRADIUSGET is then called with an empty file name.
        goRADIUSGET(sFile, "", False, True, Nothing)
        Exit Sub

ErrorHandler:
        'WARNING - DO NOT CHANGE THE ORDER OF err. variable
        If Err.Number <> 0 Then
            mydebug.message("a", "goRADIUS.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    Private Function GetRadiusFilesForSAAS(DomainNumber As String) As String()

        ' Keeps each full path for which HasTrustGroupDomain returns True for the given domain
        ' number. The order is whatever Directory.GetFiles returns.
        Return System.IO.Directory.GetFiles(AppEnvironment.sDirData & "\RADIUS\NAS\").Where(Function(x) HasTrustGroupDomain(x, DomainNumber)).ToArray()

    End Function

    ''' <summary>
    ''' Deletes each NAS file named in the comma-separated "selected-nas" value, then redirects back
    ''' to the RADIUS list with the current nonce. Every name is first resolved through
    ''' GetNasFilePath, and any name it rejects is only logged.
    ''' </summary>
    Private Sub goRADDEL()
        ' this deletes a RADIUS object from the list
        On Error GoTo ErrorHandler

        mydebug.message("a", "goRADDEL.Called", "")

        'Loop through the items that are checked
        If IsNullOrBlank(nvQuery, "selected-nas") = False Then
            Dim selectedNas As List(Of String) = nvQuery("selected-nas").Split(",").ToList()

            For Each nasFile As String In selectedNas
                Dim sNasPath As String = GetNasFilePath(nasFile)
                If sNasPath <> "" Then
                    mydebug.message("a", "goRADDEL.Deleting NAS file " & nasFile, "")
                    System.IO.File.Delete(sNasPath)
                Else
                    mydebug.message("a", "goRADDEL.Skipping NAS file outside NAS folder " & nasFile, "")
                End If
            Next

        End If

        'redirect back to same screen
        Dim sHeader As String = sAdminURL & "?action=radius&senonce=" & sCookieNonce

        mydebug.message("a", "goRADDEL.sending " & sHeader & " as redirect location", "")
        ' An empty body with a location sends a redirect, so the browser reloads the list instead
        ' of showing a result page.
        send_data("", sHeader)
        Exit Sub

ErrorHandler:
        'WARNING - DO NOT CHANGE THE ORDER OF err. variable
        If Err.Number <> 0 Then
            mydebug.message("a", "goRADDEL.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Both paths go through GetFullPath, so "..\" segments are collapsed before the parent folder
    ''' is compared, ignoring case, with the NAS folder. "a.txt" is accepted. "..\a.txt" resolves
    ''' into RADIUS and "sub\a.txt" into NAS\sub, and both are rejected. An empty name has no file
    ''' name part and is rejected. A path that throws, such as one with invalid characters, also
    ''' gives "".
    ''' </summary>
    Private Function GetNasFilePath(ByVal sNasFile As String) As String
        ' Returns the full path of a file directly inside the NAS folder, or "" otherwise
        Try
            Dim sNasDir As String = System.IO.Path.GetFullPath(AppEnvironment.sDirData & "\RADIUS\NAS\")
            Dim sNasPath As String = System.IO.Path.GetFullPath(sNasDir & sNasFile)
            Dim sParent As String = System.IO.Path.GetDirectoryName(sNasPath)
            If sParent IsNot Nothing AndAlso System.IO.Path.GetFileName(sNasPath) <> "" AndAlso String.Equals(sParent.TrimEnd("\"c, IO.Path.DirectorySeparatorChar), sNasDir.TrimEnd("\"c, IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                Return sNasPath
            End If
        Catch
        End Try
        Return ""
    End Function
#End Region

#Region "Senders"   '////////////////////////////////////////////////////////

    Private Sub goSENDERDEL()
        ' this deletes a sender
        On Error GoTo ErrorHandler

        mydebug.message("a", "goSENDERDEL.Called", "")
        ' The Senders instance is created for envm and uses the application's debug flag.
        Dim senderList As New Senders(envm)
        senderList.bDebug = AppEnvironment.bDebug
        Dim sender As String = ""
        Dim del As String

        'Loop through the items that are checked
        If IsNullOrBlank(nvQuery, "delSenders") = False Then
            ' The whole list is URL-decoded before splitting, so a comma encoded as %2C also
            ' separates names. Each name goes to Senders.Delete, and its result is only logged.
            Dim selectedNas As List(Of String) = seURLDecode(nvQuery("delSenders")).Split(",").ToList()

            For Each snd As String In selectedNas
                mydebug.message("a", "goSENDERDEL.Deleting sender " & snd, "")
                del = senderList.Delete(snd)
                mydebug.message("a", "goSENDERDEL.senders.delete returned " & del, "")
            Next

        End If

        Dim message As String = ""
        ' Keys compare case-insensitively, so "EMAIL" and "email" refer to the same parameter.
        If Not nvQuery("EMAIL") Is Nothing Then
            sender = nvQuery("email")
        End If

        ' The redirect reopens the senders screen for the same email address, which is appended to
        ' the URL as received.
        Dim sHeader As String = sAdminURL & "?action=senders&email=" & sender & "&senonce=" & sCookieNonce
        mydebug.message("a", "goSENDERDEL.sending " & sHeader & " as redirect location", "")
        send_data("", sHeader)
        Exit Sub

ErrorHandler:
        'WARNING - DO NOT CHANGE THE ORDER OF err. variable
        If Err.Number <> 0 Then
            mydebug.message("a", "goSENDERDEL.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

#End Region


End Module
