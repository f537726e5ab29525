' Adds, deletes and looks up directory user accounts for the admin class, working through the
' seldap object and reporting results as strings that are "OK", a distinguished name, or text
' beginning "ERR,". Each public function runs Init on first use and points seldap and envm at the
' requested domain. It then fills seldap's fields before calling its methods, which answer through
' a result string and through seldap.sDN. The private helpers back up or clear token data,
' re-enable disabled or locked Active Directory accounts, and give back license counts while
' removing empty token attributes. Every routine logs errors; the private helpers and GetDn resume
' at the next statement, while adduser and deluser return the error text.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class admin


#Region " Private"
    ''' <summary>
    ''' In temporary-password mode, this saves the current passcode into the secondary LDAP
    ''' attribute before it is replaced, or clears the saved copy when bTmpNotLost is False. Outside
    ''' that mode it does nothing.
    ''' </summary>
    Private Sub tmpbackup()
        On Error GoTo label1
        Dim sSED, sSEE As String

        If Mode = eMode.TemporaryPassword Then
            If bTmpNotLost = True Then
                ' A passcode beginning with "T" is treated as already temporary, so it is not
                ' saved over the earlier copy, and the flag is cleared.
                If VB.Left(sPasscode, 1) = "T" Then
                    mydebug.message("a", "tmpbackup.existing token is already a tmp code, ignoring backup", "")
                    bTmpNotLost = False
                    Exit Sub
                End If

                mydebug.message("a", "tmpbackup.backing up old token data", "")
                ' The passcode is split at a fixed point: a 20-character value gives a
                ' 12-character sSED and an 8-character sSEE, and a value of 12 characters or fewer
                ' leaves sSEE empty.
                sSED = VB.Left(sPasscode, 12)
                sSEE = VB.Mid(sPasscode, 13)
                mydebug.message("a", "tmpbackup.Data for sSED=" + sSED, "")
                mydebug.message("a", "tmpbackup.Data for sSEE=" + sSEE, "")
                ' Both halves go to value positions 13 and 14 of the secondary attribute in one
                ' call; the branch below writes empty strings to the same positions with both
                ' flags False.
                seldap.settwopropertymulti(DistinguishedName, seldap.sLdapAttribute2, 13, sSED, True, 14, sSEE, True)
            Else
                mydebug.message("a", "tmpbackup.deleting any old token data", "")
                seldap.settwopropertymulti(DistinguishedName, seldap.sLdapAttribute2, 13, "", False, 14, "", False)
            End If
        End If

        Exit Sub

' Resume Next turns any failed LDAP call into a logged warning; the sub carries on with the
' following statement and the caller is not told.
label1:
        If Err.Number Then
            mydebug.message("a", "tmpbackup.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' When PINs are checked against Windows, this clears the disabled and locked-out bits of an
    ''' Active Directory account, unless the environment setting turns this off.
    ''' </summary>
    Private Sub enableuserinldap()
        'if you are using MS remotely via ldap but authenticating using windows, then if the account is disabled/locked/expired 
        'it means the server can not authenticate the user as MS simply denies the call, so we need to put it right here, see defect 53729
        On Error GoTo label1
        Dim i As Integer


        If envm.bDoNotAutoEnableADAccounts = True Then Exit Sub

        If seldap.sLdapType = "AD" And envm.sPinSource = "WINDOWS" Then

            ' userAccountControl is a bit field: 2 marks the account disabled and 16 marks it
            ' locked out.
            i = seldap.getoneproperty(DistinguishedName, "userAccountControl")

            If Convert.ToBoolean(i And 2) = True Then
                mydebug.message("a", "enableuserinldap.Microsoft account is disabled, re-enabling", "")
                ' Xor only runs when the bit is set, so it clears that bit, e.g. 514 becomes 512.
                ' i keeps the new value so the lockout write below does not restore the disabled
                ' bit.
                i = i Xor 2
                seldap.setoneproperty(DistinguishedName, "userAccountControl", i)
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " + sUserID + " Windows Account Has Been Enabled", AuditLog.AlertType.None)
            End If

            If Convert.ToBoolean(i And 16) = True Then
                mydebug.message("a", "enableuserinldap.Microsoft account is locked out, unlocking", "")
                ' This write starts from the updated i, so a value of 530, with both bits set, is
                ' stored as 528 and then 512; i itself is not changed here.
                seldap.setoneproperty(DistinguishedName, "userAccountControl", i Xor 16)
                log.Add(AuditLog.MessageType.Information, sAdministrator, "User " + sUserID + " Windows Account Has Been Unlocked", AuditLog.AlertType.None)
            End If
        End If

        Exit Sub

label1:
        If Err.Number Then
            mydebug.message("a", "enableuserinldap.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Undoes license and token changes: it gives back any license counts this object added, and it
    ''' removes token data when the primary token is empty.
    ''' </summary>
    Private Sub cleanlicense()
        On Error GoTo label1
        Dim sTokenPasscode As String 

        ' Each flag marks one license pool, and its counter is called with -1 only when that flag
        ' is True.
        If bLicAdded = True Then noniceusercount(-1)
        If bLicAddedice = True Then iceusercount(-1)

        sTokenPasscode = ""

        ' When both settings name the same attribute, the token is one of several values, so only
        ' position 7 is read; otherwise the whole primary attribute is the token.
        If seldap.sLdapAttribute2 = seldap.sLdapAttribute Then
            seldap.getonepropertymulti(DistinguishedName, seldap.sLdapAttribute, 7, False)
            sTokenPasscode = seldap.LDAPValue
        Else
            sTokenPasscode = seldap.getoneproperty(DistinguishedName, seldap.sLdapAttribute)
        End If

        mydebug.message("a", "cleanlicense.primary ldap data=" + sTokenPasscode, "")

        ' Token data is removed only when no primary passcode remains; with a shared attribute,
        ' the whole attribute is deleted.
        If sTokenPasscode = "" Then
            If seldap.sLdapAttribute2 <> seldap.sLdapAttribute Then
                seldap.deloneproperty(DistinguishedName, seldap.sLdapAttribute2)
            Else
                seldap.deloneproperty(DistinguishedName, seldap.sLdapAttribute)
            End If
        End If

        Exit Sub

label1:
        If Err.Number Then
            mydebug.message("a", "cleanlicense.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub
#End Region

#Region " Public"

    ''' <summary>
    ''' Creates the directory account for sUserID and resolves its distinguished name. When a mobile
    ''' number or email is set, it continues into edituser. Returns "OK", an informational "OK, ..."
    ''' message, or text starting "ERR,".
    ''' </summary>
    Public Function adduser() As String

        On Error GoTo label1
        Dim s As String

        mydebug.message("a", "################## adduser Called #####################", "")
        ' Init runs once per object, and any result other than "OK" is passed straight back as
        ' this function's result.
        If bInitOK = False Then
            mydebug.message("a", "adduser.init has not run yet, calling it", "")
            s = Init()
            If s <> "OK" Then adduser = s : Exit Function
        End If

        adduser = "OK"
        mydebug.message("a", "adduser.sUserID=" + sUserID, "")
        mydebug.message("a", "adduser.sFirstName=" + sFirstName, "")
        mydebug.message("a", "adduser.sLastName=" + sLastName, "")
        mydebug.message("a", "adduser.sMobile=" + sMobile, "")
        mydebug.message("a", "adduser.sEmail=" + sEmail, "")

        ' seldap and envm are pointed at the requested domain before any LDAP call; domain "1"
        ' uses the existing connection, while other numbers open a remote one first.
        If sDomainNumber <> "" Or sDomainNumber <> "1" Then
            seldap.sDomainNumber = sDomainNumber

            If sDomainNumber <> "1" Then
                'create a dynamic ldap connection to a remote domain
                If seldap.remoteldap(sDomainNumber) = False Then adduser = "ERR,Multi Domain Setup Error, Check Log File For Details" : Exit Function
            End If

            envm.SwitchDomain(sDomainNumber)
        End If

        seldap.sInstallDir = sInstallDir
        seldap.sUserID = sUserID
        seldap.sFirstName = sFirstName
        seldap.sLastName = sLastName
        ' Errors are recognised only by the "ERR," prefix; any other returned text counts as
        ' success.
        s = seldap.addldapuser()

        If VB.Left(s, 4) = "ERR," Then
            mydebug.message("a", "adduser.Error returned " + s, "")
            adduser = s
            Exit Function
        End If

        seldap.sUserID = sUserID
        ' The new account is read back so that seldap.sDN holds its distinguished name, which is
        ' then copied into DistinguishedName for edituser and later calls.
        s = seldap.getldapuser()

        If VB.Left(s, 4) = "ERR," Then
            mydebug.message("a", "adduser.Failed to check dn, Error returned " + s, "")
            adduser = s
            Exit Function
        End If

        DistinguishedName = ""
        DistinguishedName = seldap.sDN
        mydebug.message("a", "adduser.DN=" + DistinguishedName, "")

        If sMobile <> "" Or sEmail <> "" Then
            ' From here, the result is whatever edituser returns, so a failure there is reported
            ' even though the LDAP account already exists.
            Return edituser()
        Else
            adduser = "OK, LDAP user account created, could not create authentication information as no mobile number or email address set"
        End If

        Exit Function

