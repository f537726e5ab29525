' Handles the admin user search page: after a permission check it reads FIRST, LAST, LOGIN and
' DOMAIN from the query, loads the search template, and then either creates a user (when btnSource
' is createuser) or builds an LDAP filter and runs a search through seldap. A successful create,
' or a search with exactly one match, rewrites nvQuery and hands control to goUSER so the user
' edit screen is shown instead. Otherwise the result message, any create error and the user list
' are substituted into the template, which is then wrapped and sent. Module-level state (nvQuery,
' seldap, admin, PageHtml, sSelectedDomain) is read and written here, and remoteldap must succeed
' before seldap is used for either path.
Imports System.ServiceProcess
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Web
Imports Microsoft.Win32
Imports System.Runtime.CompilerServices

Partial Module Main

#Region "Search Sub"
    Private Sub goSEARCH()
        ' With the handler's Resume Next, a runtime error is logged and execution carries on at
        ' the next statement rather than aborting the page.
        On Error GoTo ErrorHandler
        mydebug.message("a", "goSEARCH.Called", "")

        Dim sCreateUser As String = "<button type=""submit"" alt=""Create User"" name=""btnSource"" value=""createuser"" class=""btn btn-primary"">Create User</button>"

        ' Only full or help desk admins get past this point; anyone else gets an error page and
        ' the routine ends.
        If bFullAdmin = True Or bHelpDeskAdmin = True Then
            mydebug.message("a", "goSEARCH.user menu is allowed", "")
        Else
            'Permission denied
            mydebug.message("a", "goSEARCH.user menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        Dim sFirst As String = ""
        Dim sLast As String = ""
        Dim sLogin As String = ""
        Dim sDomainName As String = ""

        If Not IsNullOrBlank(nvQuery, "DOMAIN") Then
            sDomainName = seURLDecode(nvQuery("DOMAIN"))
            mydebug.message("a", "goSEARCH.sDomainName=" + sDomainName, "")
            ' This sets module-level state, not just a local, so the chosen domain outlives this
            ' routine.
            sSelectedDomain = sDomainName
            sSelectedDomainNumber = domainnumber(sSelectedDomain)
        End If

        If Not IsNullOrBlank(nvQuery, "FIRST") Then
            sFirst = seURLDecode(nvQuery("FIRST"))
            mydebug.message("a", "goSEARCH.sFirst=" + sFirst, "")
        End If

        If Not IsNullOrBlank(nvQuery, "LAST") Then
            sLast = seURLDecode(nvQuery("LAST"))
            mydebug.message("a", "goSEARCH.sLast=" + sLast, "")
        End If

        If Not IsNullOrBlank(nvQuery, "LOGIN") Then
            sLogin = seURLDecode(nvQuery("LOGIN"))
            mydebug.message("a", "goSEARCH.sLogin=" + sLogin, "")
        End If

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "search.html", sAdministrator)
        PageHtml = dolicense(PageHtml, True, "1")

        ' If dolicense returns "ERROR", the routine exits and sends no page of its own.
        If PageHtml = "ERROR" Then Exit Sub

        PageHtml = menubar(PageHtml, "user")
        PageHtml = domainsetup(PageHtml, sDomainName, False, False)

        ' The create button is offered only when the configs contain LdapType=ADAM or OpenLDAP
        ' editing is enabled; otherwise the placeholder is blanked.
        If InStr(AppEnvironment.sConfigs, "LdapType=ADAM") > 0 Or AppEnvironment.bOpenLdapUserEdit Then
            PageHtml = Replace(PageHtml, "$CREATEUSERBUTTON$", sCreateUser)
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CREATEUSERBUTTON$", "")
        End If

        Dim sDomainNumber As String = ""
        Dim mycore As New Authenticator(envm)
        Dim sNewDN As String = ""
        Dim sUserList As String = ""
        Dim sMes As String = ""
        Dim createuerror As String = ""

        ' Help desk admins limited to one domain always use their own domain number and ignore
        ' DOMAIN; others use the number of the named domain, or an empty number when none was
        ' given.
        If bHelpDeskAdmin And AppEnvironment.bAllow_Helpdesk_MultiDomain = False Then
            sDomainNumber = sHelpdeskAdmin_DomainNumber
        ElseIf sDomainName <> "" Then
            sDomainNumber = domainnumber(sDomainName)
        End If

        mydebug.message("a", "goSEARCH.setting up for domain " + sDomainNumber, "")
        ' The request ends here if remoteldap fails, before seldap is used for create or search.
        If seldap.remoteldap(sDomainNumber) = False Then
            Senderror("Multi Domain Setup Error, Check Log File For Details", False)
            Exit Sub
        End If

        Dim sbtnSource As String = ""
        If Not IsNullOrBlank(nvQuery, "btnSource") Then
            sbtnSource = nvQuery("btnSource")
        End If

        If sbtnSource.ToLower = "createuser" Then

            ' ADAM passes straight through. OpenLDAP needs OpenLdapUserEdit and a last name, and
            ' any other type is rejected. Each failure jumps to DO_NOT_SEARCH with an empty
            ' message and list, so only the error shows.
            If seldap.sLdapType <> "ADAM" Then
                If seldap.sLdapType = "OpenLDAP" AndAlso (Not AppEnvironment.bOpenLdapUserEdit) Then
                    createuerror = "ERROR Create User Can Only Be Used With OpenLdap if OpenLdapUserEdit=True"
                    sMes = ""
                    sUserList = ""
                    GoTo DO_NOT_SEARCH
                ElseIf seldap.sLdapType = "OpenLDAP" AndAlso AppEnvironment.bOpenLdapUserEdit Then
                    If sLast = "" Then
                        createuerror = "ERROR Last Name Required"
                        sMes = ""
                        sUserList = ""
                        GoTo DO_NOT_SEARCH
                    End If
                Else
                    createuerror = "ERROR Create User Can Only Be Used With Controlled Domains Of Type ADAM or OpenLdap if OpenLdapUserEdit=True"
                    sMes = ""
                    sUserList = ""
                    GoTo DO_NOT_SEARCH
                End If
            End If

            If seldap.sLdapType = "OpenLDAP" AndAlso (Not AppEnvironment.bOpenLdapUserEdit) Then
                createuerror = "ERROR Create User Can Only Be Used With OpenLdap if OpenLdapUserEdit=True"
                sMes = ""
                sUserList = ""
                GoTo DO_NOT_SEARCH
            End If
            ' Every directory type needs a login ID before adduser is called.
            If sLogin = "" Then
                createuerror = "ERROR Login ID Required"
                sMes = ""
                sUserList = ""
                GoTo DO_NOT_SEARCH
            End If
            admin.sUserID = sLogin
            admin.sFirstName = sFirst
            admin.sLastName = sLast
            admin.sDomainNumber = sDomainNumber
            sNewDN = admin.adduser()
            ' adduser reports failure as a string starting with "ERR", which is shown as the
            ' create error; otherwise admin.sDN is used to open the new entry.
            If Left(sNewDN, 3) = "ERR" Then
                createuerror = sNewDN
                sMes = ""
                sUserList = ""
                GoTo DO_NOT_SEARCH
            End If
            ' Replacing the whole query with action, dn, domain and nonce makes goUSER open the
            ' new entry as if it had been picked from the results.
            nvQuery.Clear()
            nvQuery.Add("action", "search")
            nvQuery.Add("dn", admin.sDN)
            nvQuery.Add("domain", sDomainNumber)
            nvQuery.Add("senonce", sCookieNonce)
            goUSER(Nothing)
            Exit Sub
        End If

        ' The filter ANDs the configured base filter with a prefix match for each non-empty field.
        ' For example, FIRST=Jo alone gives (&(<base>)(givenname=Jo*)) once closed below.
        Dim sFilter As String = "(&(" + seldap.sLdapFilter + ")"

        If sFirst <> "" Then
            mydebug.message("a", "goSEARCH.Adding search filter on property givenname starting with " + sFirst, "")
            ' The value is escaped before the trailing * is appended, so parentheses or
            ' backslashes typed by the user cannot change the filter's structure.
            sFilter = sFilter & "(givenname=" & EscapeLdapFilterValue(sFirst) & "*)"
        End If

        If sLast <> "" Then
            mydebug.message("a", "goSEARCH.Adding search filter on property sn with " + sLast, "")
            sFilter = sFilter & "(sn=" & EscapeLdapFilterValue(sLast) & "*)"
        End If

        If sLogin <> "" Then
            mydebug.message("a", "goSEARCH.Adding search filter on property givenname with " + sLogin, "")
            ' The login is matched against the configured user ID attribute, not a fixed attribute
            ' name.
            sFilter = sFilter & "(" & seldap.sLdapUserIDAttribute & "=" & EscapeLdapFilterValue(sLogin) & "*)"
        End If

        ' restrict=on anywhere in the raw query string requires the configured attribute to be
        ' present and sets bManagedUsersOnly on seldap.
        If InStr(sQueryString, "restrict=on") > 0 Then
            mydebug.message("a", "goSEARCH.Adding search on property that contain " + seldap.sLdapAttribute, "")
            sFilter = sFilter & "(" & seldap.sLdapAttribute & "=*)"
            seldap.bManagedUsersOnly = True
        End If

        ' For a single-domain help desk admin, the admin's own entry and group are loaded, and any
        ' group filter is appended to narrow the results.
        If bHelpDeskAdmin And AppEnvironment.bAllow_Helpdesk_MultiDomain = False Then
            seldap.sUserID = sAdministrator
            seldap.getldapuser()
            seldap.getgroup()
            If seldap.sGroupFilter <> "" Then sFilter = sFilter & seldap.sGroupFilter
        End If

        sFilter = sFilter & ")"
        mydebug.message("a", "goSEARCH.LDAP query filter=" + sFilter, "")

        seldap.sFilter = sFilter
        seldap.bCountOnly = False 'set to true if we only want to count the number of users
        Dim sResponse As String = seldap.searchldapuser()

        'check for an LDAP error
        If Left(sResponse, 3) = "ERR" Then
            Senderror(sResponse, False)
            Exit Sub
        End If

        sUserList = seldap.sUserList

        Dim count As Long = CLng(seldap.sUserCount)
        ' For example, a count of 350 yields "Found 350 users, displaying first 200…". A count of
        ' exactly 200 gets the plain message.
        If count > 200 Then
            'more than 200 users, so inform the user to narrow his search...
            sMes = "Found " & CStr(count) & " users, displaying first 200<br /> Try narrowing your search"
        Else
            sMes = "Found " & CStr(count) & " users"
        End If

        'if displaying just one user -> leave the search screen and go to the user edit screen
        If count = 1 Then
            'special processing for a single user found
            nvQuery.Clear()
            ' With exactly one match, the search page is skipped and goUSER opens that entry using
            ' seldap's DN and domain number.
            nvQuery.Add("action", "search")
            nvQuery.Add("dn", seldap.sDN)
            nvQuery.Add("domain", seldap.sDomainNumber)
            nvQuery.Add("senonce", sCookieNonce)
            goUSER(Nothing)
            Exit Sub
        End If

