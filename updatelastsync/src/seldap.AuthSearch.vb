Imports Utimaco.SafeGuard.AdministrationConsole.Scripting

Friend Partial Class seldap

    ' ########################## Authenticate LDAP User Thread ####################################
    Private Sub authldapuserthread()
        ' Errors outside the guarded search jump to errorhandler, which logs them and resumes at
        ' the following statement, so a failure during setup does not end this worker thread
        ' early.
        On Error GoTo errorhandler
        Dim sMessagePrefix As String = "["
        Dim iThreadNo As Integer
        Dim sThreadPrefix As String
        ' The managed thread id goes in front of each debug message in this method, so lines from
        ' this worker can be told apart from the calling thread's lines.
        iThreadNo = System.Threading.Thread.CurrentThread.ManagedThreadId
        sThreadPrefix = sMessagePrefix + iThreadNo.ToString + "]"

        Dim loDirEntry As System.DirectoryServices.DirectoryEntry
        Dim sAuthType As System.DirectoryServices.AuthenticationTypes
        sAuthType = System.DirectoryServices.AuthenticationTypes.ServerBind
        ' A server string ending in "636" selects Encryption instead of ServerBind. For example,
        ' "dc1:636" binds encrypted, while "dc1" or "dc1:389" uses ServerBind. Only the last three
        ' characters are tested.
        If Right(sLdapActiveServer, 3) = "636" Then
            sAuthType = System.DirectoryServices.AuthenticationTypes.Encryption
        End If
        mydebug.message("a", sThreadPrefix + "seldap.authldapuserthread.Auth Type=" + sAuthType.ToString)
        Dim sUser As String
        ' DistinguishedName holds slashes escaped as "\/", the form searchldapuserthread stores
        ' for AD entries. The escape is removed for the bind user name but kept in the path. For
        ' example, "CN=A\/B,DC=x" gives the user "CN=A/B,DC=x".
        sUser = Replace(DistinguishedName, "\/", "/")

        mydebug.message("a", sThreadPrefix + "seldap.authldapuserthread.Binding to LDAP://" + sLdapActiveServer + "/" + DistinguishedName + " with user " + sUser + " and password ********")

        ' Binding as the user with sPassword is the credential check itself. The DirectoryEntry
        ' does not contact the server until FindOne runs below.
        loDirEntry = New System.DirectoryServices.DirectoryEntry("LDAP://" + sLdapActiveServer + "/" + DistinguishedName, sUser, sPassword, sAuthType)

        Dim loDirSearcher As New System.DirectoryServices.DirectorySearcher(loDirEntry)
        ' A base-scope search on the user's own entry that loads only cn is enough to force the
        ' bind without returning other entries.
        loDirSearcher.SearchScope = System.DirectoryServices.SearchScope.Base
        loDirSearcher.PropertiesToLoad.Add("cn")

        ' When sLdapType starts with "AD", the search also gets a server page time limit equal to
        ' dLdaptimeout and a page size.
        If Left(sLdapType, 2) = "AD" Then
            loDirSearcher.ServerPageTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
            loDirSearcher.PageSize = 5000
        End If
        Dim loRes As System.DirectoryServices.SearchResult
        Dim sErr As String
        Dim lError As Integer
        Dim sAv As String

        ' Resume Next is active only around FindOne, so its error number can be examined here
        ' instead of going to errorhandler.
        On Error Resume Next
        loRes = loDirSearcher.FindOne
        sErr = Err.Description
        lError = Err.Number
        If lError <> 0 Then
            ' Error 5 and -2147023570 are treated as a refused bind. They give "DENIED" at once,
            ' with no failover.
            If lError = 5 Or lError = -2147023570 Then
                sAv = "DENIED"
                GoTo setreturn
            ElseIf lError = -2147016646 Or lError = -2147016689 Then
                mydebug.message("a", sThreadPrefix + "seldap.authldapuserthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber)
                bTryNextServer = True
                loDirEntry.Close()
                Exit Sub
            Else
                mydebug.message("a", sThreadPrefix + "seldap.authldapuserthread.---------- WARNING ERROR " + sErr + " Error number=" + CStr(lError))
                sAv = "DENIED"
                GoTo setreturn
            End If

        End If
        ' Reaching this line means FindOne raised no error, so the bind with the user's
        ' credentials succeeded.
        On Error GoTo errorhandler
        sAv = "OK"
        loDirEntry.Close()

' Success and denial both end here. sReturn receives "OK" or "DENIED", and bTryNextServer is
' cleared so the caller does not switch servers.
setreturn:
        loDirEntry.Close()
        sReturn = sAv
        mydebug.message("a", sThreadPrefix + "seldap.authldapuserthread.returning " + sAv)
        bTryNextServer = False
        Exit Sub

' The handler only logs and resumes at the next statement, so the remaining steps still run after
' an unexpected error.
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadPrefix + "seldap.authldapuserthread.---------- WARNING ERROR " + Err.Description + " " + CStr(Err.Number))
            Resume Next
        End If
    End Sub
    ' ###################################################################

    ' ########################## Search LDAP User ####################################
    Public Function searchldapuser() As String
        ' The search runs on a background thread with a time limit and can fail over between
        ' sLdapServer1 and sLdapServer2. The worker and this method exchange results through
        ' shared fields such as sReturn, bTryNextServer, sUserCount, sUserList and sDNList.
        On Error GoTo errorhandler
        Dim sMessagePrefix As String = "["
        Dim iThreadNo As Integer
        Dim sThreadPrefix As String
        iThreadNo = System.Threading.Thread.CurrentThread.ManagedThreadId
        sThreadPrefix = sMessagePrefix + iThreadNo.ToString + "]"
        ' iServer counts attempts: 1 for the first server and 2 after one switch. A second failure
        ' while it is 2 ends the call, so at most two attempts are made.
        Dim iServer As Int16
        iServer = 1
        mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.Active Ldap Server=" + sLdapActiveServer)
        ' An empty active server falls back to sLdapServer1, so the first attempt always has a
        ' host.
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If
TryNextServer:
        mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.Starting LDAP User Search Thread")
        Dim loThread As System.Threading.Thread
        ' The worker reads the server, credentials and filter from the shared fields and writes
        ' its outcome to sReturn and bTryNextServer. That is why those fields are only read after
        ' Join returns.
        loThread = New System.Threading.Thread(AddressOf searchldapuserthread)
        loThread.IsBackground = True
        loThread.Start()
        ' Join waits dLdaptimeout seconds converted to milliseconds; for example, 15 gives 15000.
        ' A worker that has not finished by then is aborted and handled like an unresponsive
        ' server.
        If loThread.Join(CInt(dLdaptimeout * 1000)) = True Then
            mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.thread completed OK")
        Else
            mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.### Thread Timed Out ###")
            bTryNextServer = True
            loThread.Abort()
        End If
        loThread = Nothing
        ' bTryNextServer is set either by the timeout above or by the worker on its two
        ' no-response error numbers. Other worker errors clear it and return through sReturn
        ' without failover.
        If bTryNextServer = True Then
            If iServer = 2 Then
                mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                searchldapuser = "ERR,No LDAP servers responded for domain " + getdomainname(sDomainNumber)
                Exit Function
            Else
                ' The next server is chosen from the current active one. Server 1 moves to server
                ' 2 if one is configured; any other value moves back to server 1.
                If sLdapActiveServer = sLdapServer1 Then
                    ' A value of "none" or an empty value means no second server exists, so the
                    ' call ends after one failed attempt.
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.2nd Server is not set")
                        log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                        searchldapuser = "ERR,No LDAP servers responded for domain " + getdomainname(sDomainNumber)
                        Exit Function
                    Else
                        mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.Trying server " + sLdapServer2)
                        sLdapActiveServer = sLdapServer2
                        ' The new active server is saved so later calls start on it. Domain "1"
                        ' uses the plain key "LdapActiveServer", while other domains prefix their
                        ' number; for example, domain "3" writes "3LdapActiveServer".
                        If sDomainNumber <> "1" Then
                            inifile.update(sDomainNumber + "LdapActiveServer", sLdapActiveServer, "")
                        Else
                            inifile.update("LdapActiveServer", sLdapActiveServer, "")
                        End If

                        ' Incrementing before the jump makes a second failure reach the iServer =
                        ' 2 branch and stop.
                        iServer = iServer + 1
                        GoTo TryNextServer
                    End If
                Else
                    ' An active server that is not sLdapServer1, such as server 2 saved by an
                    ' earlier failover, falls back to server 1.
                    mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.Trying server " + sLdapServer1)
                    sLdapActiveServer = sLdapServer1
                    If sDomainNumber <> "1" Then
                        inifile.update(sDomainNumber + "LdapActiveServer", sLdapActiveServer, "")
                    Else
                        inifile.update("LdapActiveServer", sLdapActiveServer, "")
                    End If

                    iServer = iServer + 1
                    GoTo TryNextServer
                End If
            End If
        End If
        ' Without failover, the worker's sReturn is returned unchanged: "OK", or an "ERR," message
        ' from a search error.
        searchldapuser = sReturn
        Exit Function

