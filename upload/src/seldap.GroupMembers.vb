Imports System.DirectoryServices

Partial Friend Class seldap

    ''' <summary>
    ''' Parallel arrays filled by getgroupmembersthread: the same index holds one group's cn in
    ''' sGroupMembers and its distinguished name in sGroupMembersDN.
    ''' </summary>
    Public sGroupMembers() As String
    Public sGroupMembersDN() As String
    ''' <summary>
    ''' Filled by remoteldap, which fails when either of these two is empty. The group attribute
    ''' names the membership attribute in non-AD group filters, and sLdapFilter is the base clause
    ''' of the user search in checkgroupthread.
    ''' </summary>
    Friend sLdapGroupAttribute As String
    Friend sLdapFilter As String
    ''' <summary>
    ''' Built by getgroupthread or checkgroupthread as an LDAP clause that limits users to one
    ''' group. It is empty when no group matched and set to a match-nothing clause when
    ''' getgroupthread hits an error.
    ''' </summary>
    Public sGroupFilter As String

    ''' <summary>
    ''' Escapes the characters that have special meaning in an LDAP filter value. Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(sValue As String) As String
        If sValue Is Nothing Then Return sValue
        ' The backslash is replaced first; otherwise the backslashes added by the later
        ' replacements would be escaped again. For example, "R&D (EU)*" becomes "R&D \28EU\29\2a".
        Return sValue.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")
    End Function

    ''' <summary>
    ''' Reads a group name and a stored Base64 hash from the current user's entry, then searches for
    ''' groups with that cn. It picks the first group whose cn plus sKey hashes to the stored value.
    ''' On success it sets sGroup to that cn and sGroupFilter to a membership clause for later user
    ''' searches.
    ''' </summary>
    Private Sub getgroupthread()
        On Error GoTo ErrorHandler
        Dim myPath As String
        Dim objMyADObject As DirectoryServices.DirectoryEntry
        Dim objMyReader As DirectoryServices.DirectorySearcher
        Dim sStoredHash As String
        Dim sGroupName As String
        Dim sWildcard As String
        Dim sMySearch As String
        Dim bMyResult As DirectoryServices.SearchResultCollection
        Dim sErrorDescription As String
        Dim iErrorNumber As Integer
        Dim oMyEntry As DirectoryServices.SearchResult
        Dim sHash As String

        Dim myAdAuthType As AuthenticationTypes = getauthenticationtype()
        mydebug.message("a", "seldap.getgroupthread.Auth Type=" & myAdAuthType.ToString, "")

        myPath = ""
        If Not sLdapBase = "" Then
            myPath = "/" & sLdapBase
        End If

        mydebug.message("a", "seldap.getgroupthread.Binding to LDAP with LDAP://" & sLdapActiveServer & myPath & " with Admin User " & sLdapAdminUser & " and password ", "")

        objMyADObject = New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & myPath, sLdapAdminUser, sLdapAdminPassword, myAdAuthType)
        objMyReader = New DirectoryServices.DirectorySearcher(objMyADObject)
        objMyReader.SearchScope = DirectoryServices.SearchScope.Subtree
        objMyReader.CacheResults = True

        objMyReader.PropertiesToLoad.Add("cn")
        objMyReader.PropertiesToLoad.Add("distinguishedname")
        objMyReader.PropertiesToLoad.Add("member")

        ' The page time limit and page size apply only when the type starts with "AD". A page size
        ' that is zero or less in the config leaves the searcher's default, which does no paging.
        If Left(sLdapType, 2) = "AD" Then
            objMyReader.ServerPageTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
            If AppEnvironment.lLdapPageSize > 0 Then objMyReader.PageSize = AppEnvironment.lLdapPageSize
        End If

        ' The server time limit uses the per-domain timeout from remoteldap for every directory
        ' type.
        objMyReader.ServerTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
        If AppEnvironment.bLdapReferralChasing Then
            objMyReader.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            objMyReader.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If

        ' Both values are cleared before the call, so values left by an earlier call cannot pass
        ' for this user's group name and hash.
        LDAPValue = ""
        LDAPValue2 = ""
        sReturn = gettwopropertymulti(DistinguishedName, sLdapAttribute2, 9, True, 8, False)
        ' On an error prefix the sub leaves sReturn as that call set it.
        If Left(sReturn, 3) = "ERR" Then
            mydebug.message("a", "seldap.getgroupthread.Error trying to get group data from SE8 and 9", "")
            Exit Sub
        End If

        ' With no group name stored, sGroup is cleared and sReturn keeps the value the property
        ' call returned, which is not an error.
        If LDAPValue = "" Then
            mydebug.message("a", "seldap.getgroupthread.No Group Set returning null", "")
            sGroup = ""
            Exit Sub
        End If

        sStoredHash = LDAPValue2
        mydebug.message("a", "seldap.getgroupthread.stored base64 hash=" & sStoredHash, "")
        ' A group name with no stored hash is treated as an error, because the hash is the only
        ' way to choose among groups that share the cn.
        If sStoredHash = "" Then
            mydebug.message("a", "seldap.getgroupthread.Error SE8 hash data has no value!", "")
            sReturn = "ERR, No Hash data found yet group name is set"
            Exit Sub
        End If

        sGroupName = LDAPValue
        mydebug.message("a", "seldap.getgroupthread.Group to search for is " & sGroupName, "")
        sWildcard = ""
        ' A name of exactly 14 characters gets a trailing '*', so the search also matches any
        ' longer cn that starts with those 14 characters.
        If sGroupName.Length = 14 Then
            sWildcard = "*"
        End If

        ' The wildcard is appended after escaping, so it stays a wildcard. For example, a
        ' 14-character name "ABCDEFGHIJKLMN" gives "(&(cn=ABCDEFGHIJKLMN*)(objectClass=group))".
        sMySearch = "(&(cn=" & EscapeLdapFilterValue(sGroupName) & sWildcard & ")(objectClass=group))"
        objMyReader.Filter = sMySearch

        ' Errors are caught inline here so the error from FindAll can be sorted. Err is copied
        ' straight away, before another statement can change it.
        On Error Resume Next
        bMyResult = objMyReader.FindAll
        sErrorDescription = Err.Description
        iErrorNumber = Err.Number
        If Not Err.Number = 0 Then
            ' These two codes are treated as the server not responding. They are logged with the
            ' LDAP timeout alert and set bTryNextServer. Any other error clears it.
            If iErrorNumber = -2147016646 Or iErrorNumber = -2147016689 Then
                mydebug.message("a", "seldap.getgroupthread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
            Else
                mydebug.message("a", "seldap.getgroupthread.LDAP Error " & sErrorDescription & " " & iErrorNumber, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrorDescription, AuditLog.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrorDescription
                bTryNextServer = False
            End If
            Exit Sub
        End If
        On Error GoTo ErrorHandler

        mydebug.message("a", "seldap.getgroupthread.Found " & bMyResult.Count & " Groups", "")
        ' Both are reset before the loop, so if no group's hash matches, sGroup and sGroupFilter
        ' stay empty.
        sGroup = ""
        sGroupFilter = ""

        For Each oMyEntry In bMyResult
            ' Only the first cn value is hashed, with sKey appended. The same group name under a
            ' different key gives a different hash and is not matched.
            sHash = getMd5Hash(oMyEntry.Properties("cn")(0) & sKey, True)
            mydebug.message("a", "seldap.getgroupthread.This Group Hash=" & sHash, "")
            ' The first matching group wins and the loop is left at once.
            If sHash = sStoredHash Then
                sGroup = oMyEntry.Properties("cn")(0)
                mydebug.message("a", "seldap.getgroupthread.Found Group " & sGroup, "")

                If Left(sLdapType, 2) = "AD" Then
                    Dim sDN As String
                    sDN = oMyEntry.Properties("distinguishedname")(0)
                    sDN = EscapeLdapFilterValue(sDN)
                    ' With this config flag set, Active Directory's in-chain matching rule lets
                    ' one memberof clause also match users in nested groups.
                    If AppEnvironment.bDCis2003SP2orHigher Then
                        sGroupFilter = "(memberof:1.2.840.113556.1.4.1941:=" & sDN & ")"
                    Else
                        ' Without the in-chain rule, the clause covers direct members of the
                        ' group. An extra memberof clause is added for each direct member that is
                        ' itself a group, so nesting is followed one level only.
                        sGroupFilter = "(memberof=" & sDN & ")"

                        Dim iMemberCount As Long
                        Dim bFoundSubGroup As Boolean = False
                        For iMemberCount = 0 To oMyEntry.Properties("member").Count - 1
                            mydebug.message("a", "seldap.getgroupthread.check for sub group in attribute member " & oMyEntry.Properties("member")(iMemberCount), "")

                            Dim objSubADReader As DirectoryServices.DirectorySearcher
                            objSubADReader = New DirectoryServices.DirectorySearcher(objMyADObject)
                            objSubADReader.SearchScope = DirectoryServices.SearchScope.Subtree
                            objSubADReader.PropertiesToLoad.Add("distinguishedname")
                            ' Each member value gets its own subtree search, which succeeds only
                            ' if the member is a group object with that exact DN.
                            objSubADReader.Filter = "(&(objectclass=group)(distinguishedname=" & EscapeLdapFilterValue(oMyEntry.Properties("member")(iMemberCount)) & "))"

                            Dim bSubGroups As DirectoryServices.SearchResultCollection
                            bSubGroups = objSubADReader.FindAll
                            mydebug.message("a", "seldap.getgroupthread.SubGroups Count=" & bSubGroups.Count, "")
                            If bSubGroups.Count > 0 Then
                                bFoundSubGroup = True
                                ' The member DN is read and escaped again because sDN still holds
                                ' the parent group's escaped DN.
                                sDN = oMyEntry.Properties("member")(iMemberCount)
                                sDN = EscapeLdapFilterValue(sDN)
                                sGroupFilter = sGroupFilter & "(memberof=" & sDN & ")"
                            End If
                            bSubGroups.Dispose()
                        Next iMemberCount

                        ' The clauses are ORed only when a sub-group was added. For example, group
                        ' G with sub-group S gives "(|(memberof=G)(memberof=S))", and with no
                        ' sub-group the single memberof clause stays as it is.
                        If bFoundSubGroup Then
                            sGroupFilter = "(|" & sGroupFilter & ")"
                        End If
                    End If
                Else
                    mydebug.message("a", "seldap.getgroupthread.User Path=" & oMyEntry.Path, "")
                    sGroupFilter = "(" & sLdapGroupAttribute & "=" & Mid(oMyEntry.Path, oMyEntry.Path.LastIndexOf("/") + 2) & ")"
                End If
                mydebug.message("a", "seldap.getgroupthread.GroupFilter=" & sGroupFilter, "")
                ' On a match the sub returns here without setting sReturn, so sReturn keeps the
                ' value the property call returned.
                bMyResult.Dispose()
                Exit Sub
            End If
        Next oMyEntry

        ' This is reached only when no group's hash matched the stored one.
        sReturn = "OK"
        bTryNextServer = False
        bMyResult.Dispose()

        Exit Sub

ErrorHandler:
        If Not Err.Number = 0 Then
            mydebug.message("a", "seldap.getgroupthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number, "")
            ' A filter no entry matches, so callers that restrict by sGroupFilter stay restricted.
            sGroupFilter = "(!(objectClass=*))"
            sReturn = "ERR, " & Err.Description
            bTryNextServer = False
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Runs getgroupmembersthread through server_loop and returns the sReturn that the thread left.
    ''' Because the handler resumes at the next statement, the return still runs after an error.
    ''' </summary>
    Public Function getgroupmembers() As String
        On Error GoTo ErrorHandler
        server_loop(AddressOf getgroupmembersthread)
        Return sReturn

ErrorHandler:
        If Not Err.Number = 0 Then
            mydebug.message("a", "seldap.getgroupmembers.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    Private Sub getgroupmembersthread()
        On Error GoTo ErrorHandler
        Dim myPath As String
        Dim objMyADObject As DirectoryServices.DirectoryEntry
        Dim objMyReader As DirectoryServices.DirectorySearcher
        Dim bMyResult As DirectoryServices.SearchResultCollection
        Dim oMyEntry As DirectoryServices.SearchResult
        Dim nFound As Integer

        Dim sErrorDescription As String
        Dim iErrorNumber As Integer

        Dim myAdAuthType As AuthenticationTypes = getauthenticationtype()
        mydebug.message("a", "seldap.getgroupmembersthread.Auth Type=" & myAdAuthType.ToString, "")

        myPath = ""
        If Not sLdapBase = "" Then
            myPath = "/" & sLdapBase
        End If

        mydebug.message("a", "seldap.getgroupmembersthread.Binding to LDAP with LDAP://" & sLdapActiveServer & myPath & " with Admin User " & sLdapAdminUser & " and password ", "")

        objMyADObject = New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & myPath, sLdapAdminUser, sLdapAdminPassword, myAdAuthType)
        objMyReader = New DirectoryServices.DirectorySearcher(objMyADObject)
        objMyReader.SearchScope = DirectoryServices.SearchScope.Subtree
        objMyReader.CacheResults = True

        objMyReader.PropertiesToLoad.Add("cn")
        objMyReader.PropertiesToLoad.Add("distinguishedname")

        If Left(sLdapType, 2) = "AD" Then
            objMyReader.ServerPageTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
            If AppEnvironment.lLdapPageSize > 0 Then objMyReader.PageSize = AppEnvironment.lLdapPageSize
        End If

        objMyReader.ServerTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
        If AppEnvironment.bLdapReferralChasing Then
            objMyReader.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            objMyReader.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If

        ' The in-chain matching rule on member finds every group that holds DistinguishedName as a
        ' direct or nested member. This filter is used whatever the directory type is.
        objMyReader.Filter = "(member:1.2.840.113556.1.4.1941:=" & DistinguishedName & ")"
        ' A non-empty sFilter narrows the result and must be given without its outer parentheses.
        ' For example, "cn=Sales*" gives "(&(member:1.2.840.113556.1.4.1941:=dn)(cn=Sales*))".
        ' sFilter is shared state, so a value left by checkgroupthread also applies here.
        If Not sFilter = "" Then
            objMyReader.Filter = "(&" & objMyReader.Filter & "(" & sFilter & "))"
        End If

        mydebug.message("a", "seldap.getgroupmembersthread.Search Filter set to " & objMyReader.Filter, "")

        On Error Resume Next
        bMyResult = objMyReader.FindAll

        sErrorDescription = Err.Description
        iErrorNumber = Err.Number
        If Not Err.Number = 0 Then
            If iErrorNumber = -2147016646 Or iErrorNumber = -2147016689 Then
                mydebug.message("a", "seldap.getgroupmembersthread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
            Else
                mydebug.message("a", "seldap.getgroupmembersthread.LDAP Error " & sErrorDescription & " " & iErrorNumber, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrorDescription, AuditLog.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrorDescription
                bTryNextServer = False
            End If
            Exit Sub
        End If
        On Error GoTo ErrorHandler

        mydebug.message("a", "seldap.getgroupmembersthread.Found " & bMyResult.Count & " Groups", "")
        ' The arrays are sized to the result count. With no results, ReDim to -1 gives empty
        ' arrays, not Nothing.
        ReDim sGroupMembers(bMyResult.Count - 1)
        ReDim sGroupMembersDN(bMyResult.Count - 1)

        nFound = 0
        For Each oMyEntry In bMyResult
            sGroupMembers(nFound) = oMyEntry.Properties("cn")(0)

            Dim sDN As String
            sDN = oMyEntry.Properties("distinguishedname")(0)
            ' Each '/' in the DN is escaped with a backslash. For example, "cn=a/b,o=x" is stored
            ' as "cn=a\/b,o=x".
            sGroupMembersDN(nFound) = Replace(sDN, "/", "\/")
            nFound = nFound + 1
        Next oMyEntry

        sReturn = "OK"
        bTryNextServer = False
        bMyResult.Dispose()

        Exit Sub

' Unlike the other thread subs in this class, this handler resumes at the next statement. An error
' on one entry therefore skips that statement, and the sub can still reach "OK".
ErrorHandler:
        If Not Err.Number = 0 Then
            mydebug.message("a", "seldap.getgroupmemberthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Checks that the user belongs to sGroup. These preconditions return an error before any
    ''' directory access, and "*" is rejected outright as a group name.
    ''' </summary>
    Public Function checkgroup() As String
        On Error GoTo ErrorHandler
        If sGroup = "" Then
            checkgroup = "ERR, Group not set"
            Exit Function
        End If
        If sGroup = "*" Then
            checkgroup = "ERR, Group can not be *"
            Exit Function
        End If
        If DistinguishedName = "" Then
            checkgroup = "ERR, DN is not set"
            Exit Function
        End If

        server_loop(AddressOf checkgroupthread)
        Return sReturn

ErrorHandler:
        If Not Err.Number = 0 Then
            mydebug.message("a", "seldap.checkgroup.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Finds sGroup by its exact escaped cn and builds sGroupFilter from it, as getgroupthread
    ''' does. It then runs searchldapuser in count mode for the user's own DN within that group. The
    ''' result is "OK,True" only when exactly one user matches.
    ''' </summary>
    Private Sub checkgroupthread()
        On Error GoTo ErrorHandler
        Dim myPath As String
        Dim objMyADObject As DirectoryServices.DirectoryEntry
        Dim objMyReader As DirectoryServices.DirectorySearcher
        Dim sMySearch As String
        Dim bMyResult As DirectoryServices.SearchResultCollection

        Dim sErrorDescription As String
        Dim iErrorNumber As Integer

        Dim myAdAuthType As AuthenticationTypes = getauthenticationtype()
        mydebug.message("a", "seldap.checkgroupthread.Auth Type=" & myAdAuthType.ToString, "")

        myPath = ""
        If Not sLdapBase = "" Then
            myPath = "/" & sLdapBase
        End If

        mydebug.message("a", "seldap.checkgroupthread.Binding to LDAP with LDAP://" & sLdapActiveServer & myPath & " with Admin User " & sLdapAdminUser & " and password ", "")

        objMyADObject = New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & myPath, sLdapAdminUser, sLdapAdminPassword, myAdAuthType)
        objMyReader = New DirectoryServices.DirectorySearcher(objMyADObject)
        objMyReader.SearchScope = DirectoryServices.SearchScope.Subtree
        objMyReader.CacheResults = True

        objMyReader.PropertiesToLoad.Add("cn")
        objMyReader.PropertiesToLoad.Add("distinguishedname")
        objMyReader.PropertiesToLoad.Add("member")

        ' This search sets only the server time limit and has no page settings, even for AD types.
        objMyReader.ServerTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
        If AppEnvironment.bLdapReferralChasing Then
            objMyReader.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            objMyReader.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If

        sMySearch = "(&(cn=" & EscapeLdapFilterValue(sGroup) & ")(objectClass=group))"
        mydebug.message("a", "seldap.checkgroupthread.search filter=" & sMySearch, "")
        objMyReader.Filter = sMySearch

        On Error Resume Next
        bMyResult = objMyReader.FindAll
        sErrorDescription = Err.Description
        iErrorNumber = Err.Number
        If Not Err.Number = 0 Then
            If iErrorNumber = -2147016646 Or iErrorNumber = -2147016689 Then
                mydebug.message("a", "seldap.checkgroupthread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
            Else
                mydebug.message("a", "seldap.checkgroupthread.LDAP Error " & sErrorDescription & " " & iErrorNumber, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrorDescription, AuditLog.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrorDescription
                bTryNextServer = False
            End If
            Exit Sub
        End If
        On Error GoTo ErrorHandler

        mydebug.message("a", "seldap.checkgroupthread.Found " & bMyResult.Count & " Groups", "")
        ' When several groups share the cn, only the first result is used.
        If bMyResult.Count > 0 Then
            Dim sMyName As String
            sMyName = bMyResult.Item(0).Properties("cn")(0)
            mydebug.message("a", "seldap.checkgroupthread.Found Group " & sMyName, "")

            If Left(sLdapType, 2) = "AD" Then
                Dim sDN As String
                sDN = bMyResult.Item(0).Properties("distinguishedname")(0)
                sDN = EscapeLdapFilterValue(sDN)
                If AppEnvironment.bDCis2003SP2orHigher Then
                    sGroupFilter = "(memberof:1.2.840.113556.1.4.1941:=" & sDN & ")"
                Else
                    sGroupFilter = "(memberof=" & sDN & ")"

                    Dim iMemberCount As Long
                    Dim bFoundSubGroup As Boolean = False
                    For iMemberCount = 0 To bMyResult.Item(0).Properties("member").Count - 1
                        mydebug.message("a", "seldap.checkgroupthread.check for sub group in attribute member " & bMyResult.Item(0).Properties("member")(iMemberCount), "")

                        Dim objSubADReader As DirectoryServices.DirectorySearcher
                        objSubADReader = New DirectoryServices.DirectorySearcher(objMyADObject)
                        objSubADReader.SearchScope = DirectoryServices.SearchScope.Subtree
                        objSubADReader.PropertiesToLoad.Add("distinguishedname")
                        objSubADReader.Filter = "(&(objectclass=group)(distinguishedname=" & EscapeLdapFilterValue(bMyResult.Item(0).Properties("member")(iMemberCount)) & "))"

                        Dim bSubGroups As DirectoryServices.SearchResultCollection
                        bSubGroups = objSubADReader.FindAll
                        mydebug.message("a", "seldap.checkgroupthread.SubGroups Count=" & bSubGroups.Count, "")
                        If bSubGroups.Count > 0 Then
                            bFoundSubGroup = True
                            sDN = bMyResult.Item(0).Properties("member")(iMemberCount)
                            sDN = EscapeLdapFilterValue(sDN)
                            sGroupFilter = sGroupFilter & "(memberof=" & sDN & ")"
                        End If
                        bSubGroups.Dispose()
                    Next iMemberCount

                    If bFoundSubGroup Then
                        sGroupFilter = "(|" & sGroupFilter & ")"
                    End If
                End If
            Else
                mydebug.message("a", "seldap.checkgroupthread.User Path=" & bMyResult.Item(0).Path, "")
                sGroupFilter = "(" & sLdapGroupAttribute & "=" & Mid(bMyResult.Item(0).Path, bMyResult.Item(0).Path.LastIndexOf("/") + 2) & ")"
            End If
            mydebug.message("a", "seldap.checkgroupthread.GroupFilter=" & sGroupFilter, "")

            Dim sMySearchText As String

            ' The combined filter needs sLdapFilter without its outer parentheses. For example,
            ' "objectClass=user", DN "cn=u,o=x" and group clause "(memberof=cn=g,o=x)" give
            ' "(&(objectClass=user)(distinguishedname=cn=u,o=x)(memberof=cn=g,o=x))".
            sMySearchText = "(&(" & sLdapFilter & ")"
            sMySearchText = sMySearchText & "(distinguishedname=" & DistinguishedName & ")"
            sMySearchText = sMySearchText & sGroupFilter
            sMySearchText = sMySearchText & ")"

            ' searchldapuser reads sFilter and bCountOnly from instance fields. Both stay set
            ' after this sub, so later searches on this instance see them.
            sFilter = sMySearchText
            bCountOnly = True
            sReturn = searchldapuser()
            mydebug.message("a", "seldap.checkgroupthread.search returned " & sReturn, "")
            If Left(sReturn, 3) = "ERR" Then
                bMyResult.Dispose()
                Exit Sub
            End If

        End If

        ' A group that is not found gives "OK,False", not an error. "True" needs both a found
        ' group and a user count of exactly "1".
        If bMyResult.Count > 0 AndAlso sUserCount = "1" Then
            sReturn = "OK,True"
        Else
            sReturn = "OK,False"
        End If
        bMyResult.Dispose()

        bTryNextServer = False

        Exit Sub

ErrorHandler:
        If Not Err.Number = 0 Then
            mydebug.message("a", "seldap.checkgroupthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number, "")
            sReturn = "ERR, " & Err.Description
            bTryNextServer = False
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The arguments are stored in instance fields rather than passed on. The DistinguishedName set
    ''' here stays in place for later checkgroup and member searches on this instance.
    ''' </summary>
    Public Function deloneproperty(sMyDN As String, sMyProperty As String) As String
        On Error GoTo ErrorHandler

        DistinguishedName = sMyDN
        sProperty = sMyProperty

        server_loop(AddressOf delonepropertythread)

        Return sReturn

ErrorHandler:
        If Not Err.Number = 0 Then
            mydebug.message("a", "seldap.deloneproperty.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

End Class