' Unlike the private helpers, an error here ends the function and returns "ERR," plus the error
' description.
label1:
        If Err.Number Then
            mydebug.message("a", "adduser.---------- WARNING ERROR " + Err.Description, "")
            adduser = "ERR," + Err.Description
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Deletes the directory account for sUserID in the selected domain and returns "OK" or text
    ''' starting "ERR,".
    ''' </summary>
    Public Function deluser() As String

        On Error GoTo label1
        Dim s As String

        mydebug.message("a", "################## deluser Called #####################", "")
        If bInitOK = False Then
            mydebug.message("a", "deluser.init has not run yet, calling it", "")
            s = Init()
            If s <> "OK" Then deluser = s : Exit Function
        End If

        deluser = "OK"
        mydebug.message("a", "deluser.sUserID=" + sUserID, "")

        If sDomainNumber <> "" Or sDomainNumber <> "1" Then
            seldap.sDomainNumber = sDomainNumber

            If sDomainNumber <> "1" Then
                'create a dynamic ldap connection to a remote domain
                If seldap.remoteldap(sDomainNumber) = False Then deluser = "ERR,Multi Domain Setup Error, Check Log File For Details" : Exit Function
            End If

            envm.SwitchDomain(sDomainNumber)
        End If

        ' This check runs after the domain switch, so an empty user ID still opens any remote
        ' connection before the function fails.
        If sUserID = "" Then
            mydebug.message("a", "deluser.userID is not set, don't know which user to delete", "")
            deluser = "ERR, userID is not set, don't know which user to delete" : Exit Function
        End If

        seldap.sUserID = sUserID
        s = seldap.getldapuser()

        If VB.Left(s, 4) = "ERR," Then
            mydebug.message("a", "deluser.Error returned " + s, "")
            deluser = s
            Exit Function
        End If

        DistinguishedName = ""
        DistinguishedName = seldap.sDN
        mydebug.message("a", "deluser.DN=" + DistinguishedName, "")

        ' The comparison ignores case, so the LDAP admin account is refused even when its DN
        ' differs only in capitals.
        If DistinguishedName.ToLower = seldap.sLdapAdminUser.ToLower Then
            mydebug.message("a", "You cannot delete the administrator account", "")
            deluser = "ERR, You cannot delete the administrator account" : Exit Function
        End If

        If DistinguishedName = "" Then
            mydebug.message("a", "Unknown user, nothing to delete", "")
            deluser = "ERR, Unknown user, nothing to delete" : Exit Function
        End If

        ' Only an "ERR," result replaces the "OK" set earlier; any other text from delldapuser is
        ' discarded.
        s = seldap.delldapuser(DistinguishedName)

        If VB.Left(s, 4) = "ERR," Then
            mydebug.message("a", "deluser.Error returned " + s, "")
            deluser = s
        End If

        Exit Function

