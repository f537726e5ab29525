' Looks up directory groups over LDAP for the seldap class. One worker lists groups whose cn
' starts with a search string and builds HTML link rows. Another reads a stored group name and
' hash, finds the group whose keyed MD5 hash matches, and turns it into a membership filter. The
' workers run on background threads and report only through shared fields such as sReturn,
' bTryNextServer, sGroup, sGroupFilter, sGroupList and sGroupDN. getgroup and getgroupmembers
' start a worker and wait at most dLdaptimeout seconds; on a timeout or a no-response error they
' switch sLdapActiveServer to the other configured server, store that choice, and try once more.
Imports System.DirectoryServices
Imports System.Web.HttpUtility
Imports System.Threading
Imports Utimaco.Safeguard.Utility

Partial Class seldap

    ''' <summary>
    ''' Lists groups whose cn begins with sGroupToFind and appends one HTML link row per group to
    ''' sGroupList. The outcome is reported only through sReturn ("OK" or "ERR,...") and
    ''' bTryNextServer, so the caller reads those fields after the thread ends.
    ''' </summary>
    Private Sub searchldapgroupthread()
        ' Any runtime error after this point is logged by the eh handler, and execution resumes at
        ' the following statement, so a failing step does not end the method.
        On Error GoTo eh

        Dim sEH, sThreadID As String : sEH = "[" : sThreadID = sEH & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim auth As AuthenticationTypes : auth = AuthenticationTypes.ServerBind

        ' A server string ending in port 636 switches the bind to encrypted; any other value,
        ' including one with no port, uses a plain server bind.
        If Right(sLdapActiveServer, 3) = "636" Then auth = AuthenticationTypes.Encryption

        mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.Auth Type=" & auth.ToString)


        ' The prefix is added to the shared sLdapBase field itself rather than to a local copy, so
        ' later binds from this object see the changed base.
        If Left(sLdapChangePasswordOnNextLogin, 3) = "Mac" Then
            sLdapBase = "cn=groups," & sLdapBase
        End If

        Dim sdnfull As String = ""
        If sLdapBase <> "" Then sdnfull = "/" & sLdapBase


        mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.Binding to LDAP with " & "LDAP://" & sLdapActiveServer & sdnfull & " with Admin User " & sLdapAdminUser & " and password ********")
        Dim LDAPConnect As New DirectoryEntry("LDAP://" & sLdapActiveServer & sdnfull, sLdapAdminUser, sLdapAdminPassword, auth)

        Dim searcher As New DirectorySearcher(LDAPConnect)

        searcher.SearchScope = SearchScope.Subtree
        searcher.CacheResults = True
        searcher.PropertiesToLoad.Add("cn")
        searcher.PropertiesToLoad.Add("distinguishedname")

        ' Sorting, the page time limit and paging are applied only for directory types starting
        ' with "AD". A page size of zero or less leaves paging off.
        If Left(sLdapType, 2) = "AD" Then
            If AppSettings.bEnableLdapSort Then
                Dim o = New SortOption
                o.Direction = SortDirection.Ascending
                o.PropertyName = "cn"
                searcher.Sort = o
            End If
            searcher.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
            If AppSettings.lLdapPageSize > 0 Then searcher.PageSize = AppSettings.lLdapPageSize
        End If

        searcher.ServerTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
        If AppSettings.bLdapReferralChasing Then
            searcher.ReferralChasing = ReferralChasingOption.All
        Else
            searcher.ReferralChasing = ReferralChasingOption.None
        End If

        ' Backslash is replaced first so the backslashes added by the later replacements are not
        ' escaped again. The asterisk is not escaped, so an asterisk typed in the search text
        ' still acts as a wildcard.
        Dim sGroupToFindEscaped As String = Replace(Replace(Replace(Replace(sGroupToFind, "\", "\5c"), "(", "\28"), ")", "\29"), vbNullChar, "\00")
        If Left(sLdapType, 2) = "AD" Then
            ' The trailing asterisk makes this a prefix match: searching "Sales" finds both
            ' "Sales" and "SalesEast". Non-AD directories get no objectClass clause, so any entry
            ' with a matching cn is listed.
            searcher.Filter = "(&(cn=" & sGroupToFindEscaped & "*)(objectClass=group))"
        Else
            searcher.Filter = "(&(cn=" & sGroupToFindEscaped & "*))"
        End If

        Dim result As SearchResult, results As SearchResultCollection, sErrMsg As String, lErr As Integer

        ' Inline error handling covers only FindAll, so its error number can be classified below;
        ' the eh handler is restored afterwards.
        On Error Resume Next
        results = searcher.FindAll() : sErrMsg = Err.Description : lErr = Err.Number

        If Err.Number <> 0 Then
            ' These two error codes are treated as the server not answering, which sets
            ' bTryNextServer so the waiting caller switches servers. Any other error ends the
            ' attempt without a retry.
            If lErr = -2147016646 Or lErr = -2147016689 Then
                mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                searcher.Dispose()
                LDAPConnect.Dispose()
                Exit Sub
            Else
                mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.LDAP Error " & sErrMsg & " " & lErr)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrMsg, AuditLogger.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrMsg
                bTryNextServer = False
                searcher.Dispose()
                LDAPConnect.Dispose()
                Exit Sub
            End If
        End If

        On Error GoTo eh

        mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.Found " & results.Count & " Groups")

        ' sGroupCount holds the full result count, even when the limit below stops the rows short
        ' of it.
        sGroupCount = results.Count
        Dim i As Integer = results.Count, j As Integer = 0


        For Each result In results

            Dim sGroupCN, sGroupCNEncoded As String
            sGroupCN = result.Properties("cn").Item(0)
            mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.Found Group " & sGroupCN)
            ' The cn is URL-encoded for the query string and then HTML-encoded inside the href,
            ' and the visible text is HTML-encoded separately, so names containing &, < or quotes
            ' do not break the markup.
            sGroupCNEncoded = URLEncode(sGroupCN)
            mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.URL Encoded Group=" & sGroupCNEncoded)
            ' Rows are appended without clearing sGroupList first, so any earlier content stays in
            ' front of them.
            sGroupList = sGroupList & "<TR><TD class=""style7""><A href=""/secadmin/?ACTION=GROUPUPDATE&DOMAIN=" & HtmlEncode(sDomainName) & "&GROUP=" & HtmlEncode(sGroupCNEncoded) & """>" & HtmlEncode(sGroupCN) & "</A></TD></TR>"

            ' Only the first result's DN is kept. With sorting on, this is the alphabetically
            ' first cn; otherwise the server's order decides.
            If j = 0 Then
                sGroupDN = result.Properties("distinguishedname").Item(0)
                mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.First Group DN=" & sGroupDN)
            End If


            j = j + 1
            ' The check comes after the increment, so the loop stops after the 201st group: j is
            ' 200 after the 200th row, which is not over the limit, and 201 after the next row.
            If j > 200 Then
                mydebug.message("a", sThreadID & "seldap.200 Limit Reached")
                Exit For
            End If


        Next

        ' Success also clears bTryNextServer, so the caller's loop ends instead of switching
        ' servers.
        sReturn = "OK"
        bTryNextServer = False

        results.Dispose()
        searcher.Dispose()
        LDAPConnect.Dispose()
        Exit Sub

eh:
        ' Logs the error with its number and continues after the failed statement, so the
        ' remaining assignments and Dispose calls still run.
        If Err.Number <> 0 Then mydebug.message("a", sThreadID & "seldap.searchldapgroupthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number) : Resume Next
    End Sub

    ''' <summary>
    ''' Runs getgroupthread with server failover and returns its sReturn; sGroup and sGroupFilter
    ''' are left on the object for the caller. At most two attempts are made: one on the active
    ''' server and one on the other server.
    ''' </summary>
    Function getgroup() As String

        On Error GoTo eh

        Dim sEH, sThreadID As String : sEH = "[" : sThreadID = sEH & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        ' iLdapServer counts attempts, and a failure on the second attempt ends the loop with an
        ' error.
        Dim iLdapServer As Short : iLdapServer = 1
        mydebug.message("a", sThreadID & "seldap.getgroup.Active Ldap Server=" & sLdapActiveServer)

        ' An empty active server falls back to the first configured server.
        If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1

        Dim t As Thread : Dim threadresult As Boolean
        Do
            mydebug.message("a", sThreadID & "seldap.getgroup.Starting LDAP list groups thread")
            t = New Threading.Thread(AddressOf getgroupthread)
            t.IsBackground = True
            t.Start()
            ' Join waits in milliseconds and dLdaptimeout is in seconds, e.g. 30 waits up to 30000
            ' ms. A timeout is handled like a no-response error, and the worker is aborted.
            threadresult = t.Join(dLdaptimeout * 1000)
            If threadresult Then : mydebug.message("a", sThreadID & "seldap.getgroup.thread completed OK") : Else : mydebug.message("a", sThreadID & "seldap.getgroup.### Thread Timed Out ###") : bTryNextServer = True : t.Abort() : End If
            t = Nothing

            ' Within a finished worker, bTryNextServer is set on its LDAP search paths; the
            ' timeout branch above sets it when the worker did not finish.
            If bTryNextServer Then

                If iLdapServer = 2 Then
                    'We have already tried the 2nd Server
                    mydebug.message("a", sThreadID & "seldap.getgroup.Tried both servers, none responding")
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                End If

                ' From server 1 the fallback is server 2, unless server 2 is blank or "none". From
                ' any other active server, normally server 2, the fallback is server 1.
                If sLdapActiveServer = sLdapServer1 Then
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        mydebug.message("a", sThreadID & "seldap.getgroup.2nd Server is not set")
                        log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                        Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                    Else
                        mydebug.message("a", sThreadID & "seldap.getgroup.Trying server " & sLdapServer2)
                        ' The new active server is written to the ini file so later requests start
                        ' with it. Domain 1 uses the plain key and other domains prefix their
                        ' number, e.g. domain 3 writes 3LdapActiveServer.
                        sLdapActiveServer = sLdapServer2 : If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "") Else inifile.update("LdapActiveServer", sLdapActiveServer, "")
                        iLdapServer = iLdapServer + 1
                    End If
                Else
                    'We have tried the Active Server so lets try the 1st Server
                    mydebug.message("a", sThreadID & "seldap.getgroup.Trying server " & sLdapServer1)
                    sLdapActiveServer = sLdapServer1 : If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "") Else inifile.update("LdapActiveServer", sLdapActiveServer, "")
                    iLdapServer = iLdapServer + 1
                End If
            Else
                Exit Do
            End If

        Loop While True


        ' Reached only after a worker finished without asking for another server. sReturn is
        ' whatever that worker stored, which can still be an error text.
        Return sReturn

