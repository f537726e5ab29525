' Deletes a single LDAP attribute or a whole directory entry, and reads a user's mobile number,
' rewriting it into the 64-bit encrypted form when it is found in an older hidden field. The
' delete workers take their target from shared fields such as DistinguishedName, sProperty and
' sLdapActiveServer. They bind with the admin credentials and report back only through sReturn and
' bTryNextServer, not through a return value. delldapuser shows the calling pattern: set
' DistinguishedName, run the worker through server_loop, then read sReturn. Directory errors
' inside the workers are collected with On Error Resume Next and sorted afterwards by Err.Number.
Option Strict Off
Option Explicit On

Imports System.DirectoryServices
Partial Friend Class seldap

#Region " Includes "
#End Region

#Region " Public "
#End Region

    ''' <summary>
    ''' Removes every value of the attribute named in sProperty from the entry at DistinguishedName
    ''' on the active server. It ends with sReturn set to "OK" or an "ERR," message, and sets
    ''' bTryNextServer True only for the two codes treated as no response.
    ''' </summary>
    Private Sub delonepropertythread()
        On Error GoTo ErrorHandler
        Dim Auth As AuthenticationTypes = getauthenticationtype()
        Dim objADObject As DirectoryEntry
        Dim sBase As String
        Dim sADObject As String
        Dim Props(0) As String
        Dim sErr As String
        Dim lErr As Integer
        mydebug.message("a", "seldap.delonepropertythread.Auth Type=" & Auth.ToString())
        If sLdapBase = "" Then
            sBase = ""
        End If

        mydebug.message("a", "seldap.delonepropertythread.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " with Admin User " & sLdapAdminUser & " and password ", "********")
        sADObject = "LDAP://" & sLdapActiveServer & "/" & DistinguishedName
        objADObject = New DirectoryEntry(sADObject, sLdapAdminUser, sLdapAdminPassword, Auth)

        Props(0) = sProperty
        On Error Resume Next

        ' RefreshCache with a one-name array loads just that attribute, so the Clear below acts on
        ' its current values without fetching the whole entry.
        objADObject.RefreshCache(Props)
        ' Mono's directory client sends no change for Clear; an empty value removes the attribute.
        objADObject.Properties(sProperty).Value = Nothing
        objADObject.Properties(sProperty).Clear()
        objADObject.CommitChanges()
        ' Err still holds the last error raised by any of the three calls above, because Resume
        ' Next let all of them run.
        sErr = Err.Description
        lErr = Err.Number
        If lErr Then
            ' These two codes are treated as the server not answering: the result names the server
            ' and domain, and a warning with an LDAP timeout alert is logged. Any other code is
            ' logged as fatal and clears the flag.
            If lErr = -2147016646 Or lErr = -2147016689 Then
                mydebug.message("a", "seldap.delonepropertythread.LDAP Server failed to respond")
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                bTryNextServer = True
                Exit Sub
            Else
                mydebug.message("a", "seldap.delonepropertythread.LDAP Error " & sErr & " " & lErr)
                sReturn = "ERR, Failed To Delete LDAP Property, " & sErr
                log.Add(AuditLog.MessageType.Fatal, sUserID, "Error deleting property from ldap " & sErr, AuditLog.AlertType.None)
                bTryNextServer = False
                Exit Sub
            End If
        End If
        On Error GoTo ErrorHandler
        sReturn = "OK"
        mydebug.message("a", "seldap.delonepropertythread.returning " & sReturn)
        bTryNextServer = False
        Exit Sub
' Errors outside the Resume Next block are only logged, and execution continues at the next
' statement, so sReturn can keep a value left by an earlier call.
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "seldap.delonepropertythread.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Stores sMyDN in the shared DistinguishedName field that the worker reads, hands
    ''' delldapuserthread to server_loop, and returns whatever sReturn the worker left behind.
    ''' </summary>
    Public Function delldapuser(ByVal sMyDN As String) As String
        On Error GoTo ErrorHandler
        DistinguishedName = sMyDN
        server_loop(AddressOf delldapuserthread)
        delldapuser = sReturn
        Exit Function

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "seldap.delldapuser.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    Private Sub delldapuserthread()
        On Error GoTo ErrorHandler
        Dim Auth As AuthenticationTypes = getauthenticationtype()
        Dim objADObject As DirectoryEntry
        Dim sBase As String
        Dim sADObject As String
        Dim sErr As String
        Dim lErr As Integer
        mydebug.message("a", "seldap.delldapuserthread.Auth Type=" & Auth.ToString())
        If sLdapBase <> "" Then sBase = "/" & sLdapBase
        ' An empty DN is refused before any path is built, so no bind is attempted.
        If DistinguishedName = "" Then
            sReturn = "ERR, No DN is set, don't know what to delete"
            Exit Sub
        End If

        ' Remembers which server this attempt used, so the outcome below can be dropped if the
        ' shared active server changes meanwhile.
        Dim sMyServer As String = sLdapActiveServer
        mydebug.message("a", "seldap.delldapuserthread.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " with Admin User " & sLdapAdminUser & " and password ", "********")
        sADObject = "LDAP://" & sLdapActiveServer & "/" & DistinguishedName
        objADObject = New DirectoryEntry(sADObject, sLdapAdminUser, sLdapAdminPassword, Auth)

        On Error Resume Next
        ' DeleteTree removes the entry together with any child entries beneath it.
        objADObject.DeleteTree()
        objADObject.CommitChanges()
        sErr = Err.Description
        lErr = Err.Number
        ' If sLdapActiveServer no longer matches, the sub exits and leaves sReturn and
        ' bTryNextServer untouched, so a late result from the old server does not overwrite the
        ' state for the current one.
        If sMyServer <> sLdapActiveServer Then Exit Sub
        If lErr Then
            If lErr = -2147016646 Or lErr = -2147016689 Then
                mydebug.message("a", "seldap.delldapuserthread.LDAP Server failed to respond")
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                bTryNextServer = True
                Exit Sub
            Else
                mydebug.message("a", "seldap.delldapuserthread.LDAP Error " & sErr & " " & lErr)
                sReturn = "ERR, Failed To Delete LDAP Property, " & sErr
                log.Add(AuditLog.MessageType.Fatal, sUserID, "Error deleting property from ldap " & sErr, AuditLog.AlertType.None)
                bTryNextServer = False
                Exit Sub
            End If
        End If
        On Error GoTo ErrorHandler
        sReturn = "OK"
        mydebug.message("a", "seldap.delldapuserthread.returning " & sReturn)
        bTryNextServer = False
        Exit Sub
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "seldap.delldapuserthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next
        End If
    End Sub


    ''' <summary>
    ''' Returns the mobile number as text, or the "ERR," string from a failed read, and also stores
    ''' the number in sMobile. bHiddenMobile selects the attribute to read, and only a number found
    ''' in the older hidden attribute sets bUpdate and triggers the rewrite below.
    ''' </summary>
    Public Function getmobilenumber() As String
        On Error GoTo ErrorHandler
        Dim bUpdate As Boolean
        Dim sValue As String
        Dim sEnc As String
        Dim lMobile As Long

        bUpdate = False
        If bHiddenMobile Then
            ' The encrypted MN
            getonepropertymulti(DistinguishedName, sLdapAttribute2, 2, False)
            ' getonepropertymulti leaves its result in the shared LDAPValue field rather than
            ' returning it.
            sEnc = LDAPValue
            mydebug.message("a", "seldap.getmobilenumber.Encrypted Mobile Number From " & sLdapAttribute2 & "=" & sEnc)
            If sEnc = "" Then
                ' No encrypted MN
                If AppEnvironment.sLdapHiddenMBAttribute <> "" Then
                    ' Try older LDAP field that stores 10 char MNs in ASCII7
                    sEnc = getoneproperty(DistinguishedName, AppEnvironment.sLdapHiddenMBAttribute)
                    If Left(sEnc, 4) = "ERR," Then
                        mydebug.message("a", "seldap.getmobilenumber.Error returned " & sEnc)
                        getmobilenumber = sEnc
                        Exit Function
                    End If
                    If sEnc <> "" Then
                        ' Decrypt 10 digit MN
                        sEnc = _cipher.DecryptASCII7(sEnc, sKey)
                        bUpdate = True
                        mydebug.message("a", "seldap.getmobilenumber.Mobile Number From " & AppEnvironment.sLdapHiddenMBAttribute & "=" & sEnc)
                    End If
                End If
            Else
                ' Decrypt 64 bit number
                Dim b() As Byte = _cipher.DecryptASCII7BinOut(sEnc, sKey)
                ' BitConverter.ToInt64 reads eight bytes from offset 0, so missing or shorter
                ' output is reported as a decrypt failure instead of raising an error.
                If b Is Nothing OrElse b.Length < 8 Then
                    getmobilenumber = "ERR,Mobile number could not be decrypted"
                    Exit Function
                End If
                lMobile = BitConverter.ToInt64(b, 0)
                ' With Option Strict Off, the Long converts implicitly to its decimal text, so
                ' 412345678 becomes "412345678" and no leading zeros are kept.
                sEnc = lMobile
                mydebug.message("a", "seldap.getmobilenumber.Decrypted Mobile Number From " & sLdapAttribute2 & "=" & sEnc)
            End If
        Else
            ' Non enrypted MN
            sEnc = getoneproperty(DistinguishedName, sLdapMobileAttribute)
            If Left(sEnc, 4) = "ERR," Then
                mydebug.message("a", "seldap.getmobilenumber.Error returned " & sEnc)
                getmobilenumber = sEnc
                Exit Function
            End If
            mydebug.message("a", "seldap.getmobilenumber.LDAP non-hidden mobile=" & sEnc)
        End If
        sMobile = sEnc
        If bUpdate Then
            ' Update LDAP to 64 bit encrypted MN and blank the old MN fields
            sMobile = sEnc
            log.Add(AuditLog.MessageType.Information, sUserID, "Encrypted Mobile Number Automatically Upgraded To " & sMobile, AuditLog.AlertType.None)
            ' The text converts implicitly back to a Long, and GetBytes yields the same eight-byte
            ' layout that ToInt64 reads above. For example, "0412345678" is stored as 412345678.
            lMobile = sMobile
            Dim b() As Byte = BitConverter.GetBytes(lMobile)
            sValue = _cipher.EncryptASCII7BinIn(b, sKey)
            ' Keeps only the text before the first CRLF. If there is none, InStr returns 0, Left
            ' with length -1 raises an error, and ErrorHandler resumes with sValue left whole.
            sValue = Left(sValue, InStr(sValue, vbCrLf) - 1)
            sReturn = setonepropertymulti(DistinguishedName, sLdapAttribute2, 2, sValue, False)
            ' The old plain and hidden fields are blanked only after the new value is written
            ' without an "ERR," result. Their delete results overwrite sReturn but do not change
            ' what is returned.
            If Left(sReturn, 4) <> "ERR," Then
                sReturn = deloneproperty(DistinguishedName, sLdapMobileAttribute)
                sReturn = deloneproperty(DistinguishedName, AppEnvironment.sLdapHiddenMBAttribute)
            End If

        End If

        getmobilenumber = sMobile
        Exit Function
' Errors are only logged, and execution resumes after the failing statement, so a failed step
' still runs on toward the final assignment from sMobile.
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", "seldap.getmobilenumber.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

End Class
