Option Strict Off
Option Explicit On

Imports System.IO
Imports System.DirectoryServices
Imports System.DirectoryServices.DirectoryServicesPermission
Imports System.DirectoryServices.ActiveDirectory
Imports Utimaco.SafeGuard.AdministrationConsole.Scripting

Partial Friend Class seldap 'v 6.0.4

    ''' <summary>
    ''' Fills sGroupMembers and sGroupMembersDN with the cn and DN of every object whose member
    ''' chain reaches DistinguishedName. Reports through sReturn ("OK" or "ERR,...") and sets
    ''' bTryNextServer when the caller should fail over.
    ''' </summary>
    Private Sub getgroupmembersthread() '6.1.0
        On Error GoTo checkerror

        'Set the time for the thread ID
        Dim sTextID As String = "["
        sTextID = sTextID & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim lAuthType As AuthenticationTypes = AuthenticationTypes.ServerBind
        ' A server string ending in 636, such as "dc1:636", binds with Encryption. Any other
        ' server string uses ServerBind.
        If Strings.Right(sLdapActiveServer, 3) = "636" Then
            lAuthType = AuthenticationTypes.Encryption
        End If

        mydebug.message("a", sTextID & "seldap.getgroupmembersthread.Auth Type=" & lAuthType.ToString)

        Dim sBase As String = ""
        If Not sLdapBase = "" Then
            sBase = "/" & sLdapBase
        End If

        mydebug.message("a", sTextID & "seldap.getgroupmembersthread.Binding to LDAP with LDAP://" & sLdapActiveServer & sBase & " with Admin User " & sLdapAdminUser & " and password " & "********")

        Dim DE As New DirectoryEntry("LDAP://" & sLdapActiveServer & sBase, sLdapAdminUser, sLdapAdminPassword, lAuthType)
        Dim DirSearch As New DirectorySearcher(DE)

        DirSearch.SearchScope = DirectoryServices.SearchScope.Subtree
        DirSearch.CacheResults = True

        DirSearch.PropertiesToLoad.Add("cn")
        DirSearch.PropertiesToLoad.Add("distinguishedname")

        ' Paging settings apply only when sLdapType starts with "AD". Other directory types get
        ' only the server time limit set below.
        If Strings.Left(sLdapType, 2) = "AD" Then
            'Unable to limit server time in LDAP query to 5 seconds, as it results in incomplete data returned. Timeout is set on thread and is still treated as a server error.
            'set serverpaging max time to number of seconds until timeout - this ensures that the server won't try paging for longer than the timeout
            'limited to 1000 - too large a number samaccountname query sometimes replies as attribute too long
            DirSearch.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
            ' A page size of 0 or less leaves paging off.
            If AppSettings.lLdapPageSize > 0 Then
                DirSearch.PageSize = AppSettings.lLdapPageSize 'Returns LDAP query results in pages, 0=disabled
            End If
        End If

        'set server time limit - this will prevent the server leaving queries running
        DirSearch.ServerTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)

        If AppSettings.bLdapReferralChasing = True Then
            DirSearch.ReferralChasing = ReferralChasingOption.All
        Else
            DirSearch.ReferralChasing = ReferralChasingOption.None
        End If

        ' The in-chain matching rule follows nested membership. The result is every group that
        ' holds the DN directly or through sub-groups, not only the direct ones. The DN is escaped
        ' so that *, ( and ) in it cannot change the filter.
        DirSearch.Filter = "(member:1.2.840.113556.1.4.1941:=" & ldapfiltervalue(DistinguishedName) & ")"

        mydebug.message("a", sTextID & "seldap.getgroupmembersthread.Search Filter set to " & DirSearch.Filter)

        'if cacheresults is set to false then lstresult will be null if a search returns no entries - if cacheresults ois set to true then lstresult contains zero entries

        'Perform search - on error ignore errors and check the error number below
        Dim lstResults As SearchResultCollection
        Dim sErr As String
        Dim lret As Integer
        ' Errors from FindAll must be captured instead of jumping to checkerror, so that the error
        ' code can choose between failover and plain failure.
        On Error Resume Next
        lstResults = DirSearch.FindAll
        ' Read Err before any other statement runs, because a later call could reset it.
        sErr = Err.Description
        lret = Err.Number
        If Not Err.Number = 0 Then
            'check for list of errors where we will try next server
            If lret = -2147016646 Or lret = -2147016689 Then
                'server timeout error
                mydebug.message("a", sTextID & "seldap.getgroupmembersthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
            Else
                'other error
                mydebug.message("a", sTextID & "seldap.getgroupmembersthread.LDAP Error " & sErr & " " & lret)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErr, AuditLogger.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErr
                bTryNextServer = False
            End If
            ' The member arrays keep whatever a previous call left in them.
            DE.Dispose()
            Exit Sub
        End If

        ' Restore the handler so that later errors are logged and execution resumes at the next
        ' statement.
        On Error GoTo checkerror

        mydebug.message("a", sTextID & "seldap.getgroupmembersthread.Found " & lstResults.Count & " Groups")

        ' With zero results the upper bound is -1, which gives empty arrays rather than an error.
        ReDim sGroupMembers(lstResults.Count - 1)
        ReDim sGroupMembersDN(lstResults.Count - 1)
        'add user entries to the array
        Dim i As Integer
        Dim sResult As SearchResult
        Dim sDomainDN As String
        i = 0
        For Each sResult In lstResults
            sGroupMembers(i) = CStr(sResult.Properties("cn")(0))
            sDomainDN = CStr(sResult.Properties("distinguishedname")(0))
            ' A slash in a DN is written as \/, e.g. "CN=a/b,DC=x" becomes "CN=a\/b,DC=x".
            sGroupMembersDN(i) = Replace(sDomainDN, "/", "\/")
            i = i + 1
        Next

        sReturn = "OK"
        bTryNextServer = False

        lstResults.Dispose()
        DE.Dispose()

        Exit Sub

checkerror:
        'check for errors
        If Err.Number <> 0 Then
            mydebug.message("a", sTextID & "seldap.getgroupmemberthread.---------- WARNING ERROR " & Err.Description & " " & CStr(Err.Number))
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Returns "OK,True", "OK,False" or an "ERR,..." text. Each attempt runs on a worker thread
    ''' limited to dLdaptimeout seconds, with at most one switch to the other server.
    ''' </summary>
    Function checkgroup() As String '6.1.0
        On Error GoTo checkerror

        'Set the time for the thread ID
        Dim sTextID As String = "["
        sTextID = sTextID & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim myThread As System.Threading.Thread

        Dim iPass As Int16
        iPass = 1

        'check if group is set
        If sGroup = "" Then
            'error no user set
            checkgroup = "ERR, Group not set"
            Exit Function
        End If
        ' The group name goes into a cn equality filter, so "*" would match every group.
        If sGroup = "*" Then
            'error group can not be *, as this would list all groups in a huge query, use getgroupmembers instead
            checkgroup = "ERR, Group can not be *"
            Exit Function
        End If

        'check if dn is set
        If DistinguishedName = "" Then
            'error dn not set
            checkgroup = "ERR, DN is not set"
            Exit Function
        End If

        mydebug.message("a", sTextID & "seldap.checkgroup.Active Ldap Server=" & sLdapActiveServer)

        ' An empty active server falls back to server 1. Otherwise the last server stored in the
        ' ini file is tried first.
        If sLdapActiveServer = "" Then
            'last server used is not set - to setup server 1 as default
            sLdapActiveServer = sLdapServer1
        End If

CheckGroupTryNextServer:

        mydebug.message("a", sTextID & "seldap.checkgroup.Starting LDAP list groups thread")
        ' The query runs on a background thread so that an unresponsive server cannot block past
        ' the timeout and cannot keep the process alive.
        myThread = New System.Threading.Thread(AddressOf checkgroupthread)
        myThread.IsBackground = True
        myThread.Start()

        ' With Option Strict Off the Double converts to milliseconds, e.g. 5 seconds becomes 5000
        ' and 2.5 becomes 2500.
        If myThread.Join(dLdaptimeout * 1000) = True Then 'Second argument = timeout in ms
            mydebug.message("a", sTextID & "seldap.checkgroup.thread completed OK")
        Else
            mydebug.message("a", sTextID & "seldap.checkgroup.### Thread Timed Out ###")
            ' A timeout counts as a server failure even when the worker thread set bTryNextServer
            ' to False.
            bTryNextServer = True
            myThread.Abort()
        End If

        myThread = Nothing

        If bTryNextServer = True Then

CheckGroupTryNextServer10:

            'timed out or error connecting - try the next server in the list, or exit with an error if all servers have been tried
            If iPass = 2 Then
                'already tried server 1 and server 2
                mydebug.message("a", sTextID & "seldap.checkgroup.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                checkgroup = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Exit Function
            Else
                'connections timed out, try next server
                If sLdapActiveServer = sLdapServer1 Then
                    ' "none" and an empty string both mean that no second server is configured.
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        'no second server configured
                        mydebug.message("a", sTextID & "seldap.checkgroup.2nd Server is not set") 'server 2 not configured
                        log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                        checkgroup = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                        Exit Function
                    Else
                        'try second server
                        mydebug.message("a", sTextID & "seldap.checkgroup.Trying server " & sLdapServer2)
                        sLdapActiveServer = sLdapServer2
                        ' Domain 1 uses the unprefixed key. Other domains prefix the number, e.g.
                        ' "2LdapActiveServer". The next call then starts on the server that last
                        ' answered.
                        If Not sDomainNumber = "1" Then
                            inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                        Else
                            inifile.update("LdapActiveServer", sLdapActiveServer, "")
                        End If
                        iPass = iPass + 1
                        GoTo CheckGroupTryNextServer
                    End If
                Else
                    'try first server (must be using server 2, but may have server 1 down) - this will keep retrying server 1 until server 2 is configured
                    mydebug.message("a", sTextID & "seldap.checkgroup.Trying server " & sLdapServer1)
                    ' Any active server other than server 1 switches back to server 1, including
                    ' when server 2 was the one that just failed.
                    sLdapActiveServer = sLdapServer1
                    If Not sDomainNumber = "1" Then
                        inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                    Else
                        inifile.update("LdapActiveServer", sLdapActiveServer, "") 'v 6.1.0
                    End If
                    iPass = iPass + 1
                    GoTo CheckGroupTryNextServer
                End If
            End If
        End If

        ' sReturn was written by the worker thread that completed within the timeout.
        checkgroup = sReturn

        Exit Function

checkerror:
        'check for errors
        If Err.Number <> 0 Then
            mydebug.message("a", sTextID & "seldap.checkgroup.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Finds the group by cn, builds a membership filter for it and counts users that match both
    ''' that filter and DistinguishedName.
    ''' </summary>
    Private Sub checkgroupthread() '6.1.0
        On Error GoTo checkerror

        'Set the time for the thread ID
        Dim sTextID As String = "["
        sTextID = sTextID & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim sDomainDN As String
        Dim sResultGroup As String

        'List the groups

        Dim lAuthType As AuthenticationTypes = AuthenticationTypes.ServerBind
        If Strings.Right(sLdapActiveServer, 3) = "636" Then
            lAuthType = AuthenticationTypes.Encryption
        End If

        mydebug.message("a", sTextID & "seldap.checkgroupthread.Auth Type=" & lAuthType.ToString)

        Dim sBase As String = ""
        If Not sLdapBase = "" Then
            sBase = "/" & sLdapBase
        End If

        mydebug.message("a", sTextID & "seldap.checkgroupthread.Binding to LDAP with LDAP://" & sLdapActiveServer & sBase & " with Admin User " & sLdapAdminUser & " and password " & "********")

        Dim DE As New DirectoryEntry("LDAP://" & sLdapActiveServer & sBase, sLdapAdminUser, sLdapAdminPassword, lAuthType)
        Dim DirSearch As New DirectorySearcher(DE)

        DirSearch.SearchScope = DirectoryServices.SearchScope.Subtree
        DirSearch.CacheResults = True

        DirSearch.PropertiesToLoad.Add("cn")
        DirSearch.PropertiesToLoad.Add("distinguishedname")
        ' Direct member DNs are needed only for the sub-group scan on older domain controllers.
        DirSearch.PropertiesToLoad.Add("member") ' return a collection of dn that are members of the group

        'Unable to limit server time in LDAP query to 5 seconds, as it results in incomplete data returned. Timeout is set on thread and is still treated as a server error.
        'set server time limit - this will prevent the server leaving queries running
        DirSearch.ServerTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)

        If AppSettings.bLdapReferralChasing = True Then
            DirSearch.ReferralChasing = ReferralChasingOption.All
        Else
            DirSearch.ReferralChasing = ReferralChasingOption.None
        End If

        ' objectClass=group limits the match to groups. The cn is escaped, so a name with ( or *
        ' is matched literally.
        Dim sGroupFilter2 As String = "(&(cn=" & ldapfiltervalue(sGroup) & ")(objectClass=group))"

        mydebug.message("a", sTextID & "seldap.checkgroupthread.search filter=" & sGroupFilter2)

        DirSearch.Filter = sGroupFilter2

        'if cacheresults is set to false then lstresult will be null if a search returns no entries - if cacheresults ois set to true then lstresult contains zero entries

        'Perform search - on error ignore errors and check the error number below
        Dim lstResults As SearchResultCollection
        Dim sErr As String
        Dim lret As Integer
        On Error Resume Next
        lstResults = DirSearch.FindAll
        sErr = Err.Description
        lret = Err.Number
        If Not Err.Number = 0 Then
            'check for list of errors where we will try next server
            If lret = -2147016646 Or lret = -2147016689 Then
                'server timeout error
                mydebug.message("a", sTextID & "seldap.checkgroupthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
            Else
                'other error
                mydebug.message("a", sTextID & "seldap.checkgroupthread.LDAP Error " & sErr & " " & lret)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErr, AuditLogger.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErr
                bTryNextServer = False
            End If
            DirSearch.Dispose()
            DE.Dispose()
            Exit Sub
        End If

        On Error GoTo checkerror

        mydebug.message("a", sTextID & "seldap.checkgroupthread.Found " & lstResults.Count & " Groups")


        If lstResults.Count > 0 Then
            'get first group returned - normally there should only be one
            sResultGroup = CStr(lstResults(0).Properties("cn")(0)) 'get first instance of cn (set to be an array to enable other fields to be loaded)
            mydebug.message("a", sTextID & "seldap.checkgroupthread.Found Group " & sResultGroup)

            If Strings.Left(sLdapType, 2) = "AD" Then
                sDomainDN = CStr(lstResults(0).Properties("distinguishedname")(0))
                sDomainDN = Replace(ldapfiltervalue(sDomainDN), "/", "\/") 'escape characters in the dn as per LDAP standards

                ' On newer domain controllers one in-chain memberof clause covers every nesting
                ' level.
                If AppSettings.bDCis2003SP2orHigher Then
                    'Create Recursive AD group lookup filter
                    sGroupFilter = "(memberof:1.2.840.113556.1.4.1941:=" & sDomainDN & ")"
                Else
                    'slow version - search for sub groups, 100 times slower than looking for user accounts in a Group of groups
                    sGroupFilter = "(memberof=" & sDomainDN & ")"

                    Dim bGroupOfGroups As Boolean = False
                    Dim a5 As Long
                    For a5 = 0 To lstResults(0).Properties("member").Count - 1 'for each DN in the member list
                        mydebug.message("a", sTextID & "seldap.checkgroupthread.check for sub group in attribute member " & lstResults(0).Properties("member").Item(a5))
                        'get the dn of the group found and add to the group member filter
                        Dim DirSearch4b As New DirectorySearcher(DE)

                        DirSearch4b.SearchScope = DirectoryServices.SearchScope.Subtree

                        'retrieve nothing but the cn and dn properties, so the query will be fast
                        DirSearch4b.PropertiesToLoad.Add("distinguishedname")

                        'search for the specific dn and sub groups
                        DirSearch4b.Filter = "(&(objectclass=group)(distinguishedname=" & ldapfiltervalue(lstResults(0).Properties("member").Item(a5)) & "))"

                        Dim lstResults4b As System.DirectoryServices.SearchResultCollection
                        lstResults4b = DirSearch4b.FindAll
                        mydebug.message("a", sTextID & "seldap.checkgroupthread.SubGroups Count=" & lstResults4b.Count)
                        If lstResults4b.Count > 0 Then
                            'sub group returned from search, therefore there must be a group in the group
                            bGroupOfGroups = True 'group in group detected
                            sDomainDN = CStr(lstResults(0).Properties("member").Item(a5))
                            sDomainDN = Replace(ldapfiltervalue(sDomainDN), "/", "\/") 'escape characters in the dn as per LDAP standards
                            ' Clauses accumulate, e.g. group G with sub-groups S1 and S2 gives
                            ' (memberof=G)(memberof=S1)(memberof=S2).
                            sGroupFilter = sGroupFilter & "(memberof=" & sDomainDN & ")"
                        End If
                        lstResults4b.Dispose()
                        DirSearch4b.Dispose()
                    Next
                    ' The OR wrapper is added only when a sub-group was found, so a plain group
                    ' keeps the single "(memberof=G)" clause.
                    If bGroupOfGroups = True Then
                        'if group in group detected then add the OR extensions to the filter
                        sGroupFilter = "(|" & sGroupFilter & ")"
                    End If
                End If

            Else
                mydebug.message("a", sTextID & "seldap.checkgroupthread.User Path=" & lstResults(0).Path)
                'get member in attribute derived from path
                sGroupFilter = "(" & sLdapGroupAttribute & "=" & Mid(lstResults(0).Path, lstResults(0).Path.LastIndexOf("/") + 2) & ")"
            End If
            mydebug.message("a", sTextID & "seldap.checkgroupthread.GroupFilter=" & sGroupFilter)

            'search the root for all objects that have the group as a membership, and  a user object class
            Dim sFilter As String

            'filter by user-ID
            sFilter = "(&(" & sLdapFilter & ")"
            sFilter = sFilter & "(distinguishedname=" & ldapfiltervalue(DistinguishedName) & ")"
            sFilter = sFilter & sGroupFilter
            sFilter = sFilter & ")"

            'just get a count - set opbject to get 1 result only - default setting
            Me.sFilter = sFilter
            bCountOnly = True
            sReturn = searchldapuser()
            mydebug.message("a", sTextID & "seldap.checkgroupthread.search returned " & sReturn)
            ' An error from the user search is passed on unchanged. bTryNextServer keeps whatever
            ' value the search left in it.
            If Strings.Left(sReturn, 3) = "ERR" Then
                lstResults.Dispose()
                DirSearch.Dispose()
                DE.Dispose()
                Exit Sub
            End If
        End If

        ' Only a count of exactly "1" counts as membership.
        If lstResults.Count > 0 AndAlso sUserCount = "1" Then
            sReturn = "OK,True"
        Else
            sReturn = "OK,False"
        End If

        ' Reaching this line means the query answered, so no failover.
        bTryNextServer = False

        lstResults.Dispose()
        DirSearch.Dispose()
        DE.Dispose()

        Exit Sub

checkerror:
        'check for errors
        If Err.Number <> 0 Then
            mydebug.message("a", sTextID & "seldap.checkgroupthread.---------- WARNING ERROR " & Err.Description & " " & CStr(Err.Number))
            sReturn = "ERR, " & Err.Description
            bTryNextServer = False
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Stores its arguments in fields for the worker thread. It then uses the same timeout and
    ''' two-server failover as checkgroup and returns the worker's sReturn.
    ''' </summary>
    Function deloneproperty(sMyDN As String, sMyProperty As String) As String 'v 6.0.4
        On Error GoTo checkerror

        'Set the time for the thread ID
        Dim sTextID As String = "["
        sTextID = sTextID & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim myThread As System.Threading.Thread

        Dim iPass As Int16

        ' The worker thread reads these fields, not the arguments.
        DistinguishedName = sMyDN
        sProperty = sMyProperty

        If sLdapActiveServer = "" Then
            'last server used is not set - to setup server 1 as default
            sLdapActiveServer = sLdapServer1
        End If

        ' iPass is set before the retry label, so jumping back does not reset it.
        iPass = 1
delonepropertyTryNextServer:
        mydebug.message("a", sTextID & "seldap.deloneproperty.Starting Auth LDAP User Thread with Password=" & "********")
        myThread = New System.Threading.Thread(AddressOf delonepropertythread)
        myThread.IsBackground = True
        myThread.Start()

        If myThread.Join(dLdaptimeout * 1000) = True Then 'Second argument = timeout in ms
            mydebug.message("a", sTextID & "seldap.deloneproperty.thread completed OK")
        Else
            mydebug.message("a", sTextID & "seldap.deloneproperty.### Thread Timed Out ###")
            bTryNextServer = True
            myThread.Abort()
        End If

        myThread = Nothing

        If bTryNextServer = True Then

delonepropertyTryNextServer10:

            'timed out or error connecting - try the next server in the list, or exit with an error if all servers have been tried
            If iPass = 2 Then
                'already tried server 1 and server 2
                mydebug.message("a", sTextID & "seldap.deloneproperty.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                deloneproperty = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Exit Function
            Else
                'connections timed out, try next server
                If sLdapActiveServer = sLdapServer1 Then
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        'no second server configured
                        mydebug.message("a", sTextID & "seldap.deloneproperty.2nd Server is not set") 'server 2 not configured
                        ' This entry is logged against the DN rather than sUserID.
                        log.Add(AuditLogger.MessageType.Warning, DistinguishedName, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                        deloneproperty = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                        Exit Function
                    Else
                        'try second server
                        mydebug.message("a", sTextID & "seldap.deloneproperty.Trying server " & sLdapServer2)
                        sLdapActiveServer = sLdapServer2
                        If Not sDomainNumber = "1" Then
                            inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                        Else
                            inifile.update("LdapActiveServer", sLdapActiveServer, "")
                        End If
                        iPass = iPass + 1
                        GoTo delonepropertyTryNextServer
                    End If
                Else
                    'try first server (must be using server 2, but may have server 1 down) - this will keep retrying server 1 until server 2 is configured
                    mydebug.message("a", sTextID & "seldap.deloneproperty.Trying server " & sLdapServer1)
                    sLdapActiveServer = sLdapServer1
                    If Not sDomainNumber = "1" Then
                        inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                    Else
                        inifile.update("LdapActiveServer", sLdapActiveServer, "")
                    End If
                    iPass = iPass + 1
                    GoTo delonepropertyTryNextServer
                End If
            End If

        End If

        deloneproperty = sReturn

        Exit Function

        'Error handling
checkerror:
        'check for errors
        If Err.Number <> 0 Then
            mydebug.message("a", sTextID & "seldap.deloneproperty.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    'escape a value for use inside an LDAP search filter (RFC 4515)
    Private Shared Function ldapfiltervalue(ByVal sValue As String) As String
        ' Nothing gives an empty string.
        If sValue Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        ' Each character is escaped on its own, so a backslash added here is never escaped a
        ' second time. For example, a*(b) becomes a\2a\28b\29. All other characters pass through
        ' unchanged.
        For Each c As Char In sValue
            Select Case c
                Case "\"c : sb.Append("\5c")
                Case "*"c : sb.Append("\2a")
                Case "("c : sb.Append("\28")
                Case ")"c : sb.Append("\29")
                Case ChrW(0) : sb.Append("\00")
                Case Else : sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

End Class
