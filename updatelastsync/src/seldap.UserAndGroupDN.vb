Imports System.DirectoryServices
Imports System.Threading
Imports Renci.SshNet

Partial Class seldap


    ' ====================================================
    Private Sub getdnthread()
        ' ====================================================
        ' Get the users DN
        ' ====================================================

        On Error GoTo errorhandler
        ' Tags every debug message with the managed thread id, so lines from a worker thread and
        ' from its caller can be told apart in the log.
        Dim sMyName As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"

        Dim ldapbase As String
        Dim ldaperror As String
        Dim ldaperrornumber As Integer
        Dim aes As New AesCipher
        Dim ldapsearchfilter As String
        Dim ldapauth As AuthenticationTypes
        ' ServerBind is the default; a server string ending in "636", such as "host:636", switches
        ' the bind to Encryption.
        ldapauth = AuthenticationTypes.ServerBind
        If Right(sLdapActiveServer, 3) = "636" Then
            ldapauth = AuthenticationTypes.Encryption
        End If
        mydebug.message("a", sMyName & "seldap.getdnthread.Auth Type=" & ldapauth.ToString())
        mydebug.message("a", sMyName & "seldap.getdnthread.env.sLdapHiddenMBAttribute=" & AppSettings.sLdapHiddenMBAttribute)
        ' With multi-domain handling on, a domain qualifier is cut from sUserID before searching;
        ' the field itself is overwritten, so later log lines and the not-found message show the
        ' stripped id.
        If AppSettings.bDisableMultiDomain = False Then
            If Microsoft.VisualBasic.Left(sLdapType, 2) = "AD" Then
                If InStr(sUserID, "\") > 0 Then
                    ' For AD, everything up to and including the first backslash is dropped: with
                    ' the backslash at position 7, Mid from 8 keeps the rest.
                    sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                    mydebug.message("a", sMyName & "seldap.getdnthread.domain name befor \ stripped from userid")
                End If
            ElseIf sLdapType = "eDirectory" Then
                If InStr(sUserID, ".") > 0 Then
                    ' For eDirectory, only the text before the first dot is kept; a dot at
                    ' position 6 leaves the first 5 characters.
                    sUserID = Microsoft.VisualBasic.Left(sUserID, InStr(sUserID, ".") - 1)
                    mydebug.message("a", sMyName & "seldap.getdnthread.domain name after . stripped from userid")
                End If
            End If
            ' An "@" suffix is dropped for every directory type unless the search attribute is
            ' userPrincipalName (compared case-insensitively), where the full name is the value
            ' being matched.
            If sLdapUserIDAttribute.ToLower <> "userprincipalname" And InStr(sUserID, "@") > 0 Then
                sUserID = Microsoft.VisualBasic.Left(sUserID, InStr(sUserID, "@") - 1)
                mydebug.message("a", sMyName & "seldap.getdnthread.domain name after @ stripped from userid")
            End If
        End If
        mydebug.message("a", sMyName & "seldap.getdnthread.UserID=" & sUserID)
        ' Builds (&(sLdapFilter)(attribute=value)). The backslash is escaped first so the
        ' backslashes added for *, ( and ) are not escaped again: "a*b" becomes "a\2ab", whereas
        ' escaping the backslash last would give "a\5c2ab".
        ldapsearchfilter = "(&(" & sLdapFilter & ")(" & sLdapUserIDAttribute & "=" & Replace(Replace(Replace(Replace(sUserID, "\", "\5c"), "*", "\2a"), "(", "\28"), ")", "\29") & "))"
        mydebug.message("a", sMyName & "seldap.getdnthread.LDAP Query=" & ldapsearchfilter)

        ldapbase = ""
        If sLdapBase <> "" Then
            ldapbase = "/" & sLdapBase
        End If
        mydebug.message("a", sMyName & "seldap.getdnthread.Binding to LDAP://" & sLdapActiveServer & ldapbase & " with user " & sLdapAdminUser)
        Dim de As New DirectoryEntry("LDAP://" & sLdapActiveServer & ldapbase, sLdapAdminUser, sLdapAdminPassword, ldapauth)
        Dim dsLookFor As New DirectorySearcher(de)
        ' Any scope value other than "base" or "sub", including an empty one, falls back to a
        ' one-level search.
        If sLdapSearchScope = "base" Then
            mydebug.message("a", sMyName & "seldap.getdnthread.LDAP Setting Scope to base")
            dsLookFor.SearchScope = SearchScope.Base
        ElseIf sLdapSearchScope = "sub" Then
            mydebug.message("a", sMyName & "seldap.getdnthread.LDAP Setting Scope to sub")
            dsLookFor.SearchScope = SearchScope.Subtree
        Else
            mydebug.message("a", sMyName & "seldap.getdnthread.LDAP Setting Scope to one")
            dsLookFor.SearchScope = SearchScope.OneLevel
        End If
        dsLookFor.CacheResults = True
        ' Only distinguishedname is requested; it is read below for AD results.
        dsLookFor.PropertiesToLoad.Add("distinguishedname")
        dsLookFor.Filter = ldapsearchfilter
        If AppSettings.bLdapReferralChasing = True Then
            dsLookFor.ReferralChasing = ReferralChasingOption.All
        Else
            dsLookFor.ReferralChasing = ReferralChasingOption.None
        End If


        ' ====================================================
        If Microsoft.VisualBasic.Left(sLdapType, 2) = "AD" Then
            ' ====================================================
            dsLookFor.ServerPageTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
            ' The server time limit and paging apply only to AD; a page size of 0 or less leaves
            ' the searcher's default, unpaged behaviour.
            If AppSettings.lLdapPageSize > 0 Then
                dsLookFor.PageSize = AppSettings.lLdapPageSize
            End If
        End If

        mydebug.message("a", sMyName & "seldap.getdnthread.Searching LDAP server " & sLdapActiveServer)

        ' Errors from FindOne are captured inline instead of jumping to errorhandler, so Err can
        ' be inspected and both directory objects disposed before deciding what to report.
        On Error Resume Next
        Dim ldapconn As SearchResult = dsLookFor.FindOne()
        ldaperror = Err.Description
        ldaperrornumber = Err.Number
        ' The searcher and entry are disposed on every outcome, before any of the early exits
        ' below.
        dsLookFor.Dispose()
        de.Dispose()
        If ldaperrornumber <> 0 Then
            ' These two error numbers are the ones treated as a non-responding server; only they
            ' set bTryNextServer, which makes the calling function switch to the other server.
            If ldaperrornumber = &H8007203A Or ldaperrornumber = &H8007200F Then
                mydebug.message("a", sMyName & "seldap.getdnthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else


                mydebug.message("a", sMyName & "seldap.getdnthread.LDAP Error " & ldaperror & " " & ldaperrornumber)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & ldaperror, AuditLogger.AlertType.None)

                sReturn = "ERR, LDAP Connect Returned " & ldaperror
                ' Any other directory error is final: bTryNextServer stays False, so the caller
                ' returns this message without trying the other server.
                bTryNextServer = False
                Exit Sub
            End If

        End If

        ' Restores the normal handler once the search result has been checked.
        On Error GoTo errorhandler

        ' FindOne gives Nothing when no entry matches; a user that is not found is reported as an
        ' error but is not retried on the other server.
        If ldapconn Is Nothing Then
            mydebug.message("a", sMyName & "seldap.getdnthread.User not found in LDAP")
            sReturn = "ERR, User " & sUserID & " not found in LDAP"
            bTryNextServer = False
            Exit Sub
        End If

        ' Find out if the object is a AD or eDir Object
        If Microsoft.VisualBasic.Left(sLdapType, 2) = "AD" Then
            ' AD
            DistinguishedName = ldapconn.Properties("distinguishedname")(0)
            DistinguishedName = Replace(DistinguishedName, "/", "\/")
        Else
            DistinguishedName = Mid(ldapconn.Path, ldapconn.Path.LastIndexOf("/") + 2)
        End If
        ' Success sets sReturn and clears bTryNextServer; the caller reads both after Join.
        sReturn = "OK"
        bTryNextServer = False
        Exit Sub
errorhandler:
        ' Unexpected errors are logged and execution resumes at the statement after the failing
        ' one, so the method carries on rather than exiting, and sReturn is not set here.
        If Err.Number <> 0 Then
            mydebug.message("a", sMyName & "seldap.getdnthread.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub


    ' ====================================================
    Function getgroupdn() As String
        ' ====================================================
        ' Function to find the group's DN
        ' ====================================================
        On Error GoTo errorhandler
        Dim sMyName As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        ' Counts attempts: 1 for the first server tried, 2 after one switch; a second failure ends
        ' the retries.
        Dim iTryServer As Int16
        iTryServer = 1

        mydebug.message("a", sMyName & "seldap.getgroupdn.Active Ldap Server=" & sLdapActiveServer)

        ' With no active server recorded yet, the first attempt goes to sLdapServer1.
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If

trynext:
        mydebug.message("a", sMyName & "seldap.getgroupdn.Starting LDAP Search Thread")
        ' A fresh thread is created on each pass through trynext; as a background thread it does
        ' not keep the process alive.
        Dim ldapthread As New Thread(AddressOf getgroupdnthread)
        ldapthread.IsBackground = True
        ldapthread.Start()
        ' Waits dLdaptimeout seconds converted to milliseconds, so a timeout of 10 gives a 10000
        ' ms wait. On timeout the worker is aborted and the attempt is treated like a
        ' non-responding server.
        If ldapthread.Join(dLdaptimeout * 1000) = True Then
            mydebug.message("a", sMyName & "seldap.getgroupdn.thread completed OK")
        Else
            mydebug.message("a", sMyName & "seldap.getgroupdn.### Thread Timed Out ###")
            bTryNextServer = True
            ldapthread.Abort()
        End If
        ldapthread = Nothing
        ' bTryNextServer comes either from the timeout branch above or from the worker's own
        ' result.
        If bTryNextServer = True Then
            ' Two attempts are the limit, so a second failure returns an error with no further
            ' switch.
            If iTryServer = 2 Then
                mydebug.message("a", sMyName & "seldap.getgroupdn.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
            End If

            ' From server 1 the switch goes to server 2, unless server 2 is empty or "none", in
            ' which case there is nothing to fail over to. From any other active server it goes
            ' back to server 1.
            If sLdapActiveServer = sLdapServer1 Then
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", sMyName & "seldap.getgroupdn.2nd Server is not set")
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                    Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                End If
                mydebug.message("a", sMyName & "seldap.getgroupdn.Trying server " & sLdapServer2)
                sLdapActiveServer = sLdapServer2
                ' The new active server is saved in the ini file; domain "1" uses the key
                ' LdapActiveServer and any other domain prefixes its number, so domain "2" uses
                ' 2LdapActiveServer.
                If sDomainNumber <> "1" Then
                    inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                iTryServer = iTryServer + 1
            Else
                mydebug.message("a", sMyName & "seldap.getgroupdn.Trying server " & sLdapServer1)
                sLdapActiveServer = sLdapServer1
                If sDomainNumber <> "1" Then
                    inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                iTryServer = iTryServer + 1
            End If
            ' Loops back to start a new worker against the switched server.
            GoTo trynext
        End If

        ' On a completed attempt the result is whatever the worker stored in sReturn: "OK" or an
        ' ERR message.
        Return sReturn
errorhandler:
        ' Errors here are logged and skipped with Resume Next, so the function continues after the
        ' failing statement.
        If Err.Number <> 0 Then
            mydebug.message("a", sMyName & "seldap.getgroupdn.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function


    ' ====================================================
    Private Sub getgroupdnthread()
        ' ====================================================
        ' Get the group's DN
        ' ====================================================

        On Error GoTo errorhandler
        Dim sMyName As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"

        Dim ldapbase As String
        Dim ldaperror As String
        Dim ldaperrornumber As Integer
        Dim aes As New AesCipher
        Dim ldapsearchfilter As String
        Dim ldapauth As AuthenticationTypes
        ldapauth = AuthenticationTypes.ServerBind
        ' Same port check as the user lookup: a server string ending in "636" binds with
        ' Encryption.
        If Right(sLdapActiveServer, 3) = "636" Then
            ldapauth = AuthenticationTypes.Encryption
        End If
        mydebug.message("a", sMyName & "seldap.getgroupdnthread.Auth Type=" & ldapauth.ToString())
        mydebug.message("a", sMyName & "seldap.getgroupdnthread.env.sLdapHiddenMBAttribute=" & AppSettings.sLdapHiddenMBAttribute)
        ' sGroup must be set before this worker runs; it is matched against cn among objects of
        ' class group, and sLdapFilter and sLdapUserIDAttribute play no part.
        mydebug.message("a", sMyName & "seldap.getgroupdnthread.Group=" & sGroup)

        ' The group filter matches cn against sGroup, escaped the same way as the user filter.
        ldapsearchfilter = "(&(objectClass=group)(cn=" & Replace(Replace(Replace(Replace(sGroup, "\", "\5c"), "*", "\2a"), "(", "\28"), ")", "\29") & "))"
        mydebug.message("a", sMyName & "seldap.getgroupdnthread.LDAP Filter Query=" & ldapsearchfilter)

        ldapbase = ""
        If sLdapBase <> "" Then
            ldapbase = "/" & sLdapBase
        End If
        mydebug.message("a", sMyName & "seldap.getgroupdnthread.Binding to LDAP://" & sLdapActiveServer & ldapbase & " with user " & sLdapAdminUser)
        ' Binds with the admin credentials to the same server and base as the user lookup; the
        ' scope, referral and paging settings below mirror getdnthread.
        Dim de As New DirectoryEntry("LDAP://" & sLdapActiveServer & ldapbase, sLdapAdminUser, sLdapAdminPassword, ldapauth)
        Dim dsLookFor As New DirectorySearcher(de)
        If sLdapSearchScope = "base" Then
            mydebug.message("a", sMyName & "seldap.getgroupdnthread.LDAP Setting Scope to base")
            dsLookFor.SearchScope = SearchScope.Base
        ElseIf sLdapSearchScope = "sub" Then
            mydebug.message("a", sMyName & "seldap.getgroupdnthread.LDAP Setting Scope to sub")
            dsLookFor.SearchScope = SearchScope.Subtree
        Else
            mydebug.message("a", sMyName & "seldap.getgroupdnthread.LDAP Setting Scope to one")
            dsLookFor.SearchScope = SearchScope.OneLevel
        End If
        dsLookFor.CacheResults = True
        dsLookFor.PropertiesToLoad.Add("distinguishedname")
        dsLookFor.Filter = ldapsearchfilter
        If AppSettings.bLdapReferralChasing = True Then
            dsLookFor.ReferralChasing = ReferralChasingOption.All
        Else
            dsLookFor.ReferralChasing = ReferralChasingOption.None
        End If
        ' ====================================================
        If Microsoft.VisualBasic.Left(sLdapType, 2) = "AD" Then
            ' ====================================================
            dsLookFor.ServerPageTimeLimit = System.TimeSpan.FromSeconds(dLdaptimeout)
            If AppSettings.lLdapPageSize > 0 Then
                dsLookFor.PageSize = AppSettings.lLdapPageSize
            End If
        End If

        mydebug.message("a", sMyName & "seldap.getgroupdnthread.Searching LDAP server " & sLdapActiveServer)

        ' FindOne errors are caught inline so Err can be read and the directory objects disposed
        ' first.
        On Error Resume Next
        Dim ldapconn As SearchResult = dsLookFor.FindOne()
        ldaperror = Err.Description
        ldaperrornumber = Err.Number
        dsLookFor.Dispose()
        de.Dispose()
        If ldaperrornumber <> 0 Then
            ' As in the user lookup, only these two numbers request a switch to the other server;
            ' log entries still carry sUserID rather than the group name.
            If ldaperrornumber = &H8007203A Or ldaperrornumber = &H8007200F Then
                mydebug.message("a", sMyName & "seldap.getgroupdnthread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else


                mydebug.message("a", sMyName & "seldap.getgroupdnthread.LDAP Error " & ldaperror & " " & ldaperrornumber)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & ldaperror, AuditLogger.AlertType.None)

                sReturn = "ERR, LDAP Connect Returned " & ldaperror
                ' Other errors end the lookup without failover.
                bTryNextServer = False
                Exit Sub
            End If

        End If

        On Error GoTo errorhandler

        ' A group that is not found is not retried on the other server.
        If ldapconn Is Nothing Then
            mydebug.message("a", sMyName & "seldap.getgroupdnthread.Group not found in LDAP")
            sReturn = "ERR, Group " & sGroup & " not found in LDAP"
            bTryNextServer = False
            Exit Sub
        End If

        ' Find out if the object is a AD or eDir Object
        If Microsoft.VisualBasic.Left(sLdapType, 2) = "AD" Then
            ' AD
            DistinguishedName = ldapconn.Properties("distinguishedname")(0)
            DistinguishedName = Replace(DistinguishedName, "/", "\/")
        Else
            ' Non-AD DNs come from the result path after its last slash, as in the user lookup.
            DistinguishedName = Mid(ldapconn.Path, ldapconn.Path.LastIndexOf("/") + 2)
        End If
        ' DistinguishedName now holds the group's DN, replacing any user DN stored earlier in the
        ' same shared field.
        sReturn = "OK"
        bTryNextServer = False
        Exit Sub
errorhandler:
        ' Logged, then execution resumes after the failing statement.
        If Err.Number <> 0 Then
            mydebug.message("a", sMyName & "seldap.getgroupdnthread.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ' ====================================================
    Function setldap(ByRef sData As String) As String
        ' ====================================================
        ' Function to set lsatsync attribute
        ' ====================================================
        Dim sMyName As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"


        ' Declared outside the Try so the Finally block can dispose it whatever path is taken.
        Dim ldapconn As DirectoryEntry = Nothing

        Try
            ' Default result; the outer Catch does not set one, so an unexpected error returns
            ' this text.
            setldap = "ERR, Unknown Error"
            If sLdapAttribute2 = sLdapAttribute Then
                ' When both attribute settings name the same attribute, the write goes through
                ' setonepropertymulti with the stored DN instead of the direct write below; the
                ' Finally block still runs on this early exit.
                setldap = setonepropertymulti(DistinguishedName, sLdapAttribute, 7, sData, False)
                Exit Function
            End If

            Dim ldapauth As AuthenticationTypes
            ldapauth = AuthenticationTypes.ServerBind
            ' Port 636 check as in the lookups.
            If Right(sLdapActiveServer, 3) = "636" Then
                ldapauth = AuthenticationTypes.Encryption
            End If
            mydebug.message("a", sMyName & "seldap.setldap.Auth Type=" & ldapauth.ToString())

            mydebug.message("a", sMyName & "seldap.setldap.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " With Admin User " & sLdapAdminUser)

            ' Binds directly to the entry named by DistinguishedName, so a DN lookup must have
            ' stored it first; for AD its slashes are already escaped.
            ldapconn = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & DistinguishedName, sLdapAdminUser, sLdapAdminPassword, ldapauth)
            Dim proptoload(0) As String
            proptoload(0) = sLdapAttribute

            Try
                ' Loads only sLdapAttribute into the property cache before it is replaced, rather
                ' than the whole entry.
                ldapconn.RefreshCache(proptoload)
                ldapconn.Properties(sLdapAttribute).Value = sData
                mydebug.message("a", sMyName & "seldap.setldap.Writing to Property " & sLdapAttribute & " from LDAP server " & sLdapActiveServer)
                ' Nothing reaches the directory until CommitChanges; "OK" is set only after it
                ' returns.
                ldapconn.CommitChanges()
                'save the changes to the cached DirectoryEntry object into Active Directory.
                setldap = "OK"
            Catch ldapex As Exception
                ' 29 is the length of "The server is not operational", so that message prefix is
                ' compared exactly. This case is logged as a warning with the timeout alert;
                ' unlike the lookups, no other server is tried.
                If Microsoft.VisualBasic.Left(ldapex.Message, 29) = "The server is not operational" Then
                    mydebug.message("a", sMyName & "seldap.setldap.LDAP Server failed to respond")
                    setldap = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                Else
                    ' Any other write error is logged as Fatal and returned with the exception
                    ' text.
                    mydebug.message("a", sMyName & "seldap.setldap.LDAP Error " & ldapex.Message)
                    setldap = "ERR, Error writing to ldap " & ldapex.Message
                    log.Add(AuditLogger.MessageType.Fatal, sUserID, "Error writing to ldap " & ldapex.Message, AuditLogger.AlertType.None)
                End If
            End Try
        Catch ex As Exception
            mydebug.message("a", sMyName & "seldap.setldap.---------- WARNING ERROR " & ex.Message)
        Finally
            ' Dispose runs on success, on failure and on the early setonepropertymulti exit alike.
            If ldapconn IsNot Nothing Then
                ldapconn.Dispose()
            End If
        End Try

    End Function

    ' ====================================================
    Function authldapuser(ByVal sPassword_auth As String) As String
        ' ====================================================
        ' Function to authenticate a Ldap User
        ' ====================================================
        On Error GoTo errorhandler
        Dim sMyName As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        ' The password is placed in the shared sPassword field before any worker thread starts,
        ' since a thread started with AddressOf takes no arguments.
        sPassword = sPassword_auth

        Dim iTryServer As Int16

        ' An empty active server defaults to server 1, the same as in getgroupdn.
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If

        iTryServer = 1

trynext:
        mydebug.message("a", sMyName & "seldap.authldapuser.Starting Auth LDAP User Thread")

        ' Each attempt runs authldapuserthread on a new background thread.
        Dim ldapthread As New Thread(AddressOf authldapuserthread)
        ldapthread.IsBackground = True
        ldapthread.Start()
        ' The wait is dLdaptimeout * 1000 ms; a timeout aborts the thread and asks for the other
        ' server.
        If ldapthread.Join(dLdaptimeout * 1000) = True Then
            mydebug.message("a", sMyName & "seldap.authldapuser.thread completed OK")
        Else
            mydebug.message("a", sMyName & "seldap.authldapuser.### Thread Timed Out ###")
            bTryNextServer = True
            ldapthread.Abort()
        End If
        ldapthread = Nothing
        If bTryNextServer = True Then
            ' At most two attempts are made, one per configured server.
            If iTryServer = 2 Then
                mydebug.message("a", sMyName & "seldap.authldapuser.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
            End If

            ' Failover mirrors getgroupdn: server 1 goes to server 2 if one is configured, any
            ' other server goes back to server 1, and the choice is saved under the domain's
            ' LdapActiveServer key.
            If sLdapActiveServer = sLdapServer1 Then
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", sMyName & "seldap.authldapuser.2nd Server is not set")
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                    Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                End If
                mydebug.message("a", sMyName & "seldap.authldapuser.Trying server " & sLdapServer2)
                sLdapActiveServer = sLdapServer2
                If sDomainNumber <> "1" Then
                    inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                iTryServer = iTryServer + 1
            Else
                mydebug.message("a", sMyName & "seldap.authldapuser.Trying server " & sLdapServer1)
                sLdapActiveServer = sLdapServer1
                If sDomainNumber <> "1" Then
                    inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                iTryServer = iTryServer + 1
            End If
            GoTo trynext
        End If
        ' The result is whatever the worker left in sReturn.
        Return sReturn
errorhandler:
        ' Errors are logged and execution resumes after the failing statement.
        If Err.Number <> 0 Then
            mydebug.message("a", sMyName & "seldap.authldapuser.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

End Class