' Errors are logged and execution resumes at the statement after the one that failed.
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadPrefix + "seldap.searchldapuser.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function
    ' ###################################################################

    ' ########################## Search LDAP User Thread ####################################
    Private Sub searchldapuserthread()
        ' The worker builds and runs the directory search from the shared fields, fills the user
        ' list and count, and reports through sReturn and bTryNextServer.
        On Error GoTo errorhandler
        Dim loAuthType As System.DirectoryServices.AuthenticationTypes
        Dim loDirEntry As System.DirectoryServices.DirectoryEntry
        Dim sMessagePrefix As String = "["
        Dim iThreadNo As Integer
        Dim sThreadPrefix As String
        iThreadNo = System.Threading.Thread.CurrentThread.ManagedThreadId
        sThreadPrefix = sMessagePrefix + iThreadNo.ToString + "]"
        loAuthType = System.DirectoryServices.AuthenticationTypes.ServerBind
        ' The same "636" suffix rule as in authldapuserthread selects Encryption.
        If Right(sLdapActiveServer, 3) = "636" Then
            loAuthType = System.DirectoryServices.AuthenticationTypes.Encryption
        End If
        mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.Auth Type=" + loAuthType.ToString)
        Dim sBaseContainer As String
        sBaseContainer = ""
        If sLdapBase <> "" Then
            sBaseContainer = "/" + sLdapBase
        End If

        ' sUserCount is reset before binding, so a failed search leaves "0" instead of an earlier
        ' count.
        sUserCount = "0"
        mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.Binding to LDAP with LDAP://" + sLdapActiveServer + sBaseContainer + " with Admin User " + sLdapAdminUser + " and password ********")

        ' This search binds with the configured admin account, not the user being looked up.
        loDirEntry = New System.DirectoryServices.DirectoryEntry("LDAP://" + sLdapActiveServer + sBaseContainer, sLdapAdminUser, sLdapAdminPassword, loAuthType)

        Dim loDirSearcher As New System.DirectoryServices.DirectorySearcher(loDirEntry)

        ' "base" and "sub" map to Base and Subtree. Any other value, including an empty one, gives
        ' OneLevel.
        If sLdapSearchScope = "base" Then
            mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.LDAP Setting Scope to base")
            loDirSearcher.SearchScope = System.DirectoryServices.SearchScope.Base
        ElseIf sLdapSearchScope = "sub" Then
            mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.LDAP Setting Scope to sub")
            loDirSearcher.SearchScope = System.DirectoryServices.SearchScope.Subtree
        Else
            mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.LDAP Setting Scope to one")
            loDirSearcher.SearchScope = System.DirectoryServices.SearchScope.OneLevel
        End If

        loDirSearcher.CacheResults = True
        ' When bCountOnly is set, only cn is loaded and the loop below is skipped, so only
        ' sUserCount changes.
        If bCountOnly = False Then
            loDirSearcher.PropertiesToLoad.Add("objectClass")
            loDirSearcher.PropertiesToLoad.Add("distinguishedname")
            loDirSearcher.PropertiesToLoad.Add("givenname")
            loDirSearcher.PropertiesToLoad.Add("sn")
            ' sLdapUserIDAttribute supplies the login text shown in each row, and it is the key
            ' for the optional sort.
            loDirSearcher.PropertiesToLoad.Add(sLdapUserIDAttribute)

            If Left(sLdapType, 2) = "AD" Then
                ' For AD, sorting and paging depend on AppSettings. A page size of zero or less
                ' leaves paging off.
                If AppSettings.bEnableLdapSort = True Then
                    Dim sortOption As New System.DirectoryServices.SortOption
                    sortOption.Direction = System.DirectoryServices.SortDirection.Ascending
                    sortOption.PropertyName = sLdapUserIDAttribute
                    loDirSearcher.Sort = sortOption
                End If
                loDirSearcher.ServerPageTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
                If AppSettings.lLdapPageSize > 0 Then
                    loDirSearcher.PageSize = CInt(AppSettings.lLdapPageSize)
                End If

            End If
        Else
            loDirSearcher.PropertiesToLoad.Add("cn")
        End If

        ' The server time limit uses the same dLdaptimeout that the caller uses to bound its Join.
        loDirSearcher.ServerTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
        loDirSearcher.Filter = sFilter
        If AppSettings.bLdapReferralChasing = True Then
            loDirSearcher.ReferralChasing = System.DirectoryServices.ReferralChasingOption.All
        Else
            loDirSearcher.ReferralChasing = System.DirectoryServices.ReferralChasingOption.None
        End If

        mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.setting search filter to " + loDirSearcher.Filter)
        Dim loRes As System.DirectoryServices.SearchResultCollection
        Dim sErr As String
        Dim lError As Integer
        ' Resume Next again covers only FindAll, so its error can be classified here.
        On Error Resume Next
        loRes = loDirSearcher.FindAll
        sErr = Err.Description
        lError = Err.Number
        If Err.Number <> 0 Then
            ' The same two error numbers as in authldapuserthread trigger failover. Any other
            ' error returns "ERR, LDAP Connect Returned ..." with bTryNextServer cleared, so the
            ' caller stops instead of switching servers.
            If lError = -2147016646 Or lError = -2147016689 Then
                mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber)
                bTryNextServer = True
                loDirEntry.Close()
                Exit Sub
            Else
                mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.LDAP Error " + sErr + " " + CStr(lError))
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " + sErr, AuditLogger.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " + sErr
                bTryNextServer = False
                loDirEntry.Close()
                Exit Sub
            End If
        End If
        On Error GoTo errorhandler

        Dim loRow As System.DirectoryServices.SearchResult
        Dim sForename As String
        Dim sSurname As String
        Dim sURLEncodedDN As String
        mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.Found " + CStr(loRes.Count) + " Users")
        mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.sDomainNumber=" + sDomainNumber)
        Dim sBasicLogin As String
        Dim sTemp As String = ""
        Dim iCount As Integer
        ' iCount starts at the full result count and is lowered only for the admin account. As a
        ' result, sUserCount reports all matches even when the list stops at 200 rows.
        iCount = loRes.Count
        Dim iLoop As Int16
        iLoop = 0
        ' sDNList is sized to the full result count. Only the first iLoop slots are filled,
        ' because the admin entry is skipped and the loop can stop at 200.
        ReDim sDNList(loRes.Count - 1)
        If bCountOnly = False Then
            For Each loRow In loRes
                Dim sSearchUserID As String
                sSearchUserID = ""
                If Left(sLdapType, 2) = "AD" Then
                    sSearchUserID = loRow.Properties("distinguishedname")(0)
                    sSearchUserID = Replace(sSearchUserID, "/", "\/")
                Else
                    mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.User Path=" + loRow.Path)
                    sSearchUserID = Mid(loRow.Path, loRow.Path.LastIndexOf("/") + 2)
                End If
                mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.Found object " + loRow.GetDirectoryEntry.Name)
                mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.DN=" + sSearchUserID)
                ' The bind account is compared case-insensitively with each DN and is left out of
                ' both the list and the count.
                If sSearchUserID.ToLower = sLdapAdminUser.ToLower Then
                    iCount = iCount - 1
                    mydebug.message("a", sThreadPrefix + "seldap.skipping Ldap Admin User")
                Else
                    ' DistinguishedName is overwritten for each listed row, so afterwards it holds
                    ' the last listed DN. authldapuserthread binds with this field.
                    DistinguishedName = sSearchUserID

                    sBasicLogin = ""
                    ' The login attribute is read without a local guard. If it is missing,
                    ' errorhandler logs the error and resumes, leaving sBasicLogin empty.
                    sBasicLogin = loRow.Properties(sLdapUserIDAttribute)(0)
                    mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.Login=" + sBasicLogin)
                    ' givenname and sn are optional. The error from a missing value is caught here
                    ' and replaced by an empty string.
                    On Error Resume Next
                    sForename = loRow.Properties("givenname")(0)
                    If Err.Number <> 0 Then
                        sForename = ""
                    End If
                    On Error GoTo errorhandler
                    On Error Resume Next
                    sSurname = loRow.Properties("sn")(0)
                    If Err.Number <> 0 Then
                        sSurname = ""
                    End If
                    On Error GoTo errorhandler
                    mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.First Name=" + sForename)
                    mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.Surname=" + sSurname)
                    sURLEncodedDN = URLEncode(DistinguishedName)
                    mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.URL Encoded DN=" + sURLEncodedDN)
                    ' Each user is appended to sUserList as one table row. The names and login are
                    ' HTML-encoded, and the DN passes through URLEncode into the link's DN
                    ' parameter together with the domain number.
                    sUserList = sUserList + "<TR><TD width=130 >" + System.Net.WebUtility.HtmlEncode(sForename) + "</TD><TD >" _
                                + System.Net.WebUtility.HtmlEncode(sSurname) + "</TD><TD><A href=""/secadmin/?ACTION=USER&DN=" + sURLEncodedDN _
                                + "&DOMAIN=" + sDomainNumber + """>" + System.Net.WebUtility.HtmlEncode(sBasicLogin) + "</A></TD></TR>"
                    sDNList(iLoop) = DistinguishedName
                    iLoop = iLoop + 1
                    ' At most 200 rows are listed. Results beyond that are still counted in
                    ' sUserCount.
                    If iLoop >= 200 Then
                        mydebug.message("a", sThreadPrefix + "seldap.200 Limit Reached")
                        Exit For
                    End If
                End If
            Next
        End If
        ' On success, the results and the entry are released, the count is published, sReturn
        ' becomes "OK" and failover is cleared.
        loRes.Dispose()
        loDirEntry.Close()
        sUserCount = CStr(iCount)
        sReturn = "OK"
        bTryNextServer = False

        Exit Sub

errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadPrefix + "seldap.searchldapuserthread.---------- WARNING ERROR " + Err.Description + " " + CStr(Err.Number))
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Groups are searched with the same timed-thread and two-server failover as searchldapuser,
    ''' except that the worker is searchldapgroupthread. Results come back through sReturn and
    ''' bTryNextServer in the same way.
    ''' </summary>
    Public Function searchldapgroup() As String
        On Error GoTo errorhandler
        Dim sMessagePrefix As String = "["
        Dim iThreadNo As Integer
        Dim sThreadPrefix As String
        iThreadNo = System.Threading.Thread.CurrentThread.ManagedThreadId
        sThreadPrefix = sMessagePrefix + iThreadNo.ToString + "]"

        ' As in searchldapuser, at most two attempts are made, and the second failure ends the
        ' call with an "ERR," message.
        Dim iServer As Int16
        iServer = 1
        mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.Active Ldap Server=" + sLdapActiveServer)
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If
TryNextServer:
        mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.Starting LDAP list groups thread")
        Dim loThread As System.Threading.Thread
        loThread = New System.Threading.Thread(AddressOf searchldapgroupthread)
        loThread.IsBackground = True
        loThread.Start()
        ' The wait is dLdaptimeout seconds. A timeout aborts the worker and requests failover
        ' exactly as a no-response error does.
        If loThread.Join(CInt(dLdaptimeout * 1000)) = True Then
            mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.thread completed OK")
        Else
            mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.### Thread Timed Out ###")
            bTryNextServer = True
            loThread.Abort()
        End If
        loThread = Nothing
        If bTryNextServer = True Then
            If iServer = 2 Then
                mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                searchldapgroup = "ERR,No LDAP servers responded for domain " + getdomainname(sDomainNumber)
                Exit Function
            Else
                ' The same server alternation applies, and the chosen server is saved under the
                ' same per-domain ini key.
                If sLdapActiveServer = sLdapServer1 Then
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.2nd Server is not set")
                        log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                        searchldapgroup = "ERR,No LDAP servers responded for domain " + getdomainname(sDomainNumber)
                        Exit Function
                    Else
                        mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.Trying server " + sLdapServer2)
                        sLdapActiveServer = sLdapServer2
                        If sDomainNumber <> "1" Then
                            inifile.update(sDomainNumber + "LdapActiveServer", sLdapActiveServer, "")
                        Else
                            inifile.update("LdapActiveServer", sLdapActiveServer, "")
                        End If

                        iServer = iServer + 1
                        GoTo TryNextServer
                    End If
                Else
                    mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.Trying server " + sLdapServer1)
                    sLdapActiveServer = sLdapServer1
                    If sDomainNumber <> "1" Then
                        inifile.update(sDomainNumber + "LdapActiveServer", sLdapActiveServer, "")
                    Else
                        inifile.update("LdapActiveServer", sLdapActiveServer, "")
                    End If

                    iServer = iServer + 1
                    GoTo TryNextServer
                End If
            End If
        End If
        ' The worker's sReturn is returned unchanged when no failover was requested.
        searchldapgroup = sReturn
        Exit Function

errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadPrefix + "seldap.searchldapgroup.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function
End Class