label1:
        If Err.Number Then
            mydebug.message("a", "deluser.---------- WARNING ERROR " + Err.Description, "")
            deluser = "ERR," + Err.Description
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Returns the distinguished name for the given user ID, or text starting "ERR,". The parameter
    ''' hides the class field of the same name, so that field is neither read nor changed here.
    ''' </summary>
    Public Function GetDn(ByVal sUserID As String) As String

        On Error GoTo label1
        Dim s As String

        If bInitOK = False Then
            mydebug.message("a", "getdn.init has not run yet, calling it", "")
            s = Init()
            If s <> "OK" Then GetDn = s : Exit Function
        End If

        mydebug.message("a", "################## getdn Called #####################", "")
        mydebug.message("a", "getdn.UserID=" + sUserID, "")

        If sDomainNumber <> "" Or sDomainNumber <> "1" Then
            seldap.sDomainNumber = sDomainNumber

            If sDomainNumber <> "1" Then
                'create a dynamic ldap connection to a remote domain
                If seldap.remoteldap(sDomainNumber) = False Then GetDn = "ERR,Multi Domain Setup Error, Check Log File For Details" : Exit Function
            End If

            envm.SwitchDomain(sDomainNumber)
        End If

        ' sDN is cleared first so that a DN left from an earlier lookup cannot be returned when
        ' getdn finds nothing.
        seldap.sDN = ""
        seldap.sUserID = sUserID
        s = seldap.getdn()

        If VB.Left(s, 4) = "ERR," Then
            mydebug.message("a", "getdn.Failed to get dn, Error returned " + s, "")
            GetDn = s
            Exit Function
        End If

        ' getdn can return without error yet find no user, so an empty sDN is turned into "ERR,
        ' Unknown User".
        If seldap.sDN = "" Then
            mydebug.message("a", "getdn.cant find this user", "")
            GetDn = "ERR, Unknown User"
            Exit Function
        End If

        mydebug.message("a", "getdn.sDN=" + seldap.sDN, "")
        GetDn = seldap.sDN

        Exit Function

' This handler resumes at the next statement instead of returning an error, so after a failure the
' result is whatever later statements assign, or stays unassigned if none does.
label1:
        If Err.Number Then
            mydebug.message("a", "getdn.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Function


#End Region

End Class
