Imports System.Globalization

Partial Module Main

    ''' <summary>
    ''' Reads the edit-user form from nvQuery into the shared admin object and module fields, then
    ''' checks that the caller may manage the target DN. It applies the behaviour of the pressed
    ''' button (btnSource) and calls admin.edituser only when every check left bProceed True. It
    ''' ends by showing the edit screen again when the message contains "error", and otherwise
    ''' redirects to the user page. When bCallAdminEdit is False, the form values are still applied
    ''' to admin, but edituser is not called.
    ''' </summary>
    Private Sub goEDITUSER(bCallAdminEdit As Boolean)
        'Edits the user selected and processes given info from the web interface
        On Error GoTo Err
        Dim sTmp As String
        Dim sMsg As String
        Dim bUnMan As Boolean
        Dim bDeleteUser As Boolean
        Dim bProceed As Boolean
        Dim sToken As String
        Dim iNumDays As Short
        Dim bTempUser As Boolean
        Dim sMenuSource As String
        ' bCheckingAccess is True only while the access checks run, so the Err handler can answer
        ' "Access Denied" instead of the general update error.
        Dim bCheckingAccess As Boolean = False

        mydebug.message("a", "goEDITUSER.Called", "")

        ' Only full and helpdesk admins get past this point. Anyone else gets an error page, and
        ' admin is left untouched.
        If bFullAdmin = True Or bHelpDeskAdmin = True Then
            mydebug.message("a", "goEDITUSER.user menu is allowed", "")
        Else
            mydebug.message("a", "goEDITUSER.user menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        ' These per-request flags are cleared first, so a checkbox missing from the query reads as
        ' False and does not inherit a value from earlier use of admin.
        sMsg = ""
        bDeleteUser = False
        bProceed = True
        sToken = ""
        bTempUser = False
        admin.bHelpdesk_Enrol = False
        admin.bHiddenMobile = False
        admin.bTmpNotLost = False
        bUnMan = False
        admin.bUnManage = False
        ' "Unmanage" also sets both temp dates to now. "DeleteUser" only raises a flag, and the
        ' deletion happens after the access checks. "Enabled" and "ICE" map to their states, and
        ' any other text disables the user. With no field, admin.Enabled keeps its prior value.
        If IsNullOrBlank(nvQuery, "Enabled") = False Then
            sTmp = seURLDecode(nvQuery.Item("Enabled"))
            If sTmp = "Unmanage" Then
                bUnMan = True
                admin.bUnManage = True
                admin.dTempUserStartDate = Now()
                admin.dTempUserEndDate = Now()
                mydebug.message("a", "goEDITUSER.admin.bUnmanged=" & admin.bUnManage, "")
            Else
                If sTmp = "DeleteUser" Then
                    bDeleteUser = True
                Else
                    If sTmp = "Enabled" Then
                        admin.Enabled = lorvilin.admin.eEnabled.eEnabled
                    Else
                        If sTmp = "ICE" Then
                            admin.Enabled = lorvilin.admin.eEnabled.ICE
                        Else
                            admin.Enabled = lorvilin.admin.eEnabled.eDisabled
                        End If
                    End If
                End If
            End If
        End If
        ' Only the exact text "EXPIRE" makes a temp user. Any other value leaves bTempUser False.
        If IsNullOrBlank(nvQuery, "Expire") = False Then
            sTmp = seURLDecode(nvQuery.Item("Expire"))
            If sTmp = "DONTEXPIRE" Then
                bTempUser = False
            Else
                If sTmp = "EXPIRE" Then
                    bTempUser = True
                End If
            End If
        End If
        sMenuSource = ""
        If IsNullOrBlank(nvQuery, "btnSource") = False Then
            sMenuSource = nvQuery("btnSource")
        End If
        If IsNullOrBlank(nvQuery, "ExpireDays") = False Then
            admin.iTempUserDays = seURLDecode(nvQuery.Item("ExpireDays"))
        End If

        ' The eight date parts stay as text here. They become dates only further down, after the
        ' access checks, and only for a temp user who is not unmanaged.
        Dim sTempUserStartMonth As String = ""
        If IsNullOrBlank(nvQuery, "TempUserStartMonth") = False Then
            sTempUserStartMonth = seURLDecode(nvQuery.Item("TempUserStartMonth"))
        End If
        Dim sTempUserStartDay As String = ""
        If IsNullOrBlank(nvQuery, "TempUserStartDay") = False Then
            sTempUserStartDay = seURLDecode(nvQuery.Item("TempUserStartDay"))
        End If
        Dim sTempUserStartYear As String = ""
        If IsNullOrBlank(nvQuery, "TempUserStartYear") = False Then
            sTempUserStartYear = seURLDecode(nvQuery.Item("TempUserStartYear"))
        End If
        Dim sTempUserStartHour As String = ""
        If IsNullOrBlank(nvQuery, "TempUserStartHour") = False Then
            sTempUserStartHour = seURLDecode(nvQuery.Item("TempUserStartHour"))
        End If

        Dim sTempUserEndMonth As String = ""
        If IsNullOrBlank(nvQuery, "TempUserEndMonth") = False Then
            sTempUserEndMonth = seURLDecode(nvQuery.Item("TempUserEndMonth"))
        End If
        Dim sTempUserEndDay As String = ""
        If IsNullOrBlank(nvQuery, "TempUserEndDay") = False Then
            sTempUserEndDay = seURLDecode(nvQuery.Item("TempUserEndDay"))
        End If
        Dim sTempUserEndYear As String = ""
        If IsNullOrBlank(nvQuery, "TempUserEndYear") = False Then
            sTempUserEndYear = seURLDecode(nvQuery.Item("TempUserEndYear"))
        End If
        Dim sTempUserEndHour As String = ""
        If IsNullOrBlank(nvQuery, "TempUserEndHour") = False Then
            sTempUserEndHour = seURLDecode(nvQuery.Item("TempUserEndHour"))
        End If

        ' Any Admin text other than the four known values gives NonAdmin. The level may still be
        ' forced to HelpDesk further down for a helpdesk admin.
        If IsNullOrBlank(nvQuery, "Admin") = False Then
            sTmp = seURLDecode(nvQuery.Item("Admin"))
            If sTmp = "Full" Then
                admin.Admin = lorvilin.admin.eAdmin.AllAdmin
            Else
                If sTmp = "Config" Then
                    admin.Admin = lorvilin.admin.eAdmin.ConfigAdmin
                Else
                    If sTmp = "HelpDesk" Then
                        admin.Admin = lorvilin.admin.eAdmin.HelpDesk
                    Else
                        If sTmp = "Log" Then
                            admin.Admin = lorvilin.admin.eAdmin.Logging
                        Else
                            admin.Admin = lorvilin.admin.eAdmin.NonAdmin
                        End If
                    End If
                End If
            End If
        End If

        ' Checkbox-style fields count as ticked when present with any nonblank value. Their text
        ' is never examined.
        If IsNullOrBlank(nvQuery, "Offline") = False Then
            bOffline = True
            admin.bOffline = True
        End If
        If IsNullOrBlank(nvQuery, "helpdesk") = False Then
            admin.bHelpdesk_Enrol = True
        End If

        If IsNullOrBlank(nvQuery, "Pin") = False Then
            sPin = seURLDecode(nvQuery.Item("Pin"))
            admin.sPin = sPin
        End If

        If IsNullOrBlank(nvQuery, "mbhidden") = False Then
            admin.bHiddenMobile = True
        End If

        ' An absent Mobile field leaves admin.sMobile as it was. A present but blank one stores
        ' "DELETE". The text "User Enrol" also sets admin.bMobile_Enrol.
        If Not (nvQuery("Mobile")) Is Nothing Then
            If Not String.IsNullOrWhiteSpace(nvQuery("Mobile")) Then
                sMobile = seURLDecode(nvQuery.Item("Mobile"))
                If sMobile = "User Enrol" Then
                    admin.bMobile_Enrol = True
                    admin.sMobile = ""
                Else
                    admin.sMobile = sMobile
                End If
                admin.sMobile = sMobile
            Else
                admin.sMobile = "DELETE"
            End If
        End If

        If sMenuSource = "failedreset" Then
            bFailedReset = True
            admin.bFailedReset = True
        End If

        If IsNullOrBlank(nvQuery, "simplesms") = False Then
            admin.bSimpleSMS = True
        End If

        Dim bYubiKey As Boolean = False
        Dim bYubiKeyOnly As Boolean = False
        ' yubikeyonly counts only when yubikey is also present. It forces YUBIKEY mode and keeps
        ' the MODE field from being read below.
        If IsNullOrBlank(nvQuery, "yubikey") = False Then
            bYubiKey = True
            If IsNullOrBlank(nvQuery, "yubikeyonly") = False Then
                bYubiKeyOnly = True
                admin.Mode = lorvilin.admin.eMode.YUBIKEY
            End If
            If IsNullOrBlank(nvQuery, "yubikeyNewSerial") = False Then
                admin.sYubikeyEnrol = seURLDecode(nvQuery.Item("yubikeyNewSerial"))
            End If
        End If

        If bYubiKeyOnly = False Then
            ' The mode starts as ONETIME whenever MODE is present, so unknown text ends up as
            ' ONETIME. "NONE" maps to YUBIKEY, which the check further down rejects unless the
            ' yubikey box was ticked.
            If IsNullOrBlank(nvQuery, "MODE") = False Then
                sMode = seURLDecode(nvQuery.Item("MODE"))
                admin.Mode = lorvilin.admin.eMode.ONETIME
                If sMode = "ONETIME" Then
                    admin.Mode = lorvilin.admin.eMode.ONETIME
                End If
                If sMode = "SOFTTOKEN" Then
                    admin.Mode = lorvilin.admin.eMode.SOFTTOKEN
                End If
                If sMode = "VOICECALL" Then
                    admin.Mode = lorvilin.admin.eMode.VOICECALL
                End If
                If sMode = "DAYCODE" Then
                    admin.Mode = lorvilin.admin.eMode.DAYCODE
                End If
                If sMode = "TMPPW" Then
                    admin.Mode = lorvilin.admin.eMode.TMPPW
                End If
                If sMode = "STATICPW" Then
                    admin.Mode = lorvilin.admin.eMode.STATICPW
                End If
                If sMode = "NONE" Then
                    admin.Mode = lorvilin.admin.eMode.YUBIKEY
                End If
            End If
        End If

        ' realtime and threecodes only take effect later, and only when the mode is ONETIME.
        Dim bThreeCodes As Boolean = False
        Dim bRealTime As Boolean = False
        If IsNullOrBlank(nvQuery, "realtime") = False Then
            bRealTime = True
        End If

        If IsNullOrBlank(nvQuery, "threecodes") = False Then
            bThreeCodes = True
        End If

        If IsNullOrBlank(nvQuery, "Password") = False Then
            sPassword = nvQuery.Item("Password")
            admin.sPassword = sPassword
        End If
        If IsNullOrBlank(nvQuery, "CN") = False Then
            Dn = seURLDecode(nvQuery.Item("CN"))
            mydebug.message("a", "goEDITUSER.sDN=" & Dn, "")
        End If
        If IsNullOrBlank(nvQuery, "TmpPassword") = False Then
            sTmpPassword = nvQuery.Item("TmpPassword")
            admin.sTmpPassword = sTmpPassword
        End If
        ' Unlike most fields, TmpDays counts when present but blank, and then stores 0.
        If (nvQuery("TmpDays")) Is Nothing = False Then
            sTmp = nvQuery.Item("TmpDays")
            If String.IsNullOrWhiteSpace(sTmp) Then
                iTmpDays = 0
            Else
                iTmpDays = sTmp
            End If
            admin.iTmpDays = iTmpDays
        End If
        If IsNullOrBlank(nvQuery, "NumDays") = False Then
            iNumDays = nvQuery.Item("NumDays")
            admin.iNumDays = iNumDays
        End If
        If IsNullOrBlank(nvQuery, "notlost") = False Then
            admin.bTmpNotLost = True
        End If
        ' Only the text "on" sets weekend; any other nonblank value clears it.
        If IsNullOrBlank(nvQuery, "weekend") = False Then
            sTmp = nvQuery.Item("weekend")
            If sTmp = "on" Then
                admin.bWeekend = True
            Else
                admin.bWeekend = False
            End If
        End If

        ' Any METHOD other than "MOBILE" selects email delivery.
        If IsNullOrBlank(nvQuery, "METHOD") = False Then
            sTmp = seURLDecode(nvQuery.Item("METHOD"))
            If sTmp = "MOBILE" Then
                admin.SendMode = lorvilin.admin.eSendMode.MobileNumber
            Else
                admin.SendMode = lorvilin.admin.eSendMode.Email
            End If
        End If

        If IsNullOrBlank(nvQuery, "Email") = False Then
            admin.sEmail = nvQuery.Item("Email")
        End If

        If IsNullOrBlank(nvQuery, "DOMAIN") = False Then
            admin.sDomainNumber = nvQuery.Item("DOMAIN")
        End If

        If IsNullOrBlank(nvQuery, "ReSyncToken") = False Then
            admin.bResyncToken = True
        End If

        If IsNullOrBlank(nvQuery, "resync1") = False Then
            admin.sResyncCode1 = nvQuery.Item("resync1")
        End If

        If IsNullOrBlank(nvQuery, "resync2") = False Then
            admin.sResyncCode2 = nvQuery.Item("resync2")
        End If

        'need to switch ldap servers here if multi domain and needed
        seldap.remoteldap(admin.sDomainNumber)
        ' GetSafeDN runs after remoteldap for the submitted domain number. A result beginning
        ' "ERR" is treated as a DN outside the caller's domain, and the request stops.
        Dn = seldap.GetSafeDN(Dn)
        If Dn.StartsWith("ERR") Then
            Senderror("Access Denied, this user is not a member of your domain", False)
            Exit Sub
        End If
        admin.sDN = Dn

        ' A refresh skips every check and the save. sMsg stays empty, so control reaches the
        ' redirect with nothing written.
        If sMenuSource.ToLower = "refresh" Then
        Else
            bCheckingAccess = True
            'need to check if helpdesk admin user is authorised to manage this user here ie they are in the same domain and allowed group etc
            'this is done using the group filter a bit of a hack, as enhanced now
            If AppEnvironment.bAllow_Helpdesk_MultiDomain = False And bHelpDeskAdmin = True Then
                ' With multi-domain helpdesk off, a helpdesk admin may only edit users of their
                ' own domain number. Next the administrator's own LDAP record and group filter are
                ' loaded. When a filter exists, the target DN must be in that group, and only the
                ' exact reply "OK,True" passes.
                If sHelpdeskAdmin_DomainNumber <> admin.sDomainNumber Then
                    Senderror("Access Denied, this user is not a member of your domain", False)
                    Exit Sub
                End If
                'need to switch to the correct ldap server
                mydebug.message("a", "goUSER.Helpdesk user detected, setting domain number to " & sHelpdeskAdmin_DomainNumber, "")
                admin.sDomainNumber = sHelpdeskAdmin_DomainNumber
                seldap.sUserID = sAdministrator
                seldap.getldapuser()
                seldap.getgroup()
                If seldap.sGroupFilter <> "" Then 'allowed group
                    seldap.sDN = Dn
                    Dim sReturn As String
                    sReturn = seldap.checkgroup() 'see if user is in allowed group
                    mydebug.message("a", "goUSER.checkgroup returned " & sReturn, "")
                    If sReturn <> "OK,True" Then
                        Senderror("Access Denied, this user is not a member of your allowed group", False)
                        Exit Sub
                    End If
                End If
            End If

            bCheckingAccess = False

            'see if we actually need to call the LDaP plugin to update LDAP or are we saving a change to params and thus not saving to LDaP
            If bCallAdminEdit = False Then
                ' bProceed False keeps edituser from being called, while the button handling below
                ' still runs.
                bProceed = False
            End If

            mydebug.message("a", "goEDITUSER.setting up for domain " & admin.sDomainNumber, "")
            ' This remoteldap result is checked, unlike the earlier call. A False result stops the
            ' request before admin.sLdapType or the domain switch are taken from it.
            If seldap.remoteldap(admin.sDomainNumber) = False Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Exit Sub
            End If
            admin.sLdapType = seldap.sLdapType
            'add in logic to save configuration for this domain
            envm.SwitchDomain(admin.sDomainNumber)

            ' A temp user cannot be combined with the ICE state. admin.Enabled may come from an
            ' earlier value if the form sent no Enabled field.
            If bTempUser And admin.Enabled = lorvilin.admin.eEnabled.ICE Then
                'in case of emergency users cannot be temp
                Senderror("Temp User Can Not Be Used With In Case of Emergency", False)
                Exit Sub
            End If
            admin.bTempUser = bTempUser

            Dim iStartMonth As Integer = 0

            'now for temp user dates
            If bUnMan = False Then
                If admin.bTempUser = True Then
                    ' Resume Next lets a bad date part record an error and clear bProceed instead
                    ' of jumping to Err. A failed date leaves the matching admin date unchanged.
                    ' The handler is restored after the end date.
                    On Error Resume Next
                    ' The month is a three-letter abbreviation parsed with the invariant culture,
                    ' so "Mar" gives 3. The other parts are text converted to numbers by New
                    ' DateTime, so day "15" and hour "9" give 09:00 on the 15th.
                    iStartMonth = DateTime.ParseExact(sTempUserStartMonth, "MMM", CultureInfo.InvariantCulture).Month
                    Dim dtTempUserStartDate As DateTime = New DateTime(sTempUserStartYear, iStartMonth, sTempUserStartDay, sTempUserStartHour, 0, 0)
                    If Err.Number Then
                        bProceed = False
                        sMsg = "Error, Temp Start Date " & Err.Description
                    Else
                        admin.dTempUserStartDate = dtTempUserStartDate
                    End If
                    On Error Resume Next
                    Dim iEndMonth As Integer = DateTime.ParseExact(sTempUserEndMonth, "MMM", CultureInfo.InvariantCulture).Month
                    Dim dtTempUserEndDate As DateTime = New DateTime(sTempUserEndYear, iEndMonth, sTempUserEndDay, sTempUserEndHour, 0, 0)
                    ' The end date is built the same way as the start date. When both fail, sMsg
                    ' keeps only the end-date message.
                    If Err.Number Then
                        bProceed = False
                        sMsg = "Error, Temp End Date " & Err.Description
                    Else
                        admin.dTempUserEndDate = dtTempUserEndDate
                    End If
                    On Error GoTo Err
                Else
                    admin.dTempUserStartDate = Now()
                    admin.dTempUserEndDate = Now()
                End If
            End If

            ' When helpdesk admins may not manage admins, the target's stored LDAP attribute is
            ' decrypted. A first character of 0, 1 or 2 serves only as a format check; on any
            ' other, the edit is allowed and logged.
            If bHelpDeskAdmin = True Then
                If envm.bHelpDesk_AllowAdminOfAdmins = False Then
                    Dim debugstring2 As String = seldap.getoneproperty(Dn, seldap.sLdapAttribute)
                    If debugstring2 <> "" Then
                        Dim debugstring3 As String = _aesCipher.DecryptASCII7(debugstring2, seldap.sKey)
                        'If debugstring3 doesn't start with 0,1 or 2 then decryption failed so just log this and allow the modification
                        If Left(debugstring3, 1) <> "0" And Left(debugstring3, 1) <> "1" And Left(debugstring3, 1) <> "2" Then
                            mydebug.message("a", "goEDITUSER.Decrypted user data failed to start with 0,1 or 2 ignoring it", "")
                        Else
                            ' Mid from position 2 drops the first character, so the test reads the
                            ' second. For example, decrypted text "21..." passes the format check
                            ' and gives "1...", which blocks the edit.
                            sTmp = Mid(debugstring3, 2)
                            If Left(sTmp, 1) = "0" Or Left(sTmp, 1) = "2" Then
                                mydebug.message("a", "goEDITUSER.user to edit is not an administrator", "")
                            Else
                                mydebug.message("a", "goEDITUSER.user to edit is an administrator this is not allowed", "")
                                Senderror("Access Denied, you can not edit other administrators, only admin with full access can do this", False)
                                Exit Sub
                            End If
                        End If
                    End If
                Else
                    'this is an admin of admin enable mode it is permitted to edit other admin users but we need to know if this user is an admin
                    'if they are and this user is helpdesk we need to block it also stopping of delegation of admin by helpdesk admin
                    mydebug.message("a", "goEDITUSER.looking up userID", "")
                    ' In admin-of-admins mode, the target's stored record is read by user ID. An
                    ' empty record means a new user and changes nothing.
                    seldap.sUserID = seldap.getoneproperty(Dn, seldap.sLdapUserIDAttribute)
                    Dim sUserData As String = seldap.getldapuser()
                    If sUserData = "" Then
                        'this must be a new user
                        mydebug.message("a", "goEDITUSER.no existing user data found, must be a new user", "")
                    Else
                        mydebug.message("a", "goEDITUSER.existing user data found", "")
                        mydebug.message("a", "goEDITUSER.existing admin status=" & sUserData.Substring(1, 1), "")
                        ' When the second character of the stored record is "4" or "5", the level
                        ' is set to HelpDesk, replacing whatever Admin value the form sent.
                        If sUserData.Substring(1, 1) = "4" Or sUserData.Substring(1, 1) = "5" Then
                            admin.Admin = lorvilin.admin.eAdmin.HelpDesk
                        End If
                    End If
                End If
            End If

            ' The group check runs again after the edits above, this time after remoteldap for the
            ' helpdesk admin's own domain. Unlike the first check, it leaves admin.sDomainNumber
            ' unchanged.
            bCheckingAccess = True
            'need to check if helpdesk admin user is authorised to manage this user here ie they are in the same domain and allowed group etc
            'this is done using the group filter a bit of a hack, as enhanced now
            If AppEnvironment.bAllow_Helpdesk_MultiDomain = False And bHelpDeskAdmin = True Then
                'need to switch to the correct ldap server
                mydebug.message("a", "goEDITUSER.Helpdesk user detected, setting domain number to " & sHelpdeskAdmin_DomainNumber, "")
                Dim sDomainNumber As String
                sDomainNumber = sHelpdeskAdmin_DomainNumber
                seldap.remoteldap(sDomainNumber)
                seldap.sUserID = sAdministrator
                seldap.getldapuser()
                seldap.getgroup()
                If seldap.sGroupFilter <> "" Then 'allowed group
                    seldap.sDN = Dn
                    Dim sReturn As String
                    sReturn = seldap.checkgroup() 'see if user is in allowed group
                    mydebug.message("a", "goEDITUSER.checkgroup returned " & sReturn, "")
                    If sReturn <> "OK,True" Then
                        Senderror("Access Denied, this user is not a member of your allowed group", False)
                        Exit Sub
                    End If
                End If
            End If

            bCheckingAccess = False

            ' Deletion runs only after both access checks. The user ID is looked up from the DN,
            ' and the user menu is shown instead of the redirect.
            If bDeleteUser = True Then
                mydebug.message("a", "goEDITUSER.edituser.Delete User selected, deleting user " & Dn, "")
                admin.sUserID = seldap.getoneproperty(Dn, seldap.sLdapUserIDAttribute)
                admin.deluser()
                goUSERMENU()
                Exit Sub
            End If

            ' The group button needs the HelpDesk admin level. On success it opens the group
            ' search, carrying any date error already in sMsg, and saves nothing.
            If sMenuSource.ToLower = "helpdeskgroup" Then
                If admin.Admin <> lorvilin.admin.eAdmin.HelpDesk Then
                    bProceed = False
                    sMsg = "Error, Admin Mode Must Be Set To HelpDesk To Use Groups"
                Else
                    sMessage = sMsg
                    goGROUPSEARCH("")
                    Exit Sub
                End If
            End If

            ' The resend flag is written on both the module and admin on every pass, so a previous
            ' request's value never carries over.
            If sMenuSource.ToLower = "resendpasscode" Then
                mydebug.message("a", "goEDITUSER.Resend button was pressed", "")
                bResend = True
                admin.bResend = True
            Else
                bResend = False
                admin.bResend = False
            End If

            ' The PIN and mobile placeholder buttons only change values shown on the form.
            ' bProceed False keeps them from being saved.
            If sMenuSource.ToLower = "randompin" Then
                bProceed = False
                sToken = admin.randompin()
                admin.sPINStars = ""
            End If

            If sMenuSource.ToLower = "usercreatepin" Then
                bProceed = False
                admin.sPin = "User Create"
            End If

            If sMenuSource.ToLower = "usercreatemobile" Then
                bProceed = False
                admin.sMobile = "User Enrol"
            End If

            ' Ticking both options with ONETIME gives an error, yet the next step still turns the
            ' mode into REALTIME. The THREECODES test then no longer matches, so the form reopens
            ' showing REALTIME.
            If bRealTime = True And bThreeCodes = True And admin.Mode = lorvilin.admin.eMode.ONETIME Then
                bProceed = False
                sMsg = "Error, you can only select Three Codes or Use Real Time not both"
            End If
            If bRealTime = True And admin.Mode = lorvilin.admin.eMode.ONETIME Then
                admin.Mode = lorvilin.admin.eMode.REALTIME
            End If
            If bThreeCodes = True And admin.Mode = lorvilin.admin.eMode.ONETIME Then
                admin.Mode = lorvilin.admin.eMode.THREECODES
            End If

            mydebug.message("a", "goEDITUSER.admin mode=" & admin.Mode.ToString, "")

            If sMenuSource.ToLower <> "refresh" Then
                ' When yubikey is unticked, the enrol serial is reset to the "Nothing Saved"
                ' placeholder.
                If bYubiKey = False Then
                    admin.sYubikeyEnrol = "Nothing Saved"
                End If
            End If

            ' YUBIKEY mode, whether from yubikeyonly or MODE "NONE", is valid only with the
            ' yubikey box ticked.
            If admin.Mode = lorvilin.admin.eMode.YUBIKEY Then
                If bYubiKey = False Then
                    bProceed = False
                    sMsg = "Error: You must check YubiKey if no other token type is selected"
                End If
            End If

            ' edituser is called only when no earlier step cleared bProceed. A reply starting "OK"
            ' means success, and any other reply is kept in sMsg as the message.
            If bProceed = True Then
                sMsg = admin.edituser()
                mydebug.message("a", "goEDITUSER.edituser returned " & sMsg, "")
                If Left(sMsg, 2) <> "OK" Then
                    bProceed = False
                    sToken = sPin
                End If
            End If

            mydebug.message("a", "goEDITUSER.admin mode=" & admin.Mode.ToString, "")

            'if we have successfully updated then clear us down from the encrypted data in LDaP to force a re-search
            If admin.bAdminDataUpdate = True Then
                AppEnvironment.sAdminDataEnc = ""
            End If
        End If

        ' A message containing "error" in any case, including the date and mode errors above,
        ' reopens the edit screen with the current admin values. Any other message, even a failed
        ' edituser reply without that word, leads to the redirect.
        sMessage = sMsg
        'lets see if we have an error here and if so go back to edit screen.
        If sMessage.ToLower.Contains("error") = True Then
            goUSER(admin)
            Exit Sub
        End If

        ' The DN is URL-encoded because it contains commas and equals signs. The domain number and
        ' cookie nonce ride along so the user page can reload the same entry.
        Dim sRedirect As String = sAdminURL & "?action=user&dn=" & seURLEncode(admin.sDN) & "&domain=" & admin.sDomainNumber & "&senonce=" & sCookieNonce
        'now reset the action=user so we can refresh the user list if needed
        mydebug.message("a", "goEDITUSER.sending " & sRedirect & " as redirect location", "")
        send_data("", sRedirect)
        Exit Sub
' This handler does not resume, unlike the service handlers. Any unhandled error ends the request
' with an error page, and during the access checks the page says access could not be verified.
Err:
        If Err.Number Then
            mydebug.message("a", "goEDITUSER.---------- WARNING ERROR " & Err.Description, "")
            If bCheckingAccess = True Then
                Senderror("Access Denied, unable to verify your access to this user", False)
                Exit Sub
            End If
            Senderror("Error Updating User, Check Log File For Details", False)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Replies with a new PIN from admin.randompin as plain AJAX text. Nothing is stored on the
    ''' user here.
    ''' </summary>
    Private Sub RandomPIN()
        Dim sPin As String
        sPin = admin.randompin()
        send_ajax_data(sPin)
    End Sub

    ''' <summary>
    ''' Replies with the same "User Create" placeholder that the usercreatepin button writes into
    ''' admin.sPin.
    ''' </summary>
    Private Sub UserCreatePIN()
        Dim sPin As String
        sPin = "User Create"
        send_ajax_data(sPin)
    End Sub

    ''' <summary>
    ''' Replies with "User Enrol", the text that goEDITUSER treats as a mobile enrolment request
    ''' when it comes back in the Mobile field.
    ''' </summary>
    Private Sub UserCreateMobile()
        Dim sMobile As String
        sMobile = "User Enrol"
        send_ajax_data(sMobile)
    End Sub
End Module
