Imports System.DirectoryServices
Imports System.Web.HttpUtility
Imports System.IO
Imports System.Security.AccessControl
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Security.Principal
Imports System.Collections.Concurrent

Partial Class seldap

    ''' <summary>
    ''' LDAP filter used by searchldapuserthread. It must be set before searchldapuser is called,
    ''' because the thread copies it into the searcher unchanged.
    ''' </summary>
    Public sFilter As String
    ''' <summary>
    ''' When True, searchldapuserthread loads only cn and only counts the matches. It skips building
    ''' the HTML rows and filling sDNList, but still sizes sDNList to the full result count.
    ''' </summary>
    Public bCountOnly As Boolean
    Public sDomainName As String
    Public sGroupToFind As String
    ''' <summary>
    ''' Chooses how authldapuserthread authenticates. False binds directly to the LDAP server. True
    ''' writes a request through writeConnectorOutData and blocks on ldapAuthFileQueue for the
    ''' reply.
    ''' </summary>
    Friend bLdapUseConnector As Boolean
    ''' <summary>
    ''' Only its first three characters are checked here. A "Mac" prefix makes the group search look
    ''' under cn=groups below the configured base.
    ''' </summary>
    Friend sLdapChangePasswordOnNextLogin As String
    ''' <summary>
    ''' Appended as senonce to every user and group link built in the search threads.
    ''' </summary>
    Friend sCookieNonce As String

    ''' <summary>
    ''' Accumulated HTML table rows, one per listed user. The search thread appends with + and never
    ''' clears it, so a caller that reuses the instance must reset it.
    ''' </summary>
    Public sUserList As String
    ''' <summary>
    ''' Set to "0" at the start of each user search. It becomes the match count minus the admin
    ''' account if that account was seen, and it is not capped at the 200 listed rows.
    ''' </summary>
    Public sUserCount As String
    ''' <summary>
    ''' Resized to the raw result count on each successful search. Only the first s entries are
    ''' filled, so a skipped admin account or the 200-row cap leaves trailing Nothing slots.
    ''' </summary>
    Public sDNList() As String

    ''' <summary>
    ''' Accumulated HTML rows for group links. Like sUserList, it is appended to and not cleared
    ''' here.
    ''' </summary>
    Public sGroupList As String
    ''' <summary>
    ''' Total number of groups matched, taken before the 200-row cap is applied.
    ''' </summary>
    Public sGroupCount As String
    ''' <summary>
    ''' DN of the first group returned, which follows cn order when AD sorting is enabled.
    ''' </summary>
    Public sGroupDN As String

    ''' <summary>
    ''' Carries the password from authldapuser into authldapuserthread, since a ThreadStart delegate
    ''' takes no arguments.
    ''' </summary>
    Private sPassword As String

    ''' <summary>
    ''' Holds replies for connector-based authentication. authldapuserthread only consumes it with
    ''' Take, so something else must add the reply for each request.
    ''' </summary>
    Private ldapAuthFileQueue As BlockingCollection(Of String)


    '--------------------------------------------------------------------------------------------------------------
    Public Function setldap(ByRef sData As String) As String
        Dim sReturn As String = "ERR, Unknown Error"
        Try

            ' When both attribute settings name the same attribute, the write is delegated to
            ' setonepropertymulti. The GoTo then jumps straight to the label so its result is
            ' returned without binding here.
            If sLdapAttribute2 = sLdapAttribute Then
                sReturn = setonepropertymulti(DistinguishedName, sLdapAttribute, 7, sData, False)
                GoTo setldap
            End If

            Dim he As DirectoryEntry
            Dim str(0) As String
            Dim atType As System.DirectoryServices.AuthenticationTypes

            atType = getauthenticationtype()
            mydebug.message("a", "seldap.setldap.Auth Type=" + atType.ToString)

            mydebug.message("a", "seldap.setldap.Binding to LDAP with LDAP://" + sLdapActiveServer + "/" + DistinguishedName + _
             " With Admin User " + sLdapAdminUser + " And Password ")

            ' Binds as the configured admin account, not the user, so the write uses admin rights
            ' on the object at DistinguishedName.
            he = New DirectoryEntry("LDAP://" + sLdapActiveServer + "/" + DistinguishedName, sLdapAdminUser, sLdapAdminPassword, atType)
            str(0) = sLdapAttribute
            Try
                ' Loads only the one attribute into the property cache before it is replaced, so
                ' CommitChanges writes just that value.
                he.RefreshCache(str)
                he.Properties(sLdapAttribute).Value = sData
                mydebug.message("a", "seldap.setldap.Writing to Property " + sLdapAttribute + " from LDAP server " + sLdapActiveServer)
                he.CommitChanges()
                ' Success returns "OK" directly. Every other path falls through to the final
                ' Return with an "ERR," string or the delegated result.
                Return "OK"
            Catch ex As Exception
                ' Compares the first 29 characters, which is exactly the length of "The server is
                ' not operational". Any message starting with that text is treated as an
                ' unreachable server and logged as an LDAP timeout rather than a fatal write
                ' error.
                If Left(ex.Message, 29) = "The server is not operational" Then
                    mydebug.message("a", "seldap.setldap.LDAP Server failed to respond")
                    sReturn = "ERR,LDAP server " + sLdapActiveServer + _
                        " failed to respond in domain " + getdomainname(sDomainNumber)
                    log.Add(AuditLog.MessageType.Warning, _
                        sUserID, "LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                Else
                    mydebug.message("a", "seldap.setldap.LDAP Error " + ex.Message)
                    sReturn = "ERR, Error writing to ldap " + ex.Message

                    log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " + ex.Message, AuditLog.AlertType.None)
                End If

            End Try

' Target of the GoTo above. It sits inside the outer Try so execution continues to Return sReturn.
setldap:
        Catch ex As Exception
            mydebug.message("a", _
                    "seldap.setldap.---------- WARNING ERROR " + _
                     ex.Message)
        End Try
        Return sReturn
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Function authldapuser(ByVal sPassword_auth As String) As String
        On Error GoTo L0
        ' Must be stored before server_loop runs, because the worker thread reads the field rather
        ' than a parameter.
        sPassword = sPassword_auth
        ' The worker records its outcome in sReturn and bTryNextServer. sReturn is read here only
        ' after server_loop returns.
        server_loop(New ThreadStart(AddressOf authldapuserthread))
        authldapuser = sReturn
        Exit Function
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", _
                                        "seldap.authldapuser.---------- WARNING ERROR " + Err.Description)
            ' Resume Next continues after the failing statement, so the function still returns
            ' whatever sReturn holds.
            Resume Next
        End If
    End Function
    Private Sub authldapuserthread()
        On Error GoTo L0
        Dim authError As String
        mydebug.message("a", "######################Use connector=" & bLdapUseConnector.ToString)

        If bLdapUseConnector = False Then

            Dim atType As System.DirectoryServices.AuthenticationTypes

            atType = getauthenticationtype()
            mydebug.message("a", _
                            "seldap.authldapuserthread.Auth Type=" + _
                            atType.ToString)
            ' searchldapuserthread stores AD DNs with "/" escaped as "\/" for use in the ADsPath.
            ' The escape is removed only for the username. Example: stored "CN=A\/B,DC=x" stays
            ' escaped in the path but binds as user "CN=A/B,DC=x".
            Dim usernameForAuth = Replace(DistinguishedName, "\/", "/")

            mydebug.message("a", "seldap.authldapuserthread.Binding to LDAP://" + sLdapActiveServer + "/" + DistinguishedName + _
                " with user " & usernameForAuth & " and password ")


            ' Binds with the user's own DN and password. Success or failure of this bind decides
            ' the authentication result.
            Dim he = New DirectoryEntry("LDAP://" + sLdapActiveServer + "/" + DistinguishedName, usernameForAuth, sPassword, atType)
            Dim ds As New DirectorySearcher(he)

            ' A base-scope search of the user's own entry requesting one attribute is just enough
            ' to force the bind. DirectoryEntry does not contact the server until an operation
            ' like FindOne runs.
            ds.SearchScope = SearchScope.Base
            ds.PropertiesToLoad.Add("cn")

            If Left(sLdapType, 2) = "AD" Then
                ds.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
                ds.PageSize = 5000
            End If
            ' Switches to inline error handling so the FindOne error lands in Err for the Select
            ' below instead of jumping to L0.
            On Error Resume Next
            ds.FindOne()
            'authldapuser is also called from the password change function to replace the old password,
            'in this scenario the DN is not found with the base scope search
            authError = Err.Description
            Select Case Err.Number
                Case 0
                    authError = "OK"
                    ' Restores the L0 handler once the bind has succeeded, so a failure in Close
                    ' is logged and skipped.
                    On Error GoTo L0

                    he.Close()
                ' These numbers are treated as a rejected login. The result is "DENIED" with no
                ' audit warning and no retry on another server.
                Case 5, -2147023570 '  Error  5 Trying to call an object that no longer exists probably due to password change
                    authError = "DENIED"
                Case -2147016646, -2147016689 '-2147016646 is a real error that requires the web server to be restarted - 2147016689 means the LDAP server is not operational
                    mydebug.message("a", _
                                        "seldap.authldapuserthread.LDAP Server failed to respond")
                    log.Add(AuditLog.MessageType.Warning, _
                                    sUserID, "LDAP server " + sLdapActiveServer + " failed to respond in domain " + _
                                    getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)

                    sReturn = "ERR,LDAP server " + sLdapActiveServer + _
                        " failed to respond in domain " + getdomainname(sDomainNumber)
                    ' Asks the caller's server loop to try another server. Exit Sub leaves sReturn
                    ' as the error text instead of a verdict.
                    bTryNextServer = True
                    Exit Sub
                ' Any unrecognised bind error is logged with its number and reported as "DENIED",
                ' not as a server failure.
                Case Else
                    mydebug.message("a", _
                                    "seldap.authldapuserthread.---------- WARNING ERROR " + _
                                          authError + " Error number=" & Err.Number)
                    authError = "DENIED"
            End Select

            ' Only "OK" or "DENIED" reach this point. bTryNextServer is cleared so a wrong
            ' password is not retried against other servers.
            sReturn = authError
            mydebug.message("a", _
                                "seldap.authldapuserthread.returning " + authError)
            bTryNextServer = False
            Exit Sub
        Else


            ' Connector path. watcher() runs before the request is written. bTryNextServer is not
            ' changed in this branch.
            watcher()
            mydebug.message("a", "seldap.authldapuserthread Watcher function called")
            ' Request format is "a", then the DN, then ">", then the password. Example: DN
            ' "cn=bob,o=x" and password "pw" give "acn=bob,o=x>pw".
            Dim authData = "a" & DistinguishedName & ">" & sPassword
            writeConnectorOutData(authData)
            mydebug.message("a", "seldap.authldapuserthread Blocking until response received")
            ' Take blocks with no timeout until a reply is queued. The reply string becomes the
            ' result unchanged.
            sReturn = ldapAuthFileQueue.Take()
            mydebug.message("a", "seldap.authldapuserthread Response received")
        End If
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", _
                            "seldap.authldapuserthread.---------- WARNING ERROR " + _
                             Err.Description + " " & Err.Number)

            Resume Next
        End If
    End Sub

    '---------------------------------------------------------------------------------------------------------------------------
    Public Function searchldapuser() As String
        ' Reads sReturn after the loop finishes. The searched filter comes from sFilter and the
        ' results land in sUserList, sUserCount and sDNList.
        server_loop(New ThreadStart(AddressOf searchldapuserthread))
        searchldapuser = sReturn
        Exit Function
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", _
                                        "seldap.searchldapuser.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function
    Private Sub searchldapuserthread()
        On Error GoTo L0
        Dim atType As System.DirectoryServices.AuthenticationTypes
        atType = getauthenticationtype()
        mydebug.message("a", _
                        "seldap.searchldapuserthread.Auth Type=" + _
                        atType.ToString)
        Dim sBase As String
        Dim he As DirectoryEntry
        Dim ds As DirectorySearcher
        Dim searchresults As SearchResultCollection
        Dim searchresult As SearchResult
        Dim iCount, iErrNumber As Integer
        Dim sLogin, sFirstname, sSurname, newDN As String
        Dim authError As String
        Dim s As Short
        sBase = ""

        If sLdapBase <> "" Then
            sBase = "/" + sLdapBase
        End If
        sUserCount = "0"
        mydebug.message("a", _
           "seldap.searchldapuserthread.Binding to LDAP with LDAP://" + sLdapActiveServer + sBase + _
           " with Admin User " + sLdapAdminUser + " and password ")

        he = New DirectoryEntry("LDAP://" + sLdapActiveServer + sBase, sLdapAdminUser, sLdapAdminPassword, atType)
        ds = New DirectorySearcher(he)
        ' Only "base" and "sub" are recognised. Any other value, including empty, gives a
        ' one-level search.
        If sLdapSearchScope = "base" Then
            mydebug.message("a", "seldap.searchldapuserthread.LDAP Setting Scope to base")
            ds.SearchScope = SearchScope.Base
        ElseIf sLdapSearchScope = "sub" Then
            mydebug.message("a", "seldap.searchldapuserthread.LDAP Setting Scope to sub")
            ds.SearchScope = SearchScope.Subtree
        Else
            mydebug.message("a", "seldap.searchldapuserthread.LDAP Setting Scope to one")
            ds.SearchScope = SearchScope.OneLevel
        End If
        ds.CacheResults = True
        If bCountOnly = False Then 'only load these attributes for full searches
            ds.PropertiesToLoad.Add("objectClass") 'So you can tell if it is a group or AD user
            ds.PropertiesToLoad.Add("distinguishedname")
            ds.PropertiesToLoad.Add("givenname")
            ds.PropertiesToLoad.Add("sn")
            ' The login shown in each row comes from this configurable attribute, so it must also
            ' be requested here.
            ds.PropertiesToLoad.Add(sLdapUserIDAttribute)
            If Left(sLdapType, 2) = "AD" Then
                ' Sorting is only requested for AD and only when enabled, and it sorts by the same
                ' user ID attribute.
                If AppEnvironment.bEnableLdapSort = True Then 'AD throws an error if you sort by a non AD attribute 
                    Dim sortObject = New System.DirectoryServices.SortOption()
                    sortObject.Direction = SortDirection.Ascending
                    sortObject.PropertyName = sLdapUserIDAttribute
                    ds.Sort = sortObject
                End If
                ds.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
                ' A page size is set only when positive. With 0 the searcher does not use paged
                ' results.
                If AppEnvironment.lLdapPageSize > 0 Then
                    ds.PageSize = AppEnvironment.lLdapPageSize
                End If
            End If
        Else
            ds.PropertiesToLoad.Add("cn") 'nothing specified so to uuid etc
        End If
        ' Unlike the AD-only page time limit above, this server time limit applies to every
        ' directory type.
        ds.ServerTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
        ds.Filter = sFilter
        If AppEnvironment.bLdapReferralChasing = True Then
            ds.ReferralChasing = ReferralChasingOption.All
        Else
            ds.ReferralChasing = ReferralChasingOption.None

        End If
        mydebug.message("a", _
                        "seldap.searchldapuserthread.setting search filter to " + ds.Filter)
        ' Inline handling captures the FindAll error number and text before anything else can
        ' reset Err.
        On Error Resume Next
        searchresults = ds.FindAll
        authError = Err.Description
        iErrNumber = Err.Number

        If Err.Number <> 0 Then 'handle errors
            Select Case iErrNumber
                Case -2147016646, -2147016689 '-2147016646 is a real error that requires the web server to be restarted - 2147016689 means the LDAP server is not operational
                    mydebug.message("a", _
                                            "seldap.searchldapuserthread.LDAP Server failed to respond")
                    log.Add(AuditLog.MessageType.Warning, _
                                        sUserID, "LDAP server " + sLdapActiveServer + " failed to respond in domain " + _
                                        getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)

                    sReturn = "ERR,LDAP server " + sLdapActiveServer + _
                        " failed to respond in domain " + getdomainname(sDomainNumber)
                    bTryNextServer = True
                Case Else
                    mydebug.message("a", _
                                        "seldap.searchldapuserthread.LDAP Error " + authError + " " & iErrNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " + authError, AuditLog.AlertType.None)
                    sReturn = "ERR, LDAP Connect Returned " + authError
                    bTryNextServer = False
            End Select
            ' On error, sUserCount stays "0" from the start of the method, and sUserList and
            ' sDNList are left as they were.
            Exit Sub
        End If

        On Error GoTo L0
        mydebug.message("a", _
                        "seldap.searchldapuserthread.Found " + searchresults.Count.ToString + " Users")
        mydebug.message("a", _
                        "seldap.searchldapuserthread.sDomainNumber=" + sDomainNumber)
        ' Starts from the raw match count. It is decremented when the admin account appears so the
        ' reported count excludes it.
        iCount = searchresults.Count
        s = 0
        ' Sized to Count - 1. With zero results this gives ReDim(-1), an empty array.
        ReDim sDNList(searchresults.Count - 1)
        If bCountOnly = False Then
            For Each searchresult In searchresults
                Dim thisUserID As String = ""

                ' AD takes the distinguishedname attribute and escapes "/" as "\/" so the DN can
                ' be placed in an ADsPath. authldapuserthread undoes this for the username.
                If Left(sLdapType, 2) = "AD" Then
                    thisUserID = CType(searchresult.Properties("distinguishedname")(0), String)
                    thisUserID = Replace(thisUserID, "/", "\/")
                Else
                    mydebug.message("a", "seldap.searchldapuserthread.User Path=" & searchresult.Path)
                    thisUserID = Mid(searchresult.Path, searchresult.Path.LastIndexOf("/") + 2)
                End If
                mydebug.message("a", _
                                "seldap.searchldapuserthread.Found object " + _
                                searchresult.GetDirectoryEntry.Name)

                mydebug.message("a", "seldap.searchldapuserthread.DN=" & thisUserID)

                ' The admin bind account is hidden from the list. The comparison is
                ' case-insensitive but needs the same DN text form as sLdapAdminUser.
                If thisUserID.ToLower = sLdapAdminUser.ToLower Then
                    iCount -= 1

                    mydebug.message("a", "seldap.searchldapuserthread.skipping Ldap Admin User")
                Else
                    ' Overwrites the shared DistinguishedName on every listed result. After the
                    ' loop it holds the last listed user's DN, which setldap and
                    ' authldapuserthread use.
                    DistinguishedName = thisUserID
                    On Error Resume Next
                    ' Indexing (0) fails when the attribute is absent from the result. Each read
                    ' therefore runs under Resume Next and falls back to an empty string.
                    sLogin = CType(searchresult.Properties(sLdapUserIDAttribute)(0), String)
                    If Err.Number <> 0 Then sLogin = "" 'Needed to added for workspace - not sure why it flagged an error and returned nothing?
                    On Error GoTo L0
                    On Error Resume Next
                    sFirstname = CType(searchresult.Properties("givenname")(0), String)
                    If Err.Number <> 0 Then sFirstname = "" 'Needed to added for workspace - not sure why it flagged an error and returned nothing?
                    On Error GoTo L0
                    On Error Resume Next
                    sSurname = CType(searchresult.Properties("sn")(0), String)
                    If Err.Number <> 0 Then sSurname = "" 'Needed to added for workspace - not sure why it flagged an error and returned nothing?
                    On Error GoTo L0
                    mydebug.message("a", _
                                     "seldap.searchldapuserthread.Login=" + sLogin)
                    mydebug.message("a", _
                                    "seldap.searchldapuserthread.First Name=" + sFirstname)
                    mydebug.message("a", _
                                    "seldap.searchldapuserthread.Surname=" + sSurname)
                    ' The DN is URL-encoded for the query string. The displayed names are
                    ' HTML-encoded separately in the row below.
                    newDN = URLEncode(DistinguishedName)
                    mydebug.message("a", "seldap.searchldapuserthread.URL Encoded DN=" & newDN)
                    sUserList = sUserList + "<TR><TD width=130 >" + _
                        HtmlEncode(sFirstname) + "</TD><TD >" + HtmlEncode(sSurname) + _
                        "</TD><TD><A href=""/secadmin/?ACTION=USER&DN=" _
                        + newDN + "&DOMAIN=" + sDomainNumber + "&senonce=" + sCookieNonce + """>" + HtmlEncode(sLogin) + "</A></TD></TR>"

                    ' s counts listed rows only, so DNs are packed from index 0 and stay aligned
                    ' with the rows in sUserList.
                    sDNList(s) = DistinguishedName
                    s = s + 1
                End If
                ' Caps the listing at 200 rows. Example: 350 matches give 200 rows but sUserCount
                ' "350", or "349" if the admin account was skipped.
                If s >= 200 Then
                    mydebug.message("a", "seldap.200 Limit Reached")
                    Exit For
                End If

            Next
        End If
        searchresults.Dispose()
        sUserCount = CStr(iCount)
        sReturn = "OK"
        bTryNextServer = False
        Exit Sub
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", _
                                 "seldap.searchldapuserthread.---------- WARNING ERROR " + _
                                  Err.Description + " " & Err.Number)
            Resume Next
        End If
    End Sub

    Public Function searchldapgroup() As String
        On Error GoTo L0
        server_loop(New ThreadStart(AddressOf searchldapgroupthread))

        searchldapgroup = sReturn
        Exit Function
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", _
                                        "seldap.searchldapgroup.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function
    Private Sub searchldapgroupthread()
        On Error GoTo L0
        Dim atType As System.DirectoryServices.AuthenticationTypes
        atType = getauthenticationtype()
        mydebug.message("a", _
                        "seldap.searchldapgroupthread.Auth Type=" + _
                        atType.ToString)
        Dim sBase As String
        Dim he As DirectoryEntry
        Dim ds As DirectorySearcher
        Dim searchresults As SearchResultCollection
        Dim searchresult As SearchResult
        Dim iCount, i As Integer
        Dim sgroup, sGroupNEW As String
        Dim authError As String
        Dim iErrNumber As Integer
        ' This rewrites the field itself rather than a local copy, so the prefix is added to
        ' sLdapBase each time this runs on the same instance.
        If Left(sLdapChangePasswordOnNextLogin, 3) = "Mac" Then
            sLdapBase = "cn=groups," & sLdapBase
        End If
        sBase = ""
        If sLdapBase <> "" Then
            sBase = "/" + sLdapBase
        End If
        mydebug.message("a", _
           "seldap.searchldapgroupthread.Binding to LDAP with LDAP://" + sLdapActiveServer + sBase + _
           " with Admin User " + sLdapAdminUser + " and password ")
        he = New DirectoryEntry("LDAP://" + sLdapActiveServer + sBase, sLdapAdminUser, sLdapAdminPassword, atType)
        ds = New DirectorySearcher(he)
        ' Group searches are always subtree, unlike user searches, which follow sLdapSearchScope.
        ds.SearchScope = SearchScope.Subtree
        ds.CacheResults = True
        ds.PropertiesToLoad.Add("cn")
        ds.PropertiesToLoad.Add("distinguishedname")

        If Left(sLdapType, 2) = "AD" Then
            If AppEnvironment.bEnableLdapSort = True Then 'AD throws an error if you sort by a non AD attribute 
                Dim sortObject = New System.DirectoryServices.SortOption()
                sortObject.Direction = SortDirection.Ascending
                sortObject.PropertyName = "cn"
                ds.Sort = sortObject
            End If
            ds.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
            If AppEnvironment.lLdapPageSize > 0 Then
                ds.PageSize = AppEnvironment.lLdapPageSize
            End If
        End If
        ds.ServerTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
        If AppEnvironment.bLdapReferralChasing = True Then
            ds.ReferralChasing = ReferralChasingOption.All
        Else
            ds.ReferralChasing = ReferralChasingOption.None

        End If

        ' Matches groups whose cn starts with the escaped search text; AD also requires
        ' objectClass=group. Example: "Sales(EU)" gives
        ' "(&(cn=Sales\28EU\29*)(objectClass=group))". An empty search text gives cn=*.
        If Left(sLdapType, 2) = "AD" Then
            ds.Filter = "(&(cn=" + escapegroupfiltervalue(sGroupToFind) + "*)(objectClass=group))"
        Else
            ds.Filter = "(&(cn=" + escapegroupfiltervalue(sGroupToFind) + "*))"

        End If

        On Error Resume Next
        searchresults = ds.FindAll
        authError = Err.Description
        iErrNumber = Err.Number
        ' Both error branches exit. Only the unreachable-server case sets bTryNextServer to True.
        If Err.Number <> 0 Then

            Select Case iErrNumber
                Case -2147016646, -2147016689 '-2147016646 is a real error that requires the web server to be restarted - 2147016689 means the LDAP server is not operational
                    mydebug.message("a", _
                                            "seldap.searchldapgroupthread.LDAP Server failed to respond")
                    log.Add(AuditLog.MessageType.Warning, _
                                        sUserID, "LDAP server " + sLdapActiveServer + " failed to respond in domain " + _
                                        getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                    sReturn = "ERR,LDAP server " + sLdapActiveServer + _
                        " failed to respond in domain " + getdomainname(sDomainNumber)
                    bTryNextServer = True
                    Exit Sub
                Case Else
                    mydebug.message("a", _
                                        "seldap.searchldapgroupthread.LDAP Error " + authError + " " & iErrNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " + authError, AuditLog.AlertType.None)
                    sReturn = "ERR, LDAP Connect Returned " + authError
                    bTryNextServer = False
                    Exit Sub


            End Select
        End If
        On Error GoTo L0
        mydebug.message("a", _
        "seldap.searchldapgroupthread.Found " + searchresults.Count.ToString + " Groups")
        ' Full match count, recorded before the 200-row cap is applied in the loop.
        sGroupCount = CStr(searchresults.Count)

        'Process the results here
        iCount = searchresults.Count
        i = 0
        For Each searchresult In searchresults
            ' Unlike the user loop, this read has no local fallback. A result without cn goes
            ' through L0, which logs and resumes at the next statement.
            sgroup = CType(searchresult.Properties("cn")(0), String)
            mydebug.message("a", "seldap.searchldapgroupthread.Found Group " + sgroup)
            sGroupNEW = URLEncode(sgroup)
            mydebug.message("a", "seldap.searchldapgroupthread.URL Encoded Group=" & sGroupNEW)
            ' Group links carry sDomainName, while user links carry sDomainNumber. The cn is
            ' URL-encoded for the link and HTML-encoded for display.
            sGroupList = sGroupList + "<TR><TD class=""style7""><A href=""/secadmin/" +
                "?ACTION=GROUPUPDATE&senonce=" + sCookieNonce +
                     "&DOMAIN=" + sDomainName + "&GROUP=" + sGroupNEW + _
                    """>" + HtmlEncode(sgroup) + "</A></TD></TR>"
            ' Only the first result's DN is kept, so sGroupDN depends on result order, which is
            ' the cn sort when AD sorting is on.
            If i = 0 Then
                sGroupDN = CType(searchresult.Properties("distinguishedname")(0), String)
                mydebug.message("a", "seldap.searchldapgroupthread.First Group DN=" + sGroupDN)
            End If
            i = i + 1
            ' Stops listing after 200 groups. sGroupCount still reports the full total.
            If i >= 200 Then
                mydebug.message("a", "seldap.200 Limit Reached")
                Exit For
            End If

        Next
        searchresults.Dispose()
        sReturn = "OK"
        bTryNextServer = False
        Exit Sub
L0:

        If Err.Number <> 0 Then
            mydebug.message("a", _
                                 "seldap.searchldapgroupthread.---------- WARNING ERROR " + _
                                  Err.Description + " " & Err.Number)
            Resume Next
        End If
    End Sub

    Public Function getgroup() As String
        On Error GoTo L0
        server_loop(New ThreadStart(AddressOf getgroupthread))
        getgroup = sReturn
        Exit Function
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", _
                                        "seldap.getgroup.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Escapes the LDAP filter special characters backslash, "*", "(", ")" and NUL as "\" plus
    ''' their two hex digits, so user text cannot change the filter's structure. Backslash is
    ''' escaped too, so existing escapes are doubled. Example: "a*b" becomes "a\2ab".
    ''' </summary>
    Private Shared Function escapegroupfiltervalue(ByVal sValue As String) As String
        ' Nothing yields an empty string, which turns the group filter into a match on every cn.
        If sValue Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In sValue
            Select Case c
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function


End Class