eh:
        If Err.Number <> 0 Then mydebug.message("a", sThreadID & "seldap.getgroup.---------- WARNING ERROR " & Err.Description) : Resume Next

    End Function

    ''' <summary>
    ''' Reads a group name and its stored hash for the entry at DistinguishedName, searches for
    ''' groups with that cn, and accepts the first whose keyed MD5 hash matches. It then sets sGroup
    ''' to that cn and sGroupFilter to an LDAP filter that selects the group's members; with no
    ''' match both stay empty and sReturn is "OK".
    ''' </summary>
    Private Sub getgroupthread()

        On Error GoTo eh

        Dim sEH, sThreadID As String : sEH = "[" : sThreadID = sEH & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim auth As AuthenticationTypes : auth = AuthenticationTypes.ServerBind


        If Right(sLdapActiveServer, 3) = "636" Then auth = AuthenticationTypes.Encryption

        mydebug.message("a", sThreadID & "seldap.getgroupthread.Auth Type=" & auth.ToString)


        Dim sdnfull As String = ""
        If sLdapBase <> "" Then sdnfull = "/" & sLdapBase

        mydebug.message("a", sThreadID & "seldap.getgroupthread.Binding to LDAP with " & "LDAP://" & sLdapActiveServer & sdnfull & " with Admin User " & sLdapAdminUser & " and password ********")
        Dim LDAPConnect As New DirectoryEntry("LDAP://" & sLdapActiveServer & sdnfull, sLdapAdminUser, sLdapAdminPassword, auth)

        Dim searcher As New DirectorySearcher(LDAPConnect)

        searcher.SearchScope = SearchScope.Subtree
        searcher.CacheResults = True
        searcher.PropertiesToLoad.Add("cn")
        searcher.PropertiesToLoad.Add("distinguishedname")
        ' member is loaded so that direct sub-groups can be checked when the in-chain matching
        ' rule is not used.
        searcher.PropertiesToLoad.Add("member")

        If Left(sLdapType, 2) = "AD" Then
            searcher.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
            If AppSettings.lLdapPageSize > 0 Then searcher.PageSize = AppSettings.lLdapPageSize
        End If

        searcher.ServerTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
        If AppSettings.bLdapReferralChasing Then
            searcher.ReferralChasing = ReferralChasingOption.All
        Else
            searcher.ReferralChasing = ReferralChasingOption.None
        End If

        ' Both values are cleared so that a failed or partial read cannot leave a previous call's
        ' name or hash behind.
        LDAPValue = ""
        LDAPValue2 = ""


        ' LDAPValue is used below as the group cn and LDAPValue2 as the stored base64 hash. An
        ' "ERR" result ends the thread with that text left in sReturn.
        sReturn = gettwopropertymulti(DistinguishedName, sLdapAttribute2, 9, True, 8, False)

        If Left(sReturn, 3) = "ERR" Then
            mydebug.message("a", sThreadID & "seldap.getgroupthread.Error trying to get group data from SE8 and 9")
            Exit Sub
        End If

        ' A missing group name is not treated as an error: sGroup is emptied and sReturn keeps the
        ' value the read returned.
        If LDAPValue = "" Then
            mydebug.message("a", sThreadID & "seldap.getgroupthread.No Group Set returning null")
            sGroup = ""
            Exit Sub
        End If

        Dim sHashB64 As String = LDAPValue2
        mydebug.message("a", sThreadID & "seldap.getgroupthread.stored base64 hash=" & sHashB64)
        ' A name without a hash cannot be checked against the search results, so it is reported as
        ' an error.
        If sHashB64 = "" Then
            mydebug.message("a", sThreadID & "seldap.getgroupthread.Error SE8 hash data has no value!")
            sReturn = "ERR, No Hash data found yet group name is set"
            Exit Sub
        End If

        Dim sGroupCN As String = LDAPValue
        mydebug.message("a", sThreadID & "seldap.getgroupthread.Group to search for is " & sGroupCN)


        Dim sWildcard As String = ""
        ' A stored name of exactly 14 characters is searched as a prefix, so groups whose cn only
        ' starts with it are also returned; the hash comparison below picks among them.
        If sGroupCN.Length = 14 Then sWildcard = "*"

        ' Unlike the listing search, the asterisk is escaped here, so the stored name is matched
        ' literally and only the appended wildcard acts as one.
        Dim sFilter As String = "(&(cn=" & Replace(Replace(Replace(Replace(Replace(sGroupCN, "\", "\5c"), "*", "\2a"), "(", "\28"), ")", "\29"), vbNullChar, "\00") & sWildcard & ")(objectClass=group))"

        searcher.Filter = sFilter

        Dim result As SearchResult, results As SearchResultCollection, sErrMsg As String, lErr As Integer

        On Error Resume Next
        results = searcher.FindAll() : sErrMsg = Err.Description : lErr = Err.Number

        If Err.Number <> 0 Then
            If lErr = -2147016646 Or lErr = -2147016689 Then
                mydebug.message("a", sThreadID & "seldap.getgroupthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                searcher.Dispose()
                LDAPConnect.Dispose()
                Exit Sub
            Else
                mydebug.message("a", sThreadID & "seldap.getgroupthread.LDAP Error " & sErrMsg & " " & lErr)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrMsg, AuditLogger.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrMsg
                bTryNextServer = False
                searcher.Dispose()
                LDAPConnect.Dispose()
                Exit Sub
            End If
        End If

        On Error GoTo eh

        mydebug.message("a", sThreadID & "seldap.getgroupthread.Found " & results.Count & " Groups")
        ' Cleared before the loop so that a search with no hash match returns an empty group and
        ' an empty filter.
        sGroup = "" : sGroupFilter = ""
        For Each result In results

            Dim sSearchGroupCNHash, sSearchGroupCN As String
            ' The hash covers the cn followed by AppSettings.sKey. Only a cn whose hash with the
            ' same key equals the stored value is accepted, which selects one exact group among
            ' the prefix matches.
            sSearchGroupCNHash = getMd5Hash(result.Properties("cn").Item(0) & AppSettings.sKey, True)
            mydebug.message("a", sThreadID & "seldap.getgroupthread.This Group Hash=" & sSearchGroupCNHash)
            If sSearchGroupCNHash = sHashB64 Then
                sGroup = result.Properties("cn").Item(0)
                mydebug.message("a", sThreadID & "seldap.getgroupthread.Found Group " & sGroup)

                If Left(sLdapType, 2) = "AD" Then
                    Dim sDN As String
                    sDN = result.Properties("distinguishedname").Item(0)
                    sDN = Replace(sDN, "/", "\/")
                    ' The OID is the Active Directory in-chain matching rule, which matches
                    ' members at any nesting depth in a single clause. Without it, the filter is
                    ' built from direct membership plus one level of sub-groups.
                    If AppSettings.bDCis2003SP2orHigher Then
                        sGroupFilter = "(memberof:1.2.840.113556.1.4.1941:=" & sDN & ")"
                    Else
                        sGroupFilter = "(memberof=" & sDN & ")"
                        Dim bSubGroup As Boolean : bSubGroup = False
                        ' Each member value is looked up as a group, and each one found adds a
                        ' memberof clause. Members of the sub-groups' own sub-groups are not
                        ' covered.
                        For i As Long = 0 To result.Properties("member").Count - 1
                            mydebug.message("a", sThreadID & "seldap.getgroupthread.check for sub group in attribute member " & result.Properties("member")(i))
                            Dim searcher2 As New DirectorySearcher(LDAPConnect)
                            searcher2.SearchScope = SearchScope.Subtree
                            searcher2.PropertiesToLoad.Add("distinguishedname")
                            ' The member DN is escaped for the filter, so a DN containing
                            ' parentheses, asterisks or backslashes is matched literally.
                            searcher2.Filter = "(&(objectclass=group)(distinguishedname=" & Replace(Replace(Replace(Replace(Replace(result.Properties("member")(i), "\", "\5c"), "*", "\2a"), "(", "\28"), ")", "\29"), vbNullChar, "\00") & "))"
                            Dim results2 As SearchResultCollection = searcher2.FindAll()
                            mydebug.message("a", sThreadID & "seldap.getgroupthread.SubGroups Count=" & results2.Count)
                            If results2.Count > 0 Then
                                bSubGroup = True
                                sDN = result.Properties("member")(i)
                                sDN = Replace(sDN, "/", "\/")
                                sGroupFilter = sGroupFilter & "(memberof=" & sDN & ")"
                            End If
                            results2.Dispose()
                            searcher2.Dispose()
                        Next

                        ' The OR wrapper is added only when a sub-group was found: group G with
                        ' sub-group S gives (|(memberof=G)(memberof=S)), while a group with none
                        ' keeps the single (memberof=G).
                        If bSubGroup Then sGroupFilter = "(|" & sGroupFilter & ")"

                    End If

                Else

                    mydebug.message("a", sThreadID & "seldap.getgroupthread.User Path=" & result.Path)
                    sGroupFilter = "(" & sLdapGroupAttribute & "=" & Mid(result.Path, result.Path.LastIndexOf("/") + 2) & ")"
                End If


                mydebug.message("a", sThreadID & "seldap.getgroupthread.GroupFilter=" & sGroupFilter)




                ' Only the first hash match is used; any later results are ignored.
                Exit For
            End If
        Next

        sReturn = "OK"
        bTryNextServer = False

        results.Dispose()
        searcher.Dispose()
        LDAPConnect.Dispose()
        Exit Sub

eh:
        If Err.Number <> 0 Then mydebug.message("a", sThreadID & "seldap.getgroupthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number) : Resume Next
    End Sub

    ''' <summary>
    ''' Uses the same failover loop as getgroup but runs getgroupmembersthread. At most two attempts
    ''' are made, and the returned text is either that worker's sReturn or a no-server error.
    ''' </summary>
    Function getgroupmembers() As String

        On Error GoTo eh

        Dim sEH, sThreadID As String : sEH = "[" : sThreadID = sEH & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim iLdapServer As Short : iLdapServer = 1
        mydebug.message("a", sThreadID & "seldap.getgroupmembers.Active Ldap Server=" & sLdapActiveServer)

        If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1


        Dim t As Thread : Dim threadresult As Boolean
        Do
            mydebug.message("a", sThreadID & "seldap.getgroupmembers.Starting LDAP list groups thread")
            t = New Threading.Thread(AddressOf getgroupmembersthread)
            t.IsBackground = True
            t.Start()
            ' As in getgroup, a worker still running after dLdaptimeout seconds is aborted and
            ' counted as a server failure.
            threadresult = t.Join(dLdaptimeout * 1000)
            If threadresult Then : mydebug.message("a", sThreadID & "seldap.getgroupmembers.thread completed OK") : Else : mydebug.message("a", sThreadID & "seldap.getgroupmembers.### Thread Timed Out ###") : bTryNextServer = True : t.Abort() : End If
            t = Nothing

            If bTryNextServer Then

                If iLdapServer = 2 Then
                    'We have already tried the 2nd Server
                    mydebug.message("a", sThreadID & "seldap.getgroupmembers.Tried both servers, none responding")
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                End If

                If sLdapActiveServer = sLdapServer1 Then
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        mydebug.message("a", sThreadID & "seldap.getgroupmembers.2nd Server is not set")
                        log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                        Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                    Else
                        mydebug.message("a", sThreadID & "seldap.getgroupmembers.Trying server " & sLdapServer2)
                        sLdapActiveServer = sLdapServer2 : If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "") Else inifile.update("LdapActiveServer", sLdapActiveServer, "")
                        iLdapServer = iLdapServer + 1
                    End If
                Else
                    'We have tried the Active Server so lets try the 1st Server
                    mydebug.message("a", sThreadID & "seldap.getgroupmembers.Trying server " & sLdapServer1)
                    sLdapActiveServer = sLdapServer1 : If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "") Else inifile.update("LdapActiveServer", sLdapActiveServer, "")
                    iLdapServer = iLdapServer + 1
                End If
            Else
                Exit Do
            End If

        Loop While True

        ' Reached only once a worker has finished without asking for failover.
        Return sReturn

eh:
        If Err.Number <> 0 Then mydebug.message("a", sThreadID & "seldap.getgroupmembers.---------- WARNING ERROR " & Err.Description) : Resume Next

    End Function

End Class
