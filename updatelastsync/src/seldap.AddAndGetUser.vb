' Looks up, reads and creates user entries in an LDAP directory, running each directory call on a
' background worker thread so that a hung server cannot block the caller. The public getldapuser
' and getdn start a worker (getldapuserthread or getdnthread), wait up to dLdaptimeout seconds for
' it, and fail over between sLdapServer1 and sLdapServer2, writing the chosen server to the ini
' file. Callers and workers share only instance fields. The caller sets sUserID and
' sLdapActiveServer. The worker sets sReturn, bTryNextServer, sDecryptedUserData, sMobile and
' DistinguishedName, which the caller reads after Join returns. A "server failed to respond" error
' sets bTryNextServer, while any other error ends the attempt.
Imports System.DirectoryServices

Partial Friend Class seldap


    ''' <summary>
    ''' Binds with the admin account and creates a child entry CN=&lt;sUserID&gt; under the base
    ''' path, of class User, or inetOrgPerson when sLdapType is OpenLDAP. It reports through sReturn
    ''' and bTryNextServer in the same way as getldapuserthread.
    ''' </summary>
    Private Sub addldapuserthread()
        On Error GoTo myerror

        Dim mythreadid As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim mythreadstring As String = "[" & mythreadid.ToString & "]"

        ' A server string ending in "636" switches from ServerBind to Encryption; for example
        ' "srv:636" binds encrypted and "srv:389" does not.
        Dim myauth As AuthenticationTypes = AuthenticationTypes.ServerBind
        If Right(sLdapActiveServer, 3) = "636" Then
            myauth = AuthenticationTypes.Encryption
        End If
        mydebug.message("a", mythreadstring & "seldap.addldapuserthread.Auth Type=" & myauth.ToString)

        Dim entry As System.DirectoryServices.DirectoryEntry
        Dim Child As System.DirectoryServices.DirectoryEntry

        mydebug.message("a", mythreadstring & "seldap.addldapuserthread.UserID=" & sUserID)

        Dim sLdapBPath As String = ""
        If sLdapBase <> "" Then
            sLdapBPath = "/" & sLdapBase
        End If
        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.Binding to LDAP://" & sLdapActiveServer & sLdapBPath & " with user " & sLdapAdminUser & " and password ********")
        entry = New DirectoryEntry("LDAP://" & sLdapActiveServer & sLdapBPath, sLdapAdminUser, sLdapAdminPassword, myauth)

        mydebug.message("a", mythreadstring & "seldap.addldapuserthread.Creating User " & sUserID & " in LDAP server " & sLdapActiveServer)
        ' From here errors do not jump to myerror but stay in Err, so a failed Add or
        ' CommitChanges is classified below instead of being logged and skipped.
        On Error Resume Next
        Dim iErrorNum As Integer
        Dim sErrorDesc As String

        Dim sLdapOC As String
        Dim sLdapRDN As String

        sLdapOC = "User"
        ' The RDN is CN= for every directory type; OpenLDAP entries also get a uid value further
        ' down.
        sLdapRDN = "CN="
        If sLdapType = "OpenLDAP" Then
            sLdapOC = "inetOrgPerson"
        End If

        mydebug.message("a", mythreadstring & "seldap.addldapuserthread.children.add=" & sLdapRDN & sUserID & "," & sLdapOC)

        Child = entry.Children.Add(sLdapRDN & sUserID, sLdapOC)
        ' If Add raised an error, no attributes are set and nothing is committed; the error falls
        ' through to the check below.
        If Err.Number = 0 Then
        Child.Properties("displayName").Value = sUserID

        If sFirstName <> "" Then
            Child.Properties("givenName").Add(sFirstName)
        End If
        If sLastName <> "" Then
            Child.Properties("sn").Add(sLastName)
        End If
        If sLdapType = "OpenLDAP" Then
            Child.Properties("uid").Add(sUserID)
        End If

        Child.CommitChanges()
        End If


        ' Number and description are copied before the Dispose calls so the values logged are
        ' those of the add or commit.
        sErrorDesc = Err.Description
        iErrorNum = Err.Number
        ' Child is still Nothing when Add failed, so it is only disposed when it exists.
        If Child IsNot Nothing Then Child.Dispose()
        entry.Dispose()

        If Err.Number <> 0 Then
            ' Only these two error numbers count as an unreachable server and set bTryNextServer.
            ' Any other error sets it False, so the caller returns that error without switching
            ' servers.
            If iErrorNum = -2147016646 Or iErrorNum = -2147016689 Then
                mydebug.message("a", mythreadstring & "seldap.addldapuserthread.LDAP Server failed to respond")
                log.add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else
                mydebug.message("a", mythreadstring & "seldap.addldapuserthread.LDAP Error " & sErrorDesc & " " & iErrorNum)
                log.add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrorDesc, AuditLogger.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrorDesc
                bTryNextServer = False
                Exit Sub
            End If
        End If

        On Error GoTo myerror
        mydebug.message("a", mythreadstring & "seldap.addldapuserthread.Returning OK")
        sReturn = "OK"

        Exit Sub
' Logs the error and resumes at the statement after the one that failed, so an unexpected
' exception does not end the method early.
myerror:
        If Err.Number <> 0 Then
            mydebug.message("a", mythreadstring & "seldap.addldapuserthread.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ' SPSTS1356-461 =Call this to get LDAP User Properties
    Public Function getldapuser() As String
        ' Runs getldapuserthread under a timeout. On success it returns sDecryptedUserData, which
        ' is empty for a user with no stored data. Otherwise it returns the "ERR,..." text from
        ' sReturn.
        On Error GoTo myerror
        'Starting a thread as from time to time LDAP appears to hang
        Dim myldapthread As Threading.Thread
        Dim mythreadid As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim mythreadstring As String = "[" & mythreadid.ToString & "]"

        ' Counts attempts: the active server first, then at most one switch to the other server,
        ' so no more than two searches are run.
        Dim iServer As Int16
        iServer = 1
        mydebug.message("a", mythreadstring & "seldap.getldapuser.Active Ldap Server=" & sLdapActiveServer)
        ' With no remembered active server, the first attempt goes to sLdapServer1.
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If
' Re-entered by GoTo after a server switch; each pass starts a new worker thread against the new
' sLdapActiveServer.
trynextserver:
        mydebug.message("a", mythreadstring & "seldap.getldapuser.Starting LDAP Search Thread")
        myldapthread = New Threading.Thread(AddressOf getldapuserthread)
        myldapthread.IsBackground = True
        myldapthread.Start()
        ' The timeout is in seconds and Join takes milliseconds, so a dLdaptimeout of 10 waits
        ' 10000 ms. A worker that has not finished by then is aborted and counts as a
        ' non-responding server.
        Dim didfinish As Boolean = myldapthread.Join(dLdaptimeout * 1000)
        If didfinish = True Then
            mydebug.message("a", mythreadstring & "seldap.getldapuser.thread completed OK")
        Else
            mydebug.message("a", mythreadstring & "seldap.getldapuser.### Thread Timed Out ###")
            bTryNextServer = True
            myldapthread.Abort()
        End If
        myldapthread = Nothing

        ' Failover trace: active server1 fails, so the code switches to server2 with iServer=2; if
        ' that also fails, the iServer=2 check returns the error. If server2 is "none" or empty,
        ' the first failure returns the error at once. If the active server was server2, the
        ' switch goes to server1 instead.
        If bTryNextServer = True Then
            If iServer = 2 Then
                mydebug.message("a", mythreadstring & "seldap.getldapuser.Tried both servers, none responding")
                log.add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                getldapuser = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Exit Function
            End If

            If sLdapActiveServer = sLdapServer1 Then
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", mythreadstring & "seldap.getldapuser.2nd Server is not set")
                    log.add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    getldapuser = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                    Exit Function
                Else
                    mydebug.message("a", mythreadstring & "seldap.getldapuser.Trying server " & sLdapServer2)
                    sLdapActiveServer = sLdapServer2
                    ' Domain "1" stores the switch under the plain key "LdapActiveServer"; other
                    ' domains prefix their number, for example "2LdapActiveServer".
                    If sDomainNumber <> "1" Then
                        Call inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                    Else
                        Call inifile.update("LdapActiveServer", sLdapActiveServer, "")
                    End If
                    iServer = iServer + 1
                    GoTo trynextserver
                End If
            Else
                mydebug.message("a", mythreadstring & "seldap.getldapuser.Trying server " & sLdapServer1)
                sLdapActiveServer = sLdapServer1
                If sDomainNumber <> "1" Then
                    Call inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    Call inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                iServer = iServer + 1
                GoTo trynextserver
            End If
        End If

        ' sReturn is "OK" only when the worker finished cleanly; any other value is an error text
        ' passed back unchanged.
        If sReturn = "OK" Then
            getldapuser = sDecryptedUserData
        Else
            getldapuser = sReturn
        End If
        Exit Function

myerror:
        If Err.Number <> 0 Then
            mydebug.message("a", mythreadstring & "seldap.getldapuser.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ' SPSTS1356-461 =Threaded version of getldapuser
    Private Sub getldapuserthread()
        ' Worker for getldapuser. It normalises sUserID, finds one matching entry, decrypts the
        ' stored user data into sDecryptedUserData, and resolves sMobile from the flag inside that
        ' data.
        On Error GoTo myerror

        Dim mythreadid As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim mythreadstring As String = "[" & mythreadid.ToString & "]"

        Dim myaes As New AesCipher

        Dim myauth As AuthenticationTypes = AuthenticationTypes.ServerBind
        If Right(sLdapActiveServer, 3) = "636" Then
            myauth = AuthenticationTypes.Encryption
        End If
        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.Auth Type=" & myauth.ToString)
        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.env.sLdapHiddenMBAttribute=" & AppSettings.sLdapHiddenMBAttribute)
        Dim entry As System.DirectoryServices.DirectoryEntry

        Dim results As SearchResult

        If Not AppSettings.bDisableMultiDomain Then
            If Left(sLdapType, 2) = "AD" Then
                If InStr(sUserID, "\") > 0 Then
                    sUserID = Mid(sUserID, (InStr(sUserID, "\")) + 1)
                    mydebug.message("a", mythreadstring & "seldap.getldapuserthread.domain name befor \ stripped from userid")
                End If

            ElseIf sLdapType = "eDirectory" Then
                If InStr(sUserID, ".") > 0 Then
                    sUserID = Left(sUserID, (InStr(sUserID, ".") - 1))
                    mydebug.message("a", mythreadstring & "seldap.getldapuserthread.domain name after . stripped from userid")
                End If
            End If

            ' A userPrincipalName value contains the @ part itself, so the suffix is kept for that
            ' attribute.
            If sLdapUserIDAttribute.ToLower = "userprincipalname" Then
                mydebug.message("a", mythreadstring & "seldap.getldapuserthread.not stripping domain as userPrincipalName")
            Else
                If InStr(sUserID, "@") > 0 Then
                    sUserID = Left(sUserID, (InStr(sUserID, "@") - 1))
                    mydebug.message("a", mythreadstring & "seldap.getldapuserthread.domain name after @ stripped from userid")
                End If
            End If
        End If


        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.UserID=" & sUserID)


        ' Combines the configured filter with an escaped match on the ID attribute. For example,
        ' filter "objectClass=user", attribute "sAMAccountName" and ID "a*b" give
        ' "(&(objectClass=user)(sAMAccountName=a\2ab))".
        Dim sFilter As String = "(&(" & sLdapFilter & ")(" & sLdapUserIDAttribute & "=" & EscapeLdapFilterValue(sUserID) & "))"
        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.LDAP Query=" & sFilter)

        Dim iErrorNum As Integer
        Dim sErrorDesc As String
        Dim sLdapBPath As String = ""
        If sLdapBase <> "" Then
            sLdapBPath = "/" & sLdapBase
        End If
        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.Binding to LDAP://" & sLdapActiveServer & sLdapBPath & " with user " & sLdapAdminUser & " and password ********")
        entry = New DirectoryEntry("LDAP://" & sLdapActiveServer & sLdapBPath, sLdapAdminUser, sLdapAdminPassword, myauth)

        Dim enquirer As DirectorySearcher = New DirectorySearcher(entry)
        ' "base" and "sub" are matched exactly; any other value, including empty, searches one
        ' level.
        If sLdapSearchScope = "base" Then
            mydebug.message("a", mythreadstring & "seldap.getldapuserthread.LDAP Setting Scope to base")
            enquirer.SearchScope = SearchScope.Base
        Else
            If sLdapSearchScope = "sub" Then
                mydebug.message("a", mythreadstring & "seldap.getldapuserthread.LDAP Setting Scope to sub")
                enquirer.SearchScope = SearchScope.Subtree
            Else
                mydebug.message("a", mythreadstring & "seldap.getldapuserthread.LDAP Setting Scope to one")
                enquirer.SearchScope = SearchScope.OneLevel
            End If
        End If
        enquirer.CacheResults = True

        enquirer.PropertiesToLoad.Add(sLdapAttribute)
        ' When both attributes are the same, the value is read later through getonepropertymulti
        ' rather than from this result, so it is requested only once here.
        If sLdapAttribute <> sLdapAttribute2 Then
            enquirer.PropertiesToLoad.Add(sLdapAttribute2)
        End If
        enquirer.PropertiesToLoad.Add(sLdapMobileAttribute)
        enquirer.PropertiesToLoad.Add("distinguishedname")
        enquirer.PropertiesToLoad.Add(sLdapMailAttribute)

        If AppSettings.sLdapHiddenMBAttribute <> "" Then
            enquirer.PropertiesToLoad.Add(AppSettings.sLdapHiddenMBAttribute)
        End If

        enquirer.Filter = sFilter

        If AppSettings.bLdapReferralChasing Then
            enquirer.ReferralChasing = ReferralChasingOption.All
        Else
            enquirer.ReferralChasing = ReferralChasingOption.None
        End If

        ' The server time limit and paging are set only for AD types, and the page size only when
        ' it is positive.
        If Left(sLdapType, 2) = "AD" Then
            enquirer.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)

            If AppSettings.lLdapPageSize > 0 Then
                enquirer.PageSize = AppSettings.lLdapPageSize
            End If
        End If

        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.Searching LDAP server " & sLdapActiveServer)
        ' FindOne returns Nothing when no entry matches, so "not found" is not an error here and
        ' is handled after the error check.
        On Error Resume Next
        results = enquirer.FindOne()
        sErrorDesc = Err.Description
        iErrorNum = Err.Number
        enquirer.Dispose()
        entry.Dispose()


        If Err.Number <> 0 Then
            ' Same classification as in addldapuserthread: only these two numbers allow the caller
            ' to move to the other server.
            If iErrorNum = -2147016646 Or iErrorNum = -2147016689 Then
                mydebug.message("a", mythreadstring & "seldap.getldapuserthread.LDAP Server failed to respond")
                log.add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else
                mydebug.message("a", mythreadstring & "seldap.getldapuserthread.LDAP Error " & sErrorDesc & " " & iErrorNum)
                log.add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrorDesc, AuditLogger.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrorDesc
                bTryNextServer = False
                Exit Sub
            End If
        End If

        On Error GoTo myerror

        ' A user that is not found has no data, as an unmanaged user. Reading on would take the
        ' DN of the user looked up before.
        If results Is Nothing Then
            ' A missing user returns OK with no data and no failover.
            sDecryptedUserData = ""
            sReturn = "OK"
            bTryNextServer = False
            Exit Sub
        End If
        ' While this is active, a missing attribute makes Item(0) fail without assigning.
        ' sLdapUserId then stays Nothing, which compares equal to "" in the check below and
        ' returns OK with no data.
        On Error Resume Next

        If Left(sLdapType, 2) = "AD" Then
            DistinguishedName = results.Properties("distinguishedname").Item(0)
            DistinguishedName = Replace(DistinguishedName, "/", "\/")
        Else
            DistinguishedName = Mid(results.Path, results.Path.LastIndexOf("/") + 2)
        End If

        Dim sLdapUserId As String

        If sLdapAttribute2 = sLdapAttribute Then
            ' The value is taken from LDAPValue after the call, not from the search result.
            getonepropertymulti(DistinguishedName, sLdapAttribute, 7, False)
            sLdapUserId = LDAPValue
        Else
            sLdapUserId = results.Properties(sLdapAttribute).Item(0)
        End If

        On Error GoTo myerror

        If sLdapUserId = "" Then
            mydebug.message("a", mythreadstring & "seldap.getldapuserthread.no ldap user data found!")
            sDecryptedUserData = ""
            sReturn = "OK"
            bTryNextServer = False
            Exit Sub
        End If

        ' The stored attribute is decrypted with AppSettings.sKey; the checks below decide whether
        ' the plaintext is usable.
        sDecryptedUserData = myaes.DecryptASCII7(sLdapUserId, AppSettings.sKey)
        mydebug.message("a", mythreadstring & "seldap.getldapuserthread.LDAP User Data length=" & Len(sDecryptedUserData))

        'changed 3 -> 4 in version 4.3 as the state has changed to indicate AN user while 3 is protected admin approved
        If Left(sDecryptedUserData, 1) <> "0" And Left(sDecryptedUserData, 1) <> "1" And Left(sDecryptedUserData, 1) <> "2" And Left(sDecryptedUserData, 1) <> "3" And Left(sDecryptedUserData, 1) <> "4" Then
            mydebug.message("a", mythreadstring & "seldap.getldapuserthread.Decrypted data failed to start with 0-4, ignoring it")
            sDecryptedUserData = ""
        End If
        ' Data rejected by the 0–4 check is now empty, so it also lands here. Seventeen characters
        ' are the minimum because Substring(12, 5) reads indices 12 to 16.
        If Len(sDecryptedUserData) < 17 Then
            sDecryptedUserData = ""
            sReturn = "OK"
            bTryNextServer = False
            Exit Sub
        End If
        'SPSTS1356-43 
        If sDecryptedUserData.Substring(11, 1) = "E" Or sDecryptedUserData.Substring(11, 1) = "Z" Or sDecryptedUserData.Substring(12, 5) = "00002" Then
            'if it is, then this is an email readable user
            sMobile = "EMAIL" & results.Properties(sLdapMailAttribute).Item(0)
        ElseIf sDecryptedUserData.Substring(11, 1) = "S" Or sDecryptedUserData.Substring(11, 1) = "T" Then
            ' In this branch the character at index 11 is S or T, which marks the mobile number as
            ' hidden. E or Z, or "00002" at indices 12–16, had already chosen the mail attribute
            ' prefixed with "EMAIL".
            bHiddenMobile = True
            sMobile = getmobilenumber()
            ' An "ERR..." result from getmobilenumber becomes the worker's result, so the caller
            ' returns that text instead of the user data.
            If Left(sMobile, 3) = "ERR" Then
                'no mobile number found
                sReturn = sMobile
                Exit Sub
            End If
        Else
            ' Any other flag character uses the visible mobile number, with the same ERR handling.
            bHiddenMobile = False
            sMobile = getmobilenumber()
            If Left(sMobile, 3) = "ERR" Then
                'no mobile number found
                sReturn = sMobile
                Exit Sub
            End If
        End If

        sReturn = "OK"
        bTryNextServer = False
        Exit Sub



' Logs and resumes at the next statement, so one failed step does not stop the worker.
myerror:
        If Err.Number <> 0 Then
            mydebug.message("a", mythreadstring & "seldap.getldapuserthread.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Sub


    ''' <summary>
    ''' Uses the same timeout and two-server failover as getldapuser, but runs getdnthread and
    ''' returns sReturn as the worker left it.
    ''' </summary>
    Public Function getdn() As String
        On Error GoTo myerror
        'Starting a thread as from time to time LDAP appears to hang
        Dim myldapthread As Threading.Thread
        Dim mythreadid As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim mythreadstring As String = "[" & mythreadid.ToString & "]"

        Dim iServer As Int16
        iServer = 1
        mydebug.message("a", mythreadstring & "seldap.getdn.Active Ldap Server=" & sLdapActiveServer)
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If
trynextserver:
        mydebug.message("a", mythreadstring & "seldap.getdn.Starting LDAP Search Thread")
        myldapthread = New Threading.Thread(AddressOf getdnthread)
        myldapthread.IsBackground = True
        myldapthread.Start()
        Dim didfinish As Boolean = myldapthread.Join(dLdaptimeout * 1000)
        If didfinish = True Then
            mydebug.message("a", mythreadstring & "seldap.getdn.thread completed OK")
        Else
            mydebug.message("a", mythreadstring & "seldap.getdn.### Thread Timed Out ###")
            bTryNextServer = True
            myldapthread.Abort()
        End If
        myldapthread = Nothing

        If bTryNextServer = True Then
            If iServer = 2 Then
                mydebug.message("a", mythreadstring & "seldap.getdn.Tried both servers, none responding")
                log.add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                getdn = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Exit Function
            End If

            If sLdapActiveServer = sLdapServer1 Then
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", mythreadstring & "seldap.getdn.2nd Server is not set")
                    log.add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    getdn = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                    Exit Function
                Else
                    mydebug.message("a", mythreadstring & "seldap.getdn.Trying server " & sLdapServer2)
                    sLdapActiveServer = sLdapServer2
                    If sDomainNumber <> "1" Then
                        Call inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                    Else
                        Call inifile.update("LdapActiveServer", sLdapActiveServer, "")
                    End If
                    iServer = iServer + 1
                    GoTo trynextserver
                End If
            Else
                mydebug.message("a", mythreadstring & "seldap.getdn.Trying server " & sLdapServer1)
                sLdapActiveServer = sLdapServer1
                If sDomainNumber <> "1" Then
                    Call inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    Call inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                iServer = iServer + 1
                GoTo trynextserver
            End If
        End If
        ' No "OK" mapping is done here; whatever text the worker stored in sReturn is the result.
        getdn = sReturn
        Exit Function

myerror:
        If Err.Number <> 0 Then
            mydebug.message("a", mythreadstring & "seldap.getdn.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Escapes filter metacharacters as backslash plus two hex digits. The backslash is replaced
    ''' first so that the backslashes added by later replacements are not escaped again; for
    ''' example, "a(b)" becomes "a\28b\29". Nothing and "" are returned unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
    End Function

End Class
