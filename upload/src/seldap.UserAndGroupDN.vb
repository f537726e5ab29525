Imports System.Web.HttpUtility
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Timers


Friend Partial Class seldap
    ''' <summary>
    ''' Seconds. On types starting with "AD" it becomes the searcher's ServerPageTimeLimit, so 30
    ''' gives a 30-second limit per page.
    ''' </summary>
    Friend dLdaptimeout As Double
    ''' <summary>
    ''' Only "base" and "sub" are recognised. Any other value, including an empty one, gives a
    ''' one-level search.
    ''' </summary>
    Friend sLdapSearchScope As String
    Friend sLdapUserIDAttribute As String
    ''' <summary>
    ''' Read from the found entry to build the "EMAIL" form of sMobile when the decrypted user data
    ''' turns mobile notification off.
    ''' </summary>
    Friend sLdapMailAttribute As String
    ''' <summary>
    ''' Requested on every user search, so the found entry carries this attribute.
    ''' </summary>
    Friend sLdapMobileAttribute As String

#Region "getldapuserthread"

    ''' <summary>
    ''' Set by getldapuserthread to either "EMAIL" followed by the first mail value, or the result
    ''' of getmobilenumber. It is left untouched when the user has no data.
    ''' </summary>
    Public sMobile As String
    ''' <summary>
    ''' True when the decrypted user data has "S" or "T" at index 11. It is assigned only on the
    ''' path that calls getmobilenumber.
    ''' </summary>
    Public bHiddenMobile As Boolean

    ''' <summary>
    ''' Looks up sUserID on sLdapActiveServer, decrypts its key data into sDecryptedUserData and
    ''' sets sMobile. Results go into sReturn and bTryNextServer rather than a return value. "OK"
    ''' with empty data means the user was not found or holds no usable data.
    ''' </summary>
    Private Sub getldapuserthread()

        ' Errors outside the inline-checked search jump to Err_Renamed, which logs them and
        ' resumes at the next statement, so a failing step is skipped instead of ending the
        ' routine.
        On Error GoTo Err_Renamed
        Dim aes As New AesCrypto
        Dim sErrDesc As String
        Dim iErr As Integer

        Dim authenticationType As DirectoryServices.AuthenticationTypes = getauthenticationtype()

        mydebug.message("a", "seldap.getldapuserthread.Auth Type=" & authenticationType.ToString(), "")
        mydebug.message("a", "seldap.getldapuserthread.env.sLdapHiddenMBAttribute=" & AppEnvironment.sLdapHiddenMBAttribute, "")

        Dim sTmpID = sUserID
        ' Domain qualifiers are cut from the shared sUserID field itself, so later log entries and
        ' later readers see the short form. For example, "CORP\jsmith" gives Mid from position 6,
        ' "jsmith", on AD, and "jsmith.ou.org" gives "jsmith" on eDirectory.
        If AppEnvironment.bDisableMultiDomain = False Then
            If Left(sLdapType, 2) = "AD" Then
                If InStr(sUserID, "\") > 0 Then
                    sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                    mydebug.message("a", "seldap.getldapuserthread.domain name befor \ stripped from userid", "")
                End If
            ElseIf sLdapType = "eDirectory" Then
                If InStr(sUserID, ".") > 0 Then
                    sUserID = Left(sUserID, InStr(sUserID, ".") - 1)
                    mydebug.message("a", "seldap.getldapuserthread.domain name after . stripped from userid", "")
                End If
            End If

            If sLdapUserIDAttribute.ToLower = "userprincipalname" Then
                mydebug.message("a", "seldap.getldapuserthread.not stripping domain as userPrincipalName", "")
            ElseIf InStr(sUserID, "@") > 0 Then
                sUserID = Left(sUserID, InStr(sUserID, "@") - 1)
                mydebug.message("a", "seldap.getldapuserthread.domain name after @ stripped from userid", "")

            End If
        End If
        mydebug.message("a", "seldap.getldapuserthread.UserID=" & sUserID, "")

        '''''''''''''''''''
        Dim sConnectString = ""
        If sLdapBase <> "" Then
            sConnectString = "/" & sLdapBase
        End If
        mydebug.message("a", "seldap.getldapuserthread.Binding to LDAP://" & sLdapActiveServer & sConnectString & " with user " & sLdapAdminUser & " and password ", "********")

        ' The bind uses the configured admin account, not the user being looked up.
        Dim entry As New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & sConnectString, sLdapAdminUser, sLdapAdminPassword, authenticationType)


        Dim dssearch As New DirectoryServices.DirectorySearcher(entry)
        If sLdapSearchScope = "base" Then
            mydebug.message("a", "seldap.getldapuserthread.LDAP Setting Scope to base", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.Base
        ElseIf sLdapSearchScope = "sub" Then
            mydebug.message("a", "seldap.getldapuserthread.LDAP Setting Scope to sub", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.Subtree
        Else
            mydebug.message("a", "seldap.getldapuserthread.LDAP Setting Scope to one", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.OneLevel
        End If
        dssearch.CacheResults = True
        dssearch.PropertiesToLoad.Add(sLdapAttribute)
        ' sLdapAttribute2 is added only when it differs, so the same attribute is not requested
        ' twice.
        If sLdapAttribute <> sLdapAttribute2 Then dssearch.PropertiesToLoad.Add(sLdapAttribute2)
        dssearch.PropertiesToLoad.Add(sLdapMobileAttribute)
        dssearch.PropertiesToLoad.Add("distinguishedname")
        dssearch.PropertiesToLoad.Add(sLdapMailAttribute)
        If AppEnvironment.sLdapHiddenMBAttribute <> "" Then dssearch.PropertiesToLoad.Add(AppEnvironment.sLdapHiddenMBAttribute)

        Dim sQuery As String = getuserquery()
        mydebug.message("a", "seldap.getldapuserthread.LDAP Query=" & sQuery, "")
        dssearch.Filter = sQuery
        If AppEnvironment.bLdapReferralChasing Then
            dssearch.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            dssearch.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If
        ' Page time limit and page size are set only for types starting with "AD". A page size of
        ' zero or less leaves the searcher's default.
        If Left(sLdapType, 2) = "AD" Then
            dssearch.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
            If AppEnvironment.lLdapPageSize > 0 Then dssearch.PageSize = AppEnvironment.lLdapPageSize
        End If

        Dim val As DirectoryServices.SearchResult
        mydebug.message("a", "seldap.getldapuserthread.Searching LDAP server " & sLdapActiveServer, "")
        ' FindOne errors are trapped inline so their number can be checked. The two not-responding
        ' codes set bTryNextServer so another server is tried, and any other code ends the lookup
        ' with an ERR result.
        On Error Resume Next
        val = dssearch.FindOne
        sErrDesc = Err.Description
        iErr = Err.Number
        If Err.Number <> 0 Then
            If (iErr = -2147016646) Or (iErr = -2147016689) Then
                mydebug.message("a", "seldap.getldapuserthread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else

                mydebug.message("a", "seldap.getldapuserthread.LDAP Error " & sErrDesc & " " & iErr, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrDesc, AuditLog.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrDesc
                bTryNextServer = False
                Exit Sub
            End If
        End If
        On Error GoTo Err_Renamed
        ' Cleared before the not-found check, so a missing user never leaves the previous lookup's
        ' DN behind.
        DistinguishedName = ""
        ' A user that is not found has no data, as an unmanaged user.
        If val Is Nothing Then
            sDecryptedUserData = ""
            sReturn = "OK"
            bTryNextServer = False
            Exit Sub
        End If
        ' Resume Next here means a missing distinguishedname or key attribute value just skips the
        ' assignment. sKeyData then stays "" and the user is treated as having no data.
        On Error Resume Next
        If Left(sLdapType, 2) = "AD" Then
            DistinguishedName = val.Properties("distinguishedname").Item(0)
            DistinguishedName = Replace(DistinguishedName, "/", "\/")
        Else
            DistinguishedName = Mid(val.Path, val.Path.LastIndexOf("/") + 2)
        End If
        mydebug.message("a", "seldap.getldapuserthread.sDN=" & DistinguishedName, "")

        ' Reset so that a slot read which ends early cannot hand back an older value.
        LDAPValue = ""
        Dim sKeyData As String = ""
        ' When both configured attributes are the same attribute, the key data lives in slot 7 of
        ' the multi-slot layout, which setoneproperty writes unencrypted. It is therefore read
        ' with decryption off, and the value arrives in LDAPValue.
        If sLdapAttribute2 = sLdapAttribute Then
            getonepropertymulti(DistinguishedName, sLdapAttribute, 7, False)
            sKeyData = LDAPValue
        Else
            ' Otherwise the key data is the first value of sLdapAttribute taken straight from the
            ' search result.
            sKeyData = val.Properties(sLdapAttribute).Item(0)
        End If
        On Error GoTo Err_Renamed   'we dont want to loose this error handler...

        mydebug.message("a", "seldap.getldapuserthread.encrypted user data length=" & Len(sKeyData), "")

        If sKeyData.Length > 0 Then
            ' Decrypted with sKey. Usable plain data starts with a digit from 0 to 4, and anything
            ' else is discarded as no data.
            sDecryptedUserData = aes.DecryptASCII7(sKeyData, sKey)
            mydebug.message("a", "seldap.getldapuserthread.LDAP User Data length=" & Len(sDecryptedUserData), "")
            If Left(sDecryptedUserData, 1) <> "0" And Left(sDecryptedUserData, 1) <> "1" And Left(sDecryptedUserData, 1) <> "2" And Left(sDecryptedUserData, 1) <> "3" And Left(sDecryptedUserData, 1) <> "4" Then
                mydebug.message("a", "seldap.getldapuserthread.Decrypted data failed to start with 0-4, ignoring it", "")
                sDecryptedUserData = ""
            End If
            ' At least 17 characters are needed because index 11 and the five characters at
            ' indices 12 to 16 are read below, so exactly 17 passes.
            If Len(sDecryptedUserData) < 17 Then
                ' Rejected data is ignored as no data; data too short to read is an error.
                sReturn = If(sDecryptedUserData = "", "OK", "ERR,Invalid user data in LDAP")
                bTryNextServer = False
                Exit Sub
            End If
            ' A flag of "E" or "Z" at index 11, or "00002" at indices 12 to 16, sends notification
            ' to email: sMobile becomes "EMAIL" followed by the first mail value.
            If sDecryptedUserData.Substring(11, 1) = "E" Or sDecryptedUserData.Substring(11, 1) = "Z" Or sDecryptedUserData.Substring(12, 5) = "00002" Then  'mobile number disabled here so settle for email address (to notify on)
                ' If the entry has no mail value, Item(0) raises and Err_Renamed logs it and
                ' resumes after this line. sMobile then keeps its earlier value and the result is
                ' still "OK".
                sMobile = "EMAIL" & val.Properties(sLdapMailAttribute).Item(0)
            Else
                If sDecryptedUserData.Substring(11, 1) = "S" Or sDecryptedUserData.Substring(11, 1) = "T" Then
                    bHiddenMobile = True
                Else
                    bHiddenMobile = False
                End If
                ' getmobilenumber's result is used as it is. A result starting with "ERR" is
                ' passed out through sReturn and the routine stops.
                sMobile = getmobilenumber()
                If Left(sMobile, 3) = "ERR" Then
                    sReturn = sMobile
                    Exit Sub
                End If
            End If
            sReturn = "OK"
            bTryNextServer = False
            Exit Sub
        End If
        ' A user without the key attribute is unmanaged and has no data.
        sDecryptedUserData = ""
        sReturn = "OK"
        bTryNextServer = False
        Exit Sub
Err_Renamed:
        ' Resume Next continues with the statement after the one that failed.
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getldapuserthread.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Runs getdnthread through server_loop. The DN is left in DistinguishedName, and the returned
    ''' string is only "OK" or an "ERR,…" message.
    ''' </summary>
    Public Function getdn() As String
        server_loop(AddressOf getdnthread)
        Return sReturn
        Exit Function
Err_Renamed:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getdn.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Performs the same ID stripping and user search as getldapuserthread, but loads only
    ''' distinguishedname and decrypts nothing.
    ''' </summary>
    Private Sub getdnthread()

        On Error GoTo Err_Renamed
        Dim aes As New AesCrypto
        Dim sErrDesc As String
        Dim iErr As Integer

        Dim authenticationType As DirectoryServices.AuthenticationTypes = getauthenticationtype()
        mydebug.message("a", "seldap.getdnthread.Auth Type=" & authenticationType.ToString(), "")
        mydebug.message("a", "seldap.getdnthread.env.sLdapHiddenMBAttribute=" & AppEnvironment.sLdapHiddenMBAttribute, "")

        If AppEnvironment.bDisableMultiDomain = False Then
            If Left(sLdapType, 2) = "AD" Then
                If InStr(sUserID, "\") > 0 Then
                    sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                    mydebug.message("a", "seldap.getdnthread.domain name befor \ stripped from userid", "")
                End If
            ElseIf sLdapType = "eDirectory" Then
                If InStr(sUserID, ".") > 0 Then
                    sUserID = Left(sUserID, InStr(sUserID, ".") - 1)
                    mydebug.message("a", "seldap.getdnthread.domain name after . stripped from userid", "")
                End If
            End If

            ' Matches the two-branch check in getldapuserthread: the "@" part is cut unless the ID
            ' attribute is userPrincipalName.
            If sLdapUserIDAttribute.ToLower <> "userprincipalname" And InStr(sUserID, "@") > 0 Then
                sUserID = Left(sUserID, InStr(sUserID, "@") - 1)
                mydebug.message("a", "seldap.getdnthread.domain name after @ stripped from userid", "")

            End If
        End If
        mydebug.message("a", "seldap.getdnthread.UserID=" & sUserID, "")

        Dim sQuery As String = getuserquery()
        mydebug.message("a", "seldap.getdnthread.LDAP Query=" & sQuery, "")


        Dim sConnectString = ""
        If sLdapBase <> "" Then
            sConnectString = "/" & sLdapBase
        End If
        mydebug.message("a", "seldap.getdnthread.Binding to LDAP://" & sLdapActiveServer & sConnectString & " with user " & sLdapAdminUser & " and password ", "********")

        Dim entry As New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & sConnectString, sLdapAdminUser, sLdapAdminPassword, authenticationType)

        Dim dssearch As New DirectoryServices.DirectorySearcher(entry)

        If sLdapSearchScope = "base" Then
            mydebug.message("a", "seldap.getdnthread.LDAP Setting Scope to base", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.Base
        ElseIf sLdapSearchScope = "sub" Then
            mydebug.message("a", "seldap.getdnthread.LDAP Setting Scope to sub", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.Subtree
        Else
            mydebug.message("a", "seldap.getdnthread.LDAP Setting Scope to one", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.OneLevel
        End If
        dssearch.CacheResults = True
        dssearch.PropertiesToLoad.Add("distinguishedname")
        dssearch.Filter = sQuery
        If AppEnvironment.bLdapReferralChasing Then
            dssearch.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            dssearch.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If
        If Left(sLdapType, 2) = "AD" Then
            dssearch.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
            If AppEnvironment.lLdapPageSize > 0 Then dssearch.PageSize = AppEnvironment.lLdapPageSize
        End If

        Dim val As DirectoryServices.SearchResult
        mydebug.message("a", "seldap.getdnthread.Searching LDAP server " & sLdapActiveServer, "")
        ' Same inline trap as the user lookup: the two not-responding codes move on to the next
        ' server, and any other error stops.
        On Error Resume Next
        val = dssearch.FindOne
        sErrDesc = Err.Description
        iErr = Err.Number
        If Err.Number <> 0 Then
            If (iErr = -2147016646) Or (iErr = -2147016689) Then
                mydebug.message("a", "seldap.getdnthread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else

                mydebug.message("a", "seldap.getdnthread.LDAP Error " & sErrDesc & " " & iErr, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrDesc, AuditLog.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrDesc
                bTryNextServer = False
                Exit Sub
            End If
        End If
        On Error GoTo Err_Renamed
        ' A user that is not found gives an empty distinguished name.
        If val Is Nothing Then
            DistinguishedName = ""
            sReturn = "OK"
            bTryNextServer = False
            Exit Sub
        End If
        ' DN extraction matches getldapuserthread: slashes are escaped on AD, and elsewhere the DN
        ' is the tail of the result path.
        If Left(sLdapType, 2) = "AD" Then
            DistinguishedName = val.Properties("distinguishedname").Item(0)
            DistinguishedName = Replace(DistinguishedName, "/", "\/")
        Else
            DistinguishedName = Mid(val.Path, val.Path.LastIndexOf("/") + 2)
        End If
        sReturn = "OK"
        bTryNextServer = False

        Exit Sub
Err_Renamed:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getdnthread.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Common name of the group to find. It must be set before getgroupdn is called, because
    ''' getgroupdnthread reads it from this field.
    ''' </summary>
    Public sGroup As String
    ''' <summary>
    ''' Runs getgroupdnthread through server_loop and returns sReturn. The group's DN is left in
    ''' DistinguishedName.
    ''' </summary>
    Public Function getgroupdn() As String
        On Error GoTo Err_Renamed
        server_loop(AddressOf getgroupdnthread)
        Return sReturn
        Exit Function
Err_Renamed:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getgroupdn.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    Private Sub getgroupdnthread()

        On Error GoTo Err_Renamed
        Dim sErrDesc As String
        Dim iErr As Integer

        Dim authenticationType As DirectoryServices.AuthenticationTypes = getauthenticationtype()

        mydebug.message("a", "seldap.getgroupdnthread.Auth Type=" & authenticationType.ToString(), "")
        mydebug.message("a", "seldap.getgroupdnthread.env.sLdapHiddenMBAttribute=" & AppEnvironment.sLdapHiddenMBAttribute, "")

        mydebug.message("a", "seldap.getgroupdnthread.Group=" & sGroup, "")

        ' Backslash is escaped first so the backslashes added for *, ( and ) are not escaped
        ' again. For example, "Ops (EU)*" becomes "Ops \28EU\29\2a" inside a cn filter that also
        ' requires objectClass=group.
        Dim sQuery As String = "(&(objectClass=group)(&(cn=" & Replace(Replace(Replace(Replace(sGroup, "\", "\5c"), "*", "\2a"), "(", "\28"), ")", "\29") & ")))"
        mydebug.message("a", "seldap.getgroupdnthread.LDAP Filter Query=" & sQuery, "")

        Dim sConnectString = ""
        If sLdapBase <> "" Then
            sConnectString = "/" & sLdapBase
        End If
        mydebug.message("a", "seldap.getgroupdnthread.Binding to LDAP://" & sLdapActiveServer & sConnectString & " with user " & sLdapAdminUser & " and password ", "********")

        Dim entry As New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & sConnectString, sLdapAdminUser, sLdapAdminPassword, authenticationType)

        Dim dssearch As New DirectoryServices.DirectorySearcher(entry)
        If sLdapSearchScope = "base" Then
            mydebug.message("a", "seldap.getgroupdnthread.LDAP Setting Scope to base", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.Base
        ElseIf sLdapSearchScope = "sub" Then
            mydebug.message("a", "seldap.getgroupdnthread.LDAP Setting Scope to sub", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.Subtree
        Else
            mydebug.message("a", "seldap.getgroupdnthread.LDAP Setting Scope to one", "")
            dssearch.SearchScope = DirectoryServices.SearchScope.OneLevel
        End If
        dssearch.CacheResults = True
        dssearch.PropertiesToLoad.Add("distinguishedname")
        dssearch.Filter = sQuery
        If AppEnvironment.bLdapReferralChasing Then
            dssearch.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            dssearch.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If
        If Left(sLdapType, 2) = "AD" Then
            dssearch.ServerPageTimeLimit = TimeSpan.FromSeconds(dLdaptimeout)
            If AppEnvironment.lLdapPageSize > 0 Then dssearch.PageSize = AppEnvironment.lLdapPageSize
        End If

        Dim val As DirectoryServices.SearchResult
        mydebug.message("a", "seldap.getgroupdnthread.Searching LDAP server " & sLdapActiveServer, "")
        ' FindOne errors are trapped inline. The two not-responding codes set bTryNextServer, and
        ' any other code ends with bTryNextServer False.
        On Error Resume Next
        val = dssearch.FindOne
        sErrDesc = Err.Description
        iErr = Err.Number
        If Err.Number <> 0 Then
            If (iErr = -2147016646) Or (iErr = -2147016689) Then
                mydebug.message("a", "seldap.getgroupdnthread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else

                mydebug.message("a", "seldap.getgroupdnthread.LDAP Error " & sErrDesc & " " & iErr, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErrDesc, AuditLog.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sErrDesc
                bTryNextServer = False
                Exit Sub
            End If
        End If
        On Error GoTo Err_Renamed
        ' A missing group is reported as an error, while the user lookups treat a missing user as
        ' "OK".
        If val Is Nothing Then
            sReturn = "ERR,Group not found in LDAP"
            bTryNextServer = False
            Exit Sub
        End If
        ' On success DistinguishedName holds the group DN, replacing any user DN it held before.
        If Left(sLdapType, 2) = "AD" Then
            DistinguishedName = val.Properties("distinguishedname").Item(0)
            DistinguishedName = Replace(DistinguishedName, "/", "\/")
        Else
            DistinguishedName = Mid(val.Path, val.Path.LastIndexOf("/") + 2)
        End If
        sReturn = "OK"
        bTryNextServer = False
        Exit Sub
Err_Renamed:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getgroupdnthread.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

#End Region

End Class