' Create failures and searches with a count other than one both arrive here to fill the
' placeholders.
DO_NOT_SEARCH:

        PageHtml = Replace(PageHtml, "$FOUND$", sMes)
        PageHtml = Replace(PageHtml, "$CREATEUSERERR$", createuerror)
        PageHtml = Replace(PageHtml, "$SEARCH$", sUserList)

        Dim sTemplate_users As String
        sTemplate_users = GetTemplate("users", True)

        ' The filled search page becomes the $CONTENT$ of the users template before sending.
        PageHtml = sTemplate_users.Replace("$CONTENT$", PageHtml)
        send_data(PageHtml, "")
        Exit Sub

ErrorHandler:
        ' Errors are only logged here; Resume Next returns to the statement after the one that
        ' failed.
        If Err.Number <> 0 Then
            mydebug.message("a", "goSEARCH.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    'escapes the characters that would change the structure of an LDAP filter, the * wildcard is kept
    Private Function EscapeLdapFilterValue(ByVal sValue As String) As String
        ' Nothing becomes an empty string, which would leave only the wildcard, as in (sn=*).
        If sValue Is Nothing Then Return ""
        ' The backslash is replaced first so that the backslashes added by the later escapes are
        ' not escaped again. For example, "a(b" becomes "a\28b", while a typed * stays a wildcard.
        Return sValue.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function
#End Region

End Module
