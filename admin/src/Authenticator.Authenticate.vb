Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets
Imports System.Math
Imports System.Data.OleDb

Partial Friend Class Authenticator
    ''' <summary>
    ''' Runs one authentication request against the user's LDAP record and returns the status built
    ''' up in sStatus. On success that is "OK,AUTHOK," plus an account type, for a second phase
    ''' "OK,SESSION," plus a key, on rejection "OK,DENIED", and on failure a text starting "ERR".
    ''' Most exits jump to labels rather than returning. pinbad handles rejections once the user
    ''' data is parsed, endauth records the outcome through updateuser, and myquit returns without
    ''' touching the user record.
    ''' </summary>
    Friend Function Authenticate() As String
        ' A runtime error jumps to errhandler and the request ends with "ERR," plus the error
        ' text. Examples are a Substring past the end of short user data or a failed number
        ' conversion. There is no Resume, so updateuser is skipped for that request.
        On Error GoTo errhandler
        mydebug.message("a", "auth.auth.Called", "")
        ' c_ok, bSendPasscode and sPasscodeToLock are the success flag, the send-a-new-code flag
        ' and the used code handed to updateuser at endauth. bUpdateUser decides whether that call
        ' happens at all, so paths that leave it False never write the user record.
        Dim c_ok As Boolean = False
        Dim bUpdateUser As Boolean = False
        Dim sPasscodeToLock As String = ""
        Dim bSendPasscode As Boolean = True
        ' p_nopush and p_nfconly come from suffixes on the entered passcode. sNFCPasscode1 and
        ' sNFCNextPasscode hold the two six-character codes split out of an NFC entry.
        Dim p_nopush As Boolean = False
        Dim p_nfconly As Boolean = False
        Dim sNFCNextPasscode As String = ""
        Dim sNFCPasscode1 As String = ""
        Dim Groups() As String
        Dim sResultAuth As String
        Dim newpin As String = ""
        Dim sPasscode_nopin As String
        Dim sSerialNumber As String
        Dim sl As Short
        Dim bPushed As Boolean
        Dim bAccessAccepted As Boolean

        ' When Initialize fails, the method returns whatever sStatus already holds, without
        ' reading the user.
        If Initialize() = False Then GoTo myquit

        ' The suffix test lowercases only for the comparison, so "-NoPush" also matches. For
        ' "123456-nopush" the flag is set and sPasscode becomes "123456". This test runs before
        ' the -nfconly one, so an entry with both suffixes must end in -nopush to have both
        ' removed.
        If Right(sPasscode.ToLower, 7) = "-nopush" Then
            mydebug.message("a", "auth.auth.-nopush found on the end of passcode, stripping and setting nopush flag", "")
            p_nopush = True
            sPasscode = Left(sPasscode, sPasscode.Length - 7)
        End If

        ' An NFC entry is a password, then two six-character codes, then the suffix, and it forces
        ' two-step authentication. For "pwd111111222222-nfconly" the suffix goes and the last 12
        ' characters are cut off, so sPasscode becomes "pwd", sNFCPasscode1 "111111" and
        ' sNFCNextPasscode "222222". With fewer than 12 characters before the suffix, Left gets a
        ' negative length and raises an error, which errhandler reports.
        If Right(sPasscode.ToLower, 8) = "-nfconly" Then
            mydebug.message("a", "auth.auth.-nfconly found on the end of passcode, stripping and setting nfconly flag", "")
            p_nfconly = True
            bUseTwoStepAuthentication = True
            sPasscode = Left(sPasscode, sPasscode.Length - 8)
            Dim nfccode As String = Right(sPasscode, 12)
            sPasscode = Left(sPasscode, sPasscode.Length - 12)
            sNFCNextPasscode = Right(nfccode, 6)
            sNFCPasscode1 = Left(nfccode, 6)
            mydebug.message("a", "auth.auth.sPassword=********", "")
            mydebug.message("a", "auth.auth.sFirstPasscode=********", "")
            mydebug.message("a", "auth.auth.sNextPasscode=********", "")

        End If

        ' A result starting "ERR" from getusersdomain is logged as access denied with the remote
        ' ID and returned unchanged as the status.
        Dim sUsersDomain As String = getusersdomain(sUserID, sDefaultDomainNumber)
        If Left(sUsersDomain, 3) = "ERR" Then
            log.Add(AuditLog.MessageType.AccessDeniad, sUserID, sUsersDomain & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
            sStatus = sUsersDomain
            GoTo myquit
        End If


        If sLdapType = "OpenLDAP" Then
            If InStr(sUserID, "\") > 0 Then
                sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                Me.seldap.sUserID = sUserID
                mydebug.message("a", "auth.auth.UserID updated to " + sUserID, "")
            End If
        End If

        mydebug.message("a", "auth.auth.sDomainNumber=" + sDomainNumber, "")
        mydebug.message("a", "auth.auth.sUserID=" & sUserID, "")
        ' With SaaS enabled, domain number "1" skips the trial licence check, and every other
        ' domain must pass checklic. On failure the licence warning is logged and placed in
        ' sStatus, and the method leaves at once, bypassing myquit.
        If AppEnvironment.bSAASEnabled And sDomainNumber = "1" Then
            mydebug.message("a", "auth.auth.Special User Found Switching to it", "")
        Else
            mydebug.message("a", "auth.init.checking license for expired trial", "")
            If Me.license.checklic(AppEnvironment.sKey, sDomainNumber) = False Then
                mydebug.message("a", "auth.init.checklic returned false, message=" & Me.license.sWarning, "")
                log.Add(AuditLog.MessageType.Warning, "N/A", Me.license.sWarning, AuditLog.AlertType.None)
                sStatus = "ERR," & Me.license.sWarning
                Return False
            End If
        End If
        ' bIceEnabled decides whether users with status "2" get past the enabled-user test below.
        ' Enrolment always allows them, and otherwise the value comes from the local admin
        ' settings read through seldap.
        If bCalledByEnrol Then
            bIceEnabled = True
            mydebug.message("a", "auth.auth.Allowing ICE users to authenticate for Enrolment", "")
        Else
            With Me.seldap.GetLocalAdmin0
                bIceEnabled = .bIceEnabled
            End With
        End If
        mydebug.message("a", "auth.auth.bICEEnabled=" & bIceEnabled, "")

        ' getusersdomain hands a domain\user ID to seldap without its domain part.
        If InStr(sUserID, "\") = 0 Then Me.seldap.sUserID = sUserID
        ' getldapuser returns "" for a user with no LorviLin data, a string starting "ERR," on
        ' failure, or the packed user record decoded below. In that record, character 1 is the
        ' user status and character 2 the admin/offline digit. Characters 3 to 10 are the PIN
        ' padded with '#', character 12 is the messaging flag and characters 13 to 17 are the
        ' enrol code. From character 18 on comes the passcode data, whose first letters select the
        ' code type.
        sUserData = Me.seldap.getldapuser
        ' The domain's configuration is loaded before the PIN source is settled. A source that is
        ' already set is kept, an empty one takes the domain value, and a passcode-only LDAP
        ' setting overrides both with "NONE".
        Me.envm.getconfig(sDomainNumber)
        If sPinSource = "" Then sPinSource = Me.envm.sPinSource
        If Me.seldap.bLdapPasscodeOnly = True Then sPinSource = "NONE"


        ' sUserIDFQ ends up as the user name followed by "@" and the name of seldap's current
        ' domain. "CORP\jdoe" is first turned into "jdoe@" plus that name here.
        sUserIDFQ = sUserID
        If InStr(sUserIDFQ, "\") > 0 Then
            sUserIDFQ = Mid(sUserIDFQ, InStr(sUserIDFQ, "\") + 1)
            sUserIDFQ = sUserIDFQ + "@" + seldap.getdomainname(Me.seldap.sDomainNumber)
        End If


        If InStr(sUserIDFQ, "@") = 0 Then
            sUserIDFQ = sUserIDFQ + "@" + seldap.getdomainname(Me.seldap.sDomainNumber)
        Else
            Dim sdom As String = Left(sUserIDFQ, InStr(sUserIDFQ, "@") - 1)
            sUserIDFQ = sdom + "@" + seldap.getdomainname(Me.seldap.sDomainNumber)
        End If

        Dim domain As String = seldap.getdomainname(Me.seldap.sDomainNumber)
        ' sTheseDomainsOnly is a comma-separated list. Wrapping both the list and the domain in
        ' commas makes the match whole-name, so the list "a.com,b.com" admits "b.com" but not
        ' "com" or "a.co". An empty list admits every domain.
        If sTheseDomainsOnly = "" Or InStr("," & sTheseDomainsOnly & ",", "," & domain & ",") > 0 Then
            mydebug.message("a", "auth.auth.this domain is allowed", "")
        Else
            mydebug.message("a", "auth.auth.this domain is not allowed", "")
            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "The Domain " & domain & " is not allowed try changing Radius settings RemoteID=" & sRemoteID, AuditLog.AlertType.None)
            sStatus = "ERR, The Domain " & domain & " is not allowed try changing Radius settings"
            GoTo myquit
        End If

        mydebug.message("a", "auth.auth.seldap.sDN=" & seldap.sDN, "")
        mydebug.message("a", "auth.auth.seldap.sLdapAdminUser=" & seldap.sLdapAdminUser, "")
        ' An account whose DN equals the admin user configured in seldap is refused. The non-empty
        ' test keeps an unset DN from matching an unset admin user.
        If seldap.sDN <> "" And seldap.sDN = seldap.sLdapAdminUser Then
            mydebug.message("a", "auth.auth.this is the lorvilin admin account!", "")
            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "The LorviLin administration account can not be used for authentication RemoteID=" & sRemoteID, AuditLog.AlertType.None)
            sStatus = "ERR, the LorviLin administration account can not be used for authentication"
            GoTo myquit
        End If

        ' The DN is kept in UserDn, which the later property reads and writes use. It is written
        ' back into seldap.sDN before each later password bind.
        UserDn = seldap.sDN

        ' The ERR check on the user data comes after the domain and admin-account checks, so those
        ' run even when the lookup failed.
        If Left(sUserData, 4) = "ERR," Then
            mydebug.message("a", "auth.auth.getldapuser returned " + sUserData, "")
            sStatus = sUserData
            GoTo myquit
        End If

        sMobile = Me.seldap.sMobile
        ' Groups is sized 0 to 3, but only indexes 1 to 3 are used, as slots for the stored
        ' six-character codes compared below.
        ReDim Groups(3)
        bAccessAccepted = False

        Dim radiusreply As String

        ' An empty record means the user is unmanaged. Every path in this branch ends at myquit,
        ' so updateuser never runs for such users and they get no account type suffix.
        If sUserData = "" Then
            mydebug.message("a", "auth.auth.user is unmanaged", "")
            If Me.envm.bAuthUnmanagedUsersRadius = True Then
                mydebug.message("a", "auth.auth.passing authentication to back end third party radius server", "")
                Dim sUserIDtoAuth As String = sUserID
                If Me.envm.bAuthUnmanagedStripDomain = True Then
                    If InStr(sUserIDtoAuth, "@") > 0 Then sUserIDtoAuth = Left(sUserIDtoAuth, InStr(sUserIDtoAuth, "@") - 1)
                End If
                Dim myradius As New seradius
                myradius.sEncoding = AppEnvironment.sRadiusStringEncoding
                ' The request's extra RADIUS attributes are copied into an array of the same
                ' length owned by the new client, and the pass-through state is set on it too.
                ReDim myradius.bytRadiusAttOther(bytRadiusAttOther.Length - 1)
                bytRadiusAttOther.CopyTo(myradius.bytRadiusAttOther, 0)
                myradius.sPassState = sPassState

                myradius.sServerAddress = envm.sThirdPartyRadiusServer1
                myradius.iPort = envm.iThirdPartyRadiusPort1
                ' Each shared secret is stored encrypted in the domain configuration and is
                ' decrypted with AppEnvironment.sKey just before use.
                myradius.sSharedSecret = Me._cipher.DecryptStrStr(envm.sThirdPartyRadiusSecret1, AppEnvironment.sKey, True)
                myradius.iTimeout = envm.iThirdPartyRadiusTimeout1
                radiusreply = ""
                radiusreply = myradius.Send(sUserIDtoAuth, sPasscode)
                ' Failover to the second server happens only on the exact reply "ERR,Connection
                ' Timed Out", and only when a second server is set. A denial or any other error
                ' from the first server is final. Because sServerAddress is overwritten, the log
                ' lines below name whichever server answered last.
                If radiusreply = "ERR,Connection Timed Out" And envm.sThirdPartyRadiusServer2 <> "" Then
                    myradius.sServerAddress = envm.sThirdPartyRadiusServer2
                    myradius.iPort = envm.iThirdPartyRadiusPort2
                    myradius.sSharedSecret = Me._cipher.DecryptStrStr(envm.sThirdPartyRadiusSecret2, AppEnvironment.sKey, True)
                    myradius.iTimeout = envm.iThirdPartyRadiusTimeout2
                    radiusreply = ""
                    radiusreply = myradius.Send(sUserIDtoAuth, sPasscode)
                End If

                ' The four reply kinds map to the returned status. An accept gives "OK,AUTHOK",
                ' and a challenge gives "OK,SESSION," plus the RADIUS state, with the reply
                ' message kept in sReplyMessage. A reject gives "OK,DENIED", and anything else is
                ' returned as the error text with the server address added.
                If radiusreply = "OK,Access Accepted" Then
                    mydebug.message("a", "auth.auth.third party radius server returned OK,Access Accepted", "")
                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " + myradius.sServerAddress + " Returned Access Accepted ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    sStatus = "OK,AUTHOK"
                ElseIf radiusreply = "OK,Access Challange" Then
                    mydebug.message("a", "auth.auth.third party radius server returned OK,Access Challange", "")
                    log.Add(AuditLog.MessageType.Information, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " + myradius.sServerAddress + " Returned Access Challange Message=" + myradius.sReplyMessage + " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    mydebug.message("a", "auth.auth.State (SessionKey) Returned from Radius=" + myradius.sState, "")
                    mydebug.message("a", "auth.auth.Reply Message Returned from Radius=" + myradius.sReplyMessage, "")
                    sReplyMessage = myradius.sReplyMessage
                    sStatus = "OK,SESSION," + myradius.sState
                ElseIf radiusreply = "OK,Access Denied" Then
                    mydebug.message("a", "auth.auth.third party radius server returned OK,Access Denied", "")
                    log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " + myradius.sServerAddress + " Returned Access Denied ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    sStatus = "OK,DENIED"
                Else
                    mydebug.message("a", "auth.auth.seradius returned error " + radiusreply, "")
                    log.Add(AuditLog.MessageType.Warning, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " + myradius.sServerAddress + " Returned " + radiusreply + " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    sStatus = radiusreply + " when authenticating to third party server " + myradius.sServerAddress
                End If

            ElseIf Me.envm.bAuthUnmanagedUsersLDAP = True And bCalledByEnrol = False And UserDn <> "" Then
                ' LDAP password checking for unmanaged users needs a known DN and is never done
                ' during enrolment. With the group check skipped, any such user may authenticate
                ' by LDAP password alone. authldapuser returns "OK", "DENIED" or an error text,
                ' which becomes the status.
                If Me.envm.bSkipsepasswordonlyGroupCheck = True Then
                    mydebug.message("a", "auth.auth.skipping sepasswordonly group check, authenticating ldap password", "")

                    radiusreply = ""
                    seldap.sDN = UserDn
                    radiusreply = seldap.authldapuser(sPasscode)
                    If radiusreply = "OK" Then
                        mydebug.message("a", "auth.auth.LDAP password checked out OK", "")
                        log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Unmanaged User " + Me.seldap.sLdapType + " Password is OK From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        sStatus = "OK,AUTHOK"
                    ElseIf radiusreply = "DENIED" Then
                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User Incorrect " + Me.seldap.sLdapType + " Password From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        sStatus = "OK,DENIED"
                    Else
                        mydebug.message("a", "auth.auth.authldapuser returned error " + radiusreply, "")
                        sStatus = radiusreply
                    End If
                Else
                    mydebug.message("a", "auth.auth.checking if unmanaged user is in group sepasswordonly", "")

                    ' When getonepropertybinary reports "OK", the group DNs are left in
                    ' seldap.LDAPValue. Each non-empty DN is looked up for its CN, and the first
                    ' whose CN is exactly "sepasswordonly" stops the loop. Any other result denies
                    ' the user, since membership cannot be confirmed.
                    Dim groupresult As Object = seldap.getonepropertybinary(UserDn, Me.seldap.sLdapGroupAttribute)
                    Select Case groupresult
                        Case "OK"
                            Dim dn As String = ""
                            Dim okFound As Boolean = False
                            For Each dn In Me.seldap.LDAPValue
                                If dn <> "" Then
                                    mydebug.message("a", "auth.auth.getting group CN of " + dn, "")
                                    Dim groupcn As String = seldap.getoneproperty(dn, "CN")
                                    mydebug.message("a", "auth.auth.group CN=" & groupcn, "")
                                    If groupcn = "sepasswordonly" Then
                                        mydebug.message("a", "auth.auth.match found, user is in group sepasswordonly", "")
                                        okFound = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If okFound = True Then
                                mydebug.message("a", "auth.auth.user is a member of group sepasswordonly, authenticating ldap password", "")
                                radiusreply = ""
                                seldap.sDN = UserDn
                                radiusreply = seldap.authldapuser(sPasscode)
                                If radiusreply = "OK" Then
                                    mydebug.message("a", "auth.auth.LDAP password checked out OK", "")
                                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Unmanaged User is a Member of sepasswordonly. " + Me.seldap.sLdapType + " Password is OK From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                    sStatus = "OK,AUTHOK"
                                ElseIf radiusreply = "DENIED" Then
                                    log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User is a Member of sepasswordonly. Incorrect " + Me.seldap.sLdapType + " Password From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                    sStatus = "OK,DENIED"
                                Else
                                    mydebug.message("a", "auth.auth.authldapuser returned error " + radiusreply, "")
                                    sStatus = radiusreply
                                End If
                            Else
                                mydebug.message("a", "auth.auth.no ldap user data found and user isn't a member of sepasswordonly group", "")
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " user is not a member of sepasswordonly group", AuditLog.AlertType.None)
                                sStatus = "OK,DENIED"
                            End If
                        Case Else
                            mydebug.message("a", "auth.auth,seldap.getoneproperty returned error " & groupresult, "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Unknown User Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " unable to determine if user is a member of sepasswordonly", AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                    End Select
                End If
            Else
                mydebug.message("a", "auth.auth.no ldap user data found, sending Denied!", "")
                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Unknown User Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                sStatus = "OK,DENIED"
            End If
            GoTo myquit
        Else
            ' Character 2 of the record holds both an account type and an offline flag, and the
            ' digits 2, 3, 5, 7 and 9 mark an offline laptop user. Read with the account-type
            ' mapping near the end, 3 is an offline admin and 1 an online one.
            If sUserData.Substring(1, 1) = "2" Or sUserData.Substring(1, 1) = "3" Or sUserData.Substring(1, 1) = "5" Or sUserData.Substring(1, 1) = "7" Or sUserData.Substring(1, 1) = "9" Then
                bOfflineLaptop = True
            End If
        End If
        ' And binds tighter than Or, so this reads as status "1", status "4", or status "2" with
        ' ICE enabled. Status "2" without ICE, and every other status, go to the disabled-user
        ' branch at the end.
        If Left(sUserData, 1) = "1" Or Left(sUserData, 1) = "4" Or Left(sUserData, 1) = "2" And bIceEnabled = True Then

            mydebug.message("a", "auth.auth.User is enabled", "")

            ' Status "4" is a temporary user. The call fills LDAPValue and LDAPValue2, and the
            ' first five characters of LDAPValue are a day count from the code's base day giving
            ' the expiry day at midnight. "00031" is 31 days after that base.
            If Left(sUserData, 1) = "4" Then
                seldap.gettwopropertymulti(UserDn, seldap.sLdapAttribute2, 10, True, 16, True)
                Dim sTempUserDate As String = Left(CStr(seldap.LDAPValue), 5)
                mydebug.message("a", "auth.auth.sTempUserDate=" + sTempUserDate, "")
                ' A non-numeric day count makes CLng raise an error, which errhandler returns as
                ' an ERR status.
                Dim iTempUserDate As Long = CLng(sTempUserDate)
                Dim dateExpire As New DateTime(2000, 1, 1) 'compute days since Jan 1, 2000
                dateExpire = dateExpire.AddDays(iTempUserDate)
                mydebug.message("a", "auth.auth.Temp User Expiry Date excluding hours=" + dateExpire.ToLongDateString, "")
                Dim dateExpireHours As Date
                dateExpireHours = dateExpire
                Dim sSE16 As String = seldap.LDAPValue2
                mydebug.message("a", "auth.auth.SE16 Data=" + sSE16, "")

                ' Without LDAPValue2 data the check works in whole days. TimeSpan.Days truncates
                ' toward zero, so with the expiry midnight 10 hours away Days is 0 and access is
                ' refused. Access therefore ends once less than one full day remains.
                If sSE16 = "" Then
                    Dim date1 As DateTime = dateExpire
                    Dim date2 As DateTime = Now
                    Dim difference As TimeSpan = date1.Subtract(date2)
                    Dim lngdifferencedays As Integer = difference.Days
                    mydebug.message("a", "auth.auth.Temp User Days Left=" + CStr(lngdifferencedays), "")
                    If lngdifferencedays < 1 Then
                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Temp User Expired", AuditLog.AlertType.None)
                        sStatus = "OK,DENIED"
                        GoTo myquit
                    End If
                Else
                    ' LDAPValue2 holds nine digits. Characters 1-2 are hours added to the expiry
                    ' midnight, 3-7 a start day count from the same base and 8-9 a start hour. For
                    ' "180001007", access runs from 07:00 ten days after the base to 18:00 on the
                    ' expiry day. The strings are converted to numbers implicitly, and both limits
                    ' are compared with local time.
                    dateExpireHours = dateExpireHours.AddHours(sSE16.Substring(0, 2))
                    Dim datestart As New DateTime(2000, 1, 1)
                    datestart = datestart.AddDays(sSE16.Substring(2, 5))
                    datestart = datestart.AddHours(sSE16.Substring(7, 2))
                    mydebug.message("a", "auth.auth.start date=" + datestart.ToString, "")
                    mydebug.message("a", "auth.auth.end date=" + dateExpireHours.ToString, "")

                    If datestart > Now Then
                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Temp User Start Date Not Reached", AuditLog.AlertType.None)
                        sStatus = "OK,DENIED"
                        GoTo myquit
                    ElseIf dateExpireHours < Now Then

                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Temp User Expired", AuditLog.AlertType.None)
                        sStatus = "OK,DENIED"
                        GoTo myquit
                    End If
                End If
            End If

            ' Character 12 of the record is the messaging flag, and "N" or "T" selects simple SMS
            ' messages. Further down, "E" or "Z" in the same position sends codes by email instead
            ' of to the mobile.
            If sUserData.Substring(11, 1) = "N" Or sUserData.Substring(11, 1) = "T" Then
                bSimpleSMS = True
            Else
                bSimpleSMS = False
            End If
            mydebug.message("a", "auth.auth.Simple SMS Messages=" + CStr(bSimpleSMS), "")
            Dim oldgateway As lorvilin.secommon.Gateway_To_Check

            ' Characters 13 to 17 are the enrol code. "00000" is helpdesk enrol and picks the SMS
            ' gateway. "00001", "00002" and "00003" are mobile number, soft token and voice call
            ' enrolment, and they pick the email gateway.
            If sUserData.Substring(12, 5) = "00000" Then
                bHelpdesk_Enrol = True
                bHelpDeskEnrol = True
                bDoingEnrol = True
                oldgateway = lorvilin.secommon.Gateway_To_Check.SMS
            Else
                bHelpdesk_Enrol = False
                bHelpDeskEnrol = False
            End If
            mydebug.message("a", "auth.auth.helpdesk enrol=" + CStr(bHelpdesk_Enrol), "")

            'MOBILE NUMBER ENROL
            If sUserData.Substring(12, 5) = "00001" Then
                bMobileNumberEnrol = True
                bDoingEnrol = True
                oldgateway = secommon.Gateway_To_Check.EMAIL
                ' Outside enrolment, users still due to enrol are stopped here before any passcode
                ' check, with "OK,DENIED" and no record update.
                If bCalledByEnrol = False Then
                    mydebug.message("a", "auth.auth.User Must Enrol Their Mobile Number First", "")
                    log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " User Must Enrol First", AuditLog.AlertType.None)
                    sStatus = "OK,DENIED"
                    GoTo myquit
                End If
            Else
                bMobileNumberEnrol = False
            End If
            mydebug.message("a", "auth.auth.Mobile Number Enrol=" + CStr(bMobileNumberEnrol), "")

            If sUserData.Substring(12, 5) = "00002" Then
                bSoftTokenEnrol = True
                oldgateway = secommon.Gateway_To_Check.EMAIL
                bDoingEnrol = True
                If bCalledByEnrol = False Then
                    mydebug.message("a", "auth.auth.User Must Enrol Their Soft Token First", "")
                    log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " User Must Enrol First", AuditLog.AlertType.None)
                    sStatus = "OK,DENIED"
                    GoTo myquit
                End If
            Else
                bSoftTokenEnrol = False
            End If
            mydebug.message("a", "auth.auth.Soft Token Enrol=" + CStr(bSoftTokenEnrol), "")

            If sUserData.Substring(12, 5) = "00003" Then
                bVoiceCallEnrol = True
                oldgateway = secommon.Gateway_To_Check.EMAIL
                bDoingEnrol = True
                If bCalledByEnrol = False Then
                    mydebug.message("a", "auth.auth.User Must Enrol Their Voice Call First", "")
                    log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " User Must Enrol First", AuditLog.AlertType.None)
                    sStatus = "OK,DENIED"
                    GoTo myquit
                End If
            Else
                bVoiceCallEnrol = False
            End If
            mydebug.message("a", "auth.auth.Voice Call Enrol=" + CStr(bVoiceCallEnrol), "")

            ' Characters 3 to 10 hold the PIN padded with '#', and "########" means no PIN is set.
            ' iPinLength counts the characters before the first '#'. "1234####" gives 4, a full
            ' eight-character PIN gives 8 and a blank PIN gives 0.
            If sUserData.Substring(2, 8) = "########" Then
                bPinBlank = True
            Else
                bPinBlank = False
            End If
            mydebug.message("a", "auth.auth.Pin Blank=" + CStr(bPinBlank), "")

            Dim pinstring As String = sUserData.Substring(2, 8)
            If InStr(pinstring, "#") > 0 Then
                iPinLength = InStr(pinstring, "#") - 1
            Else
                iPinLength = 8  'If the pin is 8 digits there are no padded characters
            End If
            mydebug.message("a", "auth.auth.Pin length of stored pin=" + CStr(iPinLength), "")

            ' binstring is iPinLength '#' characters. For a blank PIN both it and the PIN read
            ' back below are empty strings, which is how the later blank-PIN tests match. A set
            ' PIN such as "1234" never equals "####".
            Dim binstring As String = ""
            For sl = 1 To iPinLength
                binstring += "#"
            Next

            ' The passcode data starts at character 18. An empty remainder means the user has no
            ' codes, and the request is denied with a warning.
            sLdapPasscodes = Mid(sUserData, 18)

            mydebug.message("a", "auth.auth.LDAP Passcodes=********", "")


            If sLdapPasscodes = "" Then
                mydebug.message("a", "auth.auth.No Passcode Data Found", "")
                log.Add(AuditLog.MessageType.Warning, sUserIDFQ, "Error No Passcode Data Found ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                sStatus = "OK,DENIED"
                GoTo myquit
            End If

            ' This case is enrolment with group deployment sent at enrol, outside a challenge's
            ' second phase, and the destination is read fresh. The mobile attribute is used unless
            ' deployment is email only, and if the mobile is empty the mail attribute is used with
            ' an "EMAIL" prefix. Mode becomes REALTIME and the whole passcode check in the Else
            ' branch is skipped, leaving only the PIN test.
            If envm.bGroupDeployEnable = True And envm.bGroupDeploySentAtEnrol = True And bCalledByEnrol = True And bDoingEnrol = True And bRealTimePostChallenge = False Then
                If envm.bGroupDeployOnlyViaEmail = False Then
                    mydebug.message("a", "auth.auth.GroupDeploySentAtEnrol=True so trying to get mobile number", "")
                    sMobile = seldap.getoneproperty(UserDn, seldap.sLdapMobileAttribute)
                End If

                If sMobile = "" Then
                    mydebug.message("a", "auth.auth.GroupDeploySentAtEnrol=True so setting sMobile as email address", "")
                    Dim sEmail As String = seldap.getoneproperty(UserDn, seldap.sLdapMailAttribute)
                    If Left(sEmail, 3) = "ERR" Then
                        mydebug.message("a", "auth.auth.error getting email address", "")
                    Else
                        sMobile = "EMAIL" + sEmail

                    End If
                End If
                mydebug.message("a", "auth.auth.sMobile=" + sMobile, "")
                Mode = eMode.REALTIME
            Else
                mydebug.message("a", "auth.auth.sMobile=" + sMobile, "")
                Dim bSendtoMobile As Boolean
                ' Character 12 of "E" or "Z" sends codes by email, which decides whether the SMS
                ' or the email gateway is checked.
                If sUserData.Substring(11, 1) = "E" Or sUserData.Substring(11, 1) = "Z" Then
                    bSendtoMobile = False
                Else
                    bSendtoMobile = True
                End If
                mydebug.message("a", "auth.auth.bSendtoMobile=" + CStr(bSendtoMobile), "")


                Dim bDoGatewayCheck As Boolean
                ' During enrolment the gateway chosen from the enrol code is checked. Otherwise
                ' the first letter of the passcode data decides. Static, temporary, soft-token and
                ' "N" codes need no delivery channel, and voice uses the voice gateway. The rest
                ' use SMS or email according to the messaging flag.
                If bDoingEnrol = True Then
                    bDoGatewayCheck = True
                Else
                    'Timeout assumed all codes need this check, because it returns OK if there is nothing wrong.

                    Select Case Left(sLdapPasscodes, 1)
                        Case "P" : bDoGatewayCheck = False ' With password codes, the gateway has already been checked at enrol, no need to keep on checking
                        Case "T" : bDoGatewayCheck = False 'With tmp passwords gateway check is not required at any point
                        Case "R"
                            If bSendtoMobile = True Then
                                oldgateway = secommon.Gateway_To_Check.SMS
                            Else
                                oldgateway = secommon.Gateway_To_Check.EMAIL
                            End If
                            bDoGatewayCheck = True
                        Case "M"
                            If bSendtoMobile = True Then
                                oldgateway = secommon.Gateway_To_Check.SMS
                            Else
                                oldgateway = secommon.Gateway_To_Check.EMAIL
                            End If
                            bDoGatewayCheck = True
                        Case "D"
                            If bSendtoMobile = True Then
                                oldgateway = secommon.Gateway_To_Check.SMS
                            Else
                                oldgateway = secommon.Gateway_To_Check.EMAIL
                            End If
                            bDoGatewayCheck = True
                        Case "S" : bDoGatewayCheck = False 'Soft tokens cant operate via email/sms
                        Case "V"
                            oldgateway = secommon.Gateway_To_Check.VOICE
                            bDoGatewayCheck = True
                        Case "N" : bDoGatewayCheck = False
                        Case Else
                            If bSendtoMobile = True Then
                                oldgateway = secommon.Gateway_To_Check.SMS
                            Else
                                oldgateway = secommon.Gateway_To_Check.EMAIL
                            End If
                            bDoGatewayCheck = True
                    End Select
                End If
                ' A gateway result starting "ERR" rejects the request before any code is checked.
                ' That text is returned as the status, and the user is not updated.
                If bDoGatewayCheck = True Then
                    Dim sGatewayCheckMessageOLD As String = secommon.gateway_check(oldgateway, False)
                    If Left(sGatewayCheckMessageOLD, 3) = "ERR" Then
                        sStatus = sGatewayCheckMessageOLD
                        log.Add(AuditLog.MessageType.Warning, sUserID, sGatewayCheckMessageOLD & ", Rejecting This Request", AuditLog.AlertType.None)
                        GoTo myquit
                    End If
                End If

                ' Every code type except static ("PW"), day ("D") and temporary ("T") is a
                ' one-time code.
                If Left(sLdapPasscodes, 2) <> "PW" And Left(sLdapPasscodes, 1) <> "D" And Left(sLdapPasscodes, 1) <> "T" Then
                    bOneTimePasscodeMode = True
                    mydebug.message("a", "auth.auth.OneTimePasscodeMode set To True", "")
                End If

                'auth specifc if re-using session keys
                If sLdapPasscodes.Substring(0, 1) = "R" And bRealTimePostChallenge = True Or bUseTwoStepAuthentication = True And bRealTimePostChallenge = False Then
                    ' With And binding tighter than Or, the enclosing test is either a real-time
                    ' code in its second phase or a two-step request in its first phase. Unless
                    ' the PIN is checked first, these entries hold only the passcode, so the PIN
                    ' source becomes "NONE".
                    If envm.bRealTimePINFirst = False Then
                        'this is a combined request as either challenge response or 2 step , we only want to check the passcode
                        sPinSource = "NONE"
                    End If
                End If

                ' With PIN-first set, the PIN was verified in the first phase. A second-phase
                ' real-time or two-step entry is therefore taken whole as the passcode, and
                ' bAccessAccepted skips the PIN block further down.
                If (sLdapPasscodes.Substring(0, 1) = "R" And bRealTimePostChallenge = True) And envm.bRealTimePINFirst = True Or (bUseTwoStepAuthentication = True And bRealTimePostChallenge = True And envm.bRealTimePINFirst = True) Then
                    mydebug.message("a", "auth.auth.Challenge 2nd Phase Detected for Real Time Code, PIN Already authenticated, Skipping PIN Checking", "")
                    sPasscode_nopin = sPasscode
                    bAccessAccepted = True
                End If

                ' A voice-call second phase skips the PIN whatever the PIN-first setting is.
                If (sLdapPasscodes.Substring(0, 1) = "V" And bRealTimePostChallenge = True) Then
                    mydebug.message("a", "auth.auth.Challenge 2nd Phase Detected For Voice Call, PIN Already authenticated, Skipping PIN Checking", "")
                    sPasscode_nopin = sPasscode
                    bAccessAccepted = True
                End If

                ' With Windows as the PIN source and a non-ADAM directory, the entry is the LDAP
                ' password followed by the passcode, so it must have at least seven characters.
                ' The length test is skipped for real-time or voice codes with the PIN first, for
                ' a soft-token next code and under two-step authentication.
                If sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
                    'real time authenticaition requires passcode only to use accounts and passwords.
                    If (sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V") Or envm.bRealTimePINFirst = False Then
                        If sLdapPasscodes.Substring(0, 1) = "S" And sSessionKey <> "" Then
                            mydebug.message("a", "auth.auth.soft token next token code detected", "")
                        Else
                            If bUseTwoStepAuthentication = False Then
                                If sPasscode.Length < 7 Then
                                    mydebug.message("a", "auth.auth.Windows Password & Passcode must be at least 7 long", "")
                                    log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Too Short Windows Password & Passcode must be at least 7 long, try setting Authenticate passcode only in Radius settings", AuditLog.AlertType.None)
                                    GoTo pinbad
                                End If
                            End If
                        End If
                    End If

                    mydebug.message("a", "auth.auth.sPasscode length=" + CStr(sPasscode.Length), "")
                    ' The passcode is the tail of the entry. It is the last 44 characters when
                    ' there are at least 44, the length of a Yubikey one-time password, and
                    ' otherwise the last six, so "Winter1!123456" gives "123456". Voice codes
                    ' arrive by phone, so no passcode is taken from the entry.
                    If sLdapPasscodes.Substring(0, 1) = "V" Then
                        sPasscode_nopin = ""
                    Else
                        If sPasscode.Length > 6 Then
                            If sPasscode.Length >= 44 Then


                                sPasscode_nopin = sPasscode.Substring(sPasscode.Length - 44)
                            Else
                                sPasscode_nopin = sPasscode.Substring(sPasscode.Length - 6)
                            End If
                        End If
                    End If

                ElseIf sPinSource = "NONE" Or (seldap.sLdapType = "ADAM" And seldap.bLdapPasscodeOnly = True) Or (seldap.sLdapType = "ADAM" And bCalledByEnrol = True And bPinBlank = True) Then
                    ' Passcode-only mode applies for PIN source "NONE", for ADAM set to passcode
                    ' only, and for ADAM enrolment of a user whose PIN is blank. In this mode the
                    ' whole entry is the passcode.
                    mydebug.message("a", "auth.auth.Pin Source=NONE, authenticating passcode only", "")
                    sPasscode_nopin = sPasscode
                    ' With bPinMustBeBlank set, the stored PIN must still be unset. A blank PIN
                    ' gives two empty strings here, while any set PIN differs from the '#' run and
                    ' is refused.
                    If bPinMustBeBlank = True Then
                        mydebug.message("a", "auth.auth.Checking Pin isn't blank", "")
                        pinstring = Mid(sUserData, 3)
                        pinstring = Left(pinstring, iPinLength)
                        mydebug.message("a", "auth.auth.Pin from Ldap=********", "")
                        If pinstring <> binstring Then
                            mydebug.message("a", "auth.auth.Pin isn't blank!", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "User Already Has a Pin Set", AuditLog.AlertType.None)
                            GoTo pinbad
                        End If
                    End If
                Else
                    ' Here LorviLin holds the PIN, and a user whose PIN is blank is refused until
                    ' one is set. The two strings compared are both empty only in that case.
                    pinstring = Mid(sUserData, 3)
                    pinstring = Left(pinstring, iPinLength)
                    mydebug.message("a", "auth.auth.Pin Source=LORVILIN, data from Ldap=********", "")
                    If pinstring = binstring Then
                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login Request From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Rejected As User Must Set Their Pin First", AuditLog.AlertType.None)
                        GoTo pinbad
                    End If
                    ' The PIN is cut off the front only outside two-step, and only for codes that
                    ' are neither real-time nor voice, or for real-time codes without PIN-first.
                    ' With a PIN length of 4, "1234987654" gives "987654". A session key
                    ' containing "=" marks a soft-token next-code reply, which carries no PIN.
                    If (sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V") Or (sLdapPasscodes.Substring(0, 1) = "R" And envm.bRealTimePINFirst = False) Then
                        If bUseTwoStepAuthentication = False Then

                            If InStr(sSessionKey, "=") > 0 Then
                                sPasscode_nopin = sPasscode
                            Else
                                mydebug.message("a", "auth.auth.stripping PIN from Passcode data", "")
                                sPasscode_nopin = Mid(sPasscode, iPinLength + 1)
                            End If
                        Else
                            sPasscode_nopin = sPasscode
                        End If
                    Else
                        sPasscode_nopin = sPasscode
                    End If
                End If

                ' First-phase real-time and two-step requests, and in the next test first-phase
                ' voice requests, have no code to check yet, so the code check below is skipped.
                ' The first test already takes first-phase two-step requests, so VOICECALL is set
                ' only for voice codes.
                If (sLdapPasscodes.Substring(0, 1) = "R" And bRealTimePostChallenge = False Or (bUseTwoStepAuthentication = True And bRealTimePostChallenge = False)) Then
                    Mode = eMode.REALTIME
                ElseIf (sLdapPasscodes.Substring(0, 1) = "V" And bRealTimePostChallenge = False) Or (bUseTwoStepAuthentication = True And bRealTimePostChallenge = False) Then
                    Mode = eMode.VOICECALL
                Else

' checkpasscode is also reached by a jump from the two-step soft-token branch for NFC entries,
' after the PIN has been checked and two-step turned off.
checkpasscode:
                    mydebug.message("a", "auth.auth.User Entered Passcode=********", "")
                    ' This read fills LDAPValue with the user's Yubikey serial, which is empty
                    ' when none is assigned. An entry of 44 or more characters with no serial is
                    ' refused outright.
                    seldap.getonepropertymulti(UserDn, seldap.sLdapAttribute2, 17, True)
                    sSerialNumber = seldap.LDAPValue
                    'nothing to do here if users isn't a yubikey user this section gets skipped as it triggers only on yubikey length passcodes

                    If sPasscode_nopin.Length >= 44 And sSerialNumber = "" Then
                        sPasscode_nopin = ""
                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Yubikey Received, Option Not Chosen By Client From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bUpdateUser = True
                        GoTo pinbad
                    End If
                    Dim sHashToCheck As String = ""
                    Dim i As Short
                    bPushed = False
                    ' Exactly 44 characters is treated as a Yubikey OTP. The validation call must
                    ' answer "OK", and the first 12 characters, the key's public ID decoded from
                    ' modhex, must equal the stored serial. Longer entries from a user with a
                    ' serial fall through to the code-type checks below.
                    If sPasscode_nopin.Length = 44 Then
                        mydebug.message("a", "auth.auth.authentication mode=Yubikey", "")

                        Dim sYubikeyResult As String = _yubikeyClient.auth(sPasscode_nopin)
                        Dim sYubikeySerialNumber As String = _yubikeyClient.modHexDecoding(Left(sPasscode_nopin, 12))
                        If Left(sYubikeyResult, 2) = "OK" Then
                            If sSerialNumber <> sYubikeySerialNumber Then
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Wrong Serial Number Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Got=" & sYubikeySerialNumber & " Correct=" & sSerialNumber, AuditLog.AlertType.None)
                                sStatus = "OK,DENIED"
                                bSendPasscode = False
                                bUpdateUser = True
                                GoTo pinbad
                            Else
                                bYubikeyOK = True
                            End If
                        Else
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Yubikey Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Reason=" & sYubikeyResult, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bUpdateUser = True
                            GoTo pinbad
                        End If


                    ElseIf Left(sLdapPasscodes, 2) = "NA" Then
                        ' Passcode data starting "NA" means a Yubikey is the only option, so any
                        ' entry that did not go through the Yubikey path is refused.
                        mydebug.message("a", "auth.auth.Yubikey Not Entered No Other Option Selected", "")
                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Yubikey Not Received No Other Option Selected From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        bSendPasscode = False
                        bUpdateUser = True
                        sStatus = "OK,DENIED"
                        GoTo pinbad

                    ElseIf Left(sLdapPasscodes, 2) = "PW" Then
                        ' The static code is everything after "PW" with the '#' padding removed,
                        ' compared exactly with the entry.
                        mydebug.message("a", "auth.auth.authentication mode=Static Code", "")
                        For i = 3 To Len(sLdapPasscodes)
                            If Mid(sLdapPasscodes, i, 1) <> "#" Then
                                sHashToCheck = sHashToCheck & Mid(sLdapPasscodes, i, 1)
                            End If
                        Next
                        mydebug.message("a", "auth.auth.Static Password from LDAP=********", "")

                        If sHashToCheck = sPasscode_nopin Then
                            mydebug.message("a", "auth.auth.Passcode OK", "")
                            Mode = eMode.STATICPW
                        Else
                            mydebug.message("a", "auth.auth.Static Passcode Bad", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Static Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bUpdateUser = True
                            GoTo pinbad
                        End If

                    ElseIf Left(sLdapPasscodes, 1) = "D" Then


                        mydebug.message("a", "auth.auth.authentication mode=Day Code", "")
                        ' Day-code data holds two six-character codes after a two-character
                        ' prefix, at characters 3-8 and 9-14. A slot of "######" is spent and
                        ' never matches, not even an entry of six '#'.
                        Groups(1) = sLdapPasscodes.Substring(2, 6)
                        Groups(2) = sLdapPasscodes.Substring(8, 6)
                        mydebug.message("a", "auth.auth.Daycode 1=********", "")
                        mydebug.message("a", "auth.auth.Daycode 2=********", "")


                        If (Groups(1) <> "######" And Groups(1) = sPasscode_nopin) Or (Groups(2) <> "######" And Groups(2) = sPasscode_nopin) Then
                            mydebug.message("a", "auth.auth.Daycode OK", "")
                            ' bPasscode1Used is True when the entry matched the second stored
                            ' code.
                            If Groups(2) = sPasscode_nopin Then
                                bPasscode1Used = True
                            Else
                                bPasscode1Used = False
                            End If
                            mydebug.message("a", "auth.auth.Passcode1Used=" + CStr(bPasscode1Used), "")
                            ' With Windows password update on, the full entry is bound as the LDAP
                            ' password, and if that is refused the directory password is set to
                            ' the entry. A failed set is only logged, but a bind error other than
                            ' a refusal ends the request without updating the user.
                            If envm.bMSPasswordUpdate = True Then
                                mydebug.message("a", "auth.auth.checking entered passcode is the current Windows password", "")
                                sResultAuth = ""
                                sResultAuth = Me.seldap.authldapuser(sPasscode)
                                If sResultAuth = "OK" Then
                                    mydebug.message("a", "auth.auth.passcode is the current Windows Password", "")
                                ElseIf sResultAuth = "DENIED" Then
                                    mydebug.message("a", "auth.auth.***** This Is Not The Current Password *****, Updating Windows Password for user " + UserDn + " to ********", "")
                                    Dim sSetResult As String = seldap.setuserpassword(sPasscode, UserDn)
                                    If sSetResult <> "OK" Then
                                        mydebug.message("a", "auth.auth.Error Updating Windows Password for user " + UserDn, "")
                                        log.Add(AuditLog.MessageType.Warning, "System", "Error Updating Windows Password for user " + UserDn + " " + sSetResult, AuditLog.AlertType.None)
                                    End If

                                Else
                                    mydebug.message("a", "auth.auth.authldapuser returned error " + sResultAuth, "")
                                    sStatus = sResultAuth
                                    GoTo myquit
                                End If
                            End If
                            Mode = eMode.DAYCODE
                        Else
                            mydebug.message("a", "auth.auth.Day Code Bad", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Day Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = True
                            bUpdateUser = True
                            GoTo pinbad
                        End If
                    ElseIf Left(sLdapPasscodes, 1) = "T" Then
                        mydebug.message("a", "auth.auth.authentication mode=Tmp Static Code", "")
                        ' Temporary codes skip three prefix characters before the '#'-padded code,
                        ' one more than static codes.
                        For i = 4 To Len(sLdapPasscodes)
                            If Mid(sLdapPasscodes, i, 1) <> "#" Then
                                sHashToCheck = sHashToCheck & Mid(sLdapPasscodes, i, 1)
                            End If
                        Next
                        mydebug.message("a", "auth.auth.Tmp Password from LDAP=********", "")
                        If sHashToCheck = sPasscode_nopin Then
                            mydebug.message("a", "auth.auth.Passcode OK", "")
                            Mode = eMode.TemporaryPassword
                        Else

                            mydebug.message("a", "auth.auth.Tmp Static Passcode Bad", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Tmp Static Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bUpdateUser = True
                            GoTo pinbad

                        End If

                    ElseIf Left(sLdapPasscodes, 1) = "R" Then

                        mydebug.message("a", "auth.auth.Checking Real Time Passcode", "")
                        Mode = eMode.REALTIME
                        ' Real-time data is "R", the six-character code, a five-digit day count
                        ' and an HHmmss time. checksessionkey must first match the session key the
                        ' client sent back.
                        If checksessionkey(sLdapPasscodes, sSessionKey) = False Then
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bUpdateUser = True
                            GoTo pinbad
                        End If
                        Groups(1) = sLdapPasscodes.Substring(1, 6)
                        Dim strdatese As String = sLdapPasscodes.Substring(12, 6)
                        Dim strdaysse As String = sLdapPasscodes.Substring(7, 5)
                        If Groups(1) <> "######" And Groups(1) = sPasscode_nopin Then
                            mydebug.message("a", "auth.auth.Passcode Checked Out OK", "")
                            Dim currenttime As New Date
                            currenttime = Date.UtcNow
                            mydebug.message("a", "auth.auth.Current Time=" + currenttime.ToString, "")

                            ' The issue time is the day count plus the stored time, compared with
                            ' UtcNow, so the stored time is UTC. A day count of "00010" and a time
                            ' of "143000" mean the code was issued at 14:30:00 ten days after the
                            ' base. With an iRealTimeExpire of 5 it is accepted until 14:35:00.
                            Dim storedtime As New Date(2000, 1, 1, CInt(strdatese.Substring(0, 2)), CInt(strdatese.Substring(2, 2)), CInt(strdatese.Substring(4, 2)))
                            storedtime = storedtime.AddDays(CDbl(strdaysse))
                            mydebug.message("a", "auth.auth.Stored Time=" + storedtime.ToString, "")
                            Dim storedtimeplustimeout As Date
                            storedtimeplustimeout = storedtime.AddMinutes(envm.iRealTimeExpire)
                            mydebug.message("a", "auth.auth.Stored Time Plus Timeout=" + storedtimeplustimeout.ToString, "")
                            If currenttime < storedtimeplustimeout Then
                                mydebug.message("a", "auth.auth.Passcode OK", "")
                                ' Acceptance is logged here only with PIN-first. The accepted code
                                ' becomes sPasscodeToLock for updateuser, and no new code is sent.
                                If envm.bRealTimePINFirst = True Then
                                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                    sStatus = "OK,AUTHOK"
                                    c_ok = True
                                End If
                                bUpdateUser = True
                                bSendPasscode = False
                                sPasscodeToLock = sPasscode_nopin
                            Else
                                mydebug.message("a", "auth.auth.One Time Passcode Expired", "")
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "One Time Passcode Expired From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                sStatus = "OK,DENIED"
                                bSendPasscode = False
                                bUpdateUser = True
                                GoTo pinbad
                            End If
                        Else
                            mydebug.message("a", "auth.auth.One Time Passcode Bad", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bUpdateUser = True
                            GoTo pinbad
                        End If


                    ElseIf Left(sLdapPasscodes, 1) = "V" Then

                        mydebug.message("a", "auth.auth.Checking Voice Call Passcode", "")
                        Mode = eMode.VOICECALL
                        ' The voice session key is checked against the first 18 characters of the
                        ' data. The same span names the response file, which is "SE" plus the
                        ' SHA-1 of that span with AppEnvironment.sKey.
                        If checksessionkey(Left(sLdapPasscodes, 18), sSessionKey) = False Then
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bUpdateUser = True
                            GoTo pinbad
                        End If
                        sPasscode_nopin = ""
                        Dim sTokenID As String = "SE" & oCrypt.HashSha1(Left(sLdapPasscodes, 18) & AppEnvironment.sKey)
                        mydebug.message("a", "auth.auth.Hash of Existing Stored SessionKey=" & sTokenID, "")
                        Dim sResponseFile As String = AppEnvironment.sDirData & "\GATEWAYRESPONCE\" & sTokenID
                        mydebug.message("a", "auth.auth.############# Checking for response file " & sResponseFile, "")
                        Dim bTimeOut As Boolean = True

                        ' The method makes up to 30 one-second polls for the response file,
                        ' holding the calling thread for about 30 seconds at most, and denies on
                        ' timeout.
                        For sl = 1 To 30
                            If System.IO.File.Exists(sResponseFile) = True Then
                                bTimeOut = False
                                Exit For
                            End If
                            Thread.Sleep(1000)
                        Next
                        mydebug.message("a", "auth.auth.TimeOut=" + CStr(bTimeOut), "")
                        If bTimeOut = True Then
                            mydebug.message("a", "auth.auth.One Time Passcode Expired", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Voice Call No Response From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bUpdateUser = True
                            GoTo pinbad
                        Else
                            ' The file is decrypted with AppEnvironment.sKey and must start with
                            ' "FLAG". Anything else is treated as undecryptable, deleted and
                            ' denied.
                            Dim data As String = getfile(sResponseFile)
                            Dim decrypted As String = oCrypt.Decrypt(data, AppEnvironment.sKey) 'this is to protect the file during transportation, decrypt it
                            If Left(decrypted, 4) <> "FLAG" Then
                                mydebug.message("a", "auth.auth.Failed to Decrypt the respone file, deleting", "")

                                log.Add(AuditLog.MessageType.Warning, "System", "Failed to Decrypt Request File " & sResponseFile & " Deleting", AuditLog.AlertType.None)
                                System.IO.File.Delete(sResponseFile)
                                sStatus = "OK,DENIED"
                                bSendPasscode = False
                                bUpdateUser = True
                                GoTo pinbad

                            Else
                                ' The first three lines of the decrypted file each carry a value
                                ' after the first space: the flag, the message state and the keyed
                                ' DTMF digits, for example "DTMF 123456". A line without a space
                                ' is kept whole. Only the digits are compared, and the file is
                                ' deleted before the comparison.
                                Dim sLineArray() As String = Split(decrypted, vbCrLf)
                                Dim sstatusline As String = sLineArray(0)
                                sstatusline = Mid(sstatusline, InStr(sstatusline, " ") + 1)
                                Dim sDTMF As String
                                Dim sMessageState As String = sLineArray(1)
                                sMessageState = Mid(sMessageState, InStr(sMessageState, " ") + 1)
                                sDTMF = sLineArray(2)
                                sDTMF = Mid(sDTMF, InStr(sDTMF, " ") + 1)
                                sDTMF = sDTMF.Trim

                                mydebug.message("a", "auth.auth.FLAG=" + sstatusline, "")
                                mydebug.message("a", "auth.auth.STATUS=" + sMessageState, "")
                                mydebug.message("a", "auth.auth.DTMF=********", "")
                                System.IO.File.Delete(sResponseFile)
                                Groups(1) = ""
                                Groups(1) = sLdapPasscodes.Substring(1, 6)
                                Dim strdatese As String = sLdapPasscodes.Substring(12, 6)
                                Dim strdaysse As String = sLdapPasscodes.Substring(7, 5)
                                mydebug.message("a", "auth.auth.Stored Passcode=********", "")
                                If Groups(1) <> "######" And Groups(1) = sDTMF Then
                                    mydebug.message("a", "auth.auth.Passcode Checked Out OK", "")
                                    Dim currenttime As New Date
                                    currenttime = Date.UtcNow
                                    mydebug.message("a", "auth.auth.Current Time=" + currenttime.ToString, "")
                                    Dim storedtime As New Date(2000, 1, 1, CInt(strdatese.Substring(0, 2)), CInt(strdatese.Substring(2, 2)), CInt(strdatese.Substring(4, 2)))
                                    storedtime = storedtime.AddDays(CDbl(strdaysse))
                                    mydebug.message("a", "auth.auth.Stored Time=" + storedtime.ToString, "")
                                    Dim storedtimeplustimeout As Date
                                    ' This is the same window test as for real-time codes, but
                                    ' with iVoiceCallExpire minutes.
                                    storedtimeplustimeout = storedtime.AddMinutes(envm.iVoiceCallExpire)
                                    mydebug.message("a", "auth.auth.Stored Time Plus Timeout=" + storedtimeplustimeout.ToString, "")
                                    If currenttime < storedtimeplustimeout Then
                                        mydebug.message("a", "auth.auth.Passcode OK", "")
                                        If envm.bRealTimePINFirst = True Then
                                            sStatus = "OK,AUTHOK"
                                            c_ok = True
                                        End If
                                        bUpdateUser = True
                                        bSendPasscode = False
                                        sPasscodeToLock = sPasscode_nopin
                                    Else
                                        mydebug.message("a", "auth.auth.One Time Passcode Expired", "")
                                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "One Time Passcode Expired From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                        sStatus = "OK,DENIED"
                                        bSendPasscode = False
                                        bUpdateUser = True
                                        GoTo pinbad

                                    End If
                                Else
                                    mydebug.message("a", "auth.auth.One Time Passcode Bad", "")
                                    log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                    sStatus = "OK,DENIED"
                                    bSendPasscode = False
                                    bUpdateUser = True
                                    GoTo pinbad
                                End If
                            End If
                        End If


                    ElseIf Left(sLdapPasscodes, 1) = "S" Then
                        mydebug.message("a", "auth.auth.Checking Soft Token", "")


                        ' An entry of just "#", with OneSwipe online allowed and no -nopush
                        ' suffix, asks for a push approval. If PushCheck returns True the request
                        ' is accepted at softtokenok. If it returns False with bIsRealTime still
                        ' False the request is denied, and with bIsRealTime True the normal
                        ' soft-token check runs.
                        If envm.bOneSwipeAllowOnLine = True AndAlso sPasscode_nopin = "#" AndAlso p_nopush = False Then
                            'use soft token master and flag soft token as rt type
                            Dim bIsRealTime As Boolean = False
                            If PushCheck(sLdapPasscodes, bIsRealTime) Then
                                bPushed = True
                                GoTo softtokenok
                            End If
                            If bIsRealTime = False Then
                                GoTo pinbad
                            End If
                            'PushCheck detected that user is offline
                            'Do normal checking and remember to book a packet of hashes
                        End If

' softtokencheck is entered again from the NFC next-code step below, with the second NFC code and
' a freshly built session key.
softtokencheck:
                        Mode = eMode.SOFTTOKEN
                        softtoken.bAllowNextToken = True
                        softtoken.sPasscodes = sLdapPasscodes
                        sResultAuth = softtoken.GetInfo
                        If Left(sResultAuth, 2) = "OK" Then
                            ' A session key containing "=" answers an earlier next-code request,
                            ' and the number after "=" is restored as the last auth count. The key
                            ' must match one rebuilt from the passcode data with that count, so a
                            ' changed count fails the check. A non-numeric count makes CUInt raise
                            ' an error.
                            If InStr(sSessionKey, "=") > 0 Then
                                mydebug.message("a", "auth.auth.next token code check required", "")
                                softtoken.ulLastAuthCount = CUInt(Mid(sSessionKey, InStr(sSessionKey, "=") + 1))
                                mydebug.message("a", "auth.auth.last auth count set to " & softtoken.ulLastAuthCount, "")
                                If checksessionkey(sLdapPasscodes & "=" & softtoken.ulLastAuthCount, sSessionKey) = False Then
                                    sStatus = "OK,DENIED"
                                    bSendPasscode = False
                                    bUpdateUser = True
                                    GoTo pinbad
                                End If
                                sResultAuth = ""
                                ' Only "OK,Accepted" from checknexttoken accepts. Any other OK
                                ' reply is treated as a wrong next code, and a non-OK reply is
                                ' returned as the error status.
                                sResultAuth = softtoken.checknexttoken(sPasscode_nopin)
                                If Left(sResultAuth, 2) = "OK" Then
                                    If sResultAuth = "OK,Accepted" Then
                                        mydebug.message("a", "auth.auth.Passcode OK", "")
                                        c_ok = True
                                        bUpdateUser = True
                                        bAccessAccepted = True
                                    Else
                                        mydebug.message("a", "auth.auth.Next Token Code Incorrect", "")
                                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Next Token Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                        sStatus = "OK,DENIED"
                                        bUpdateUser = True
                                        GoTo pinbad
                                    End If
                                Else
                                    mydebug.message("a", "auth.auth.softtoken returned error " + sResultAuth, "")
                                    sStatus = sResultAuth
                                    GoTo myquit
                                End If
                            Else

                                sResultAuth = ""
                                ' checkpasscode replies "OK,Accepted" for a match and
                                ' "OK,NextToken" when a following code is needed. It replies
                                ' "OK,Denied,AlreadyUsed" for a reused code, another OK reply for
                                ' a wrong code, or an error, which is returned as the status.
                                sResultAuth = softtoken.checkpasscode(sPasscode_nopin)
                                mydebug.message("a", "auth.auth.softtoken returned " + sResultAuth, "")
                                If Left(sResultAuth, 2) = "OK" Then
                                    If sResultAuth = "OK,Accepted" Then
softtokenok:
                                        mydebug.message("a", "auth.auth.Passcode OK", "")
                                    ElseIf sResultAuth = "OK,NextToken" Then
                                        mydebug.message("a", "auth.auth.Next Token Required", "")
                                        ' For NFC entries the second code is already in hand. The
                                        ' session key is built as for a next-code reply, from the
                                        ' SHA-1 of passcode data characters 18 to 41 with "=", the
                                        ' count and seldap.sKey, and the check loops back. Other
                                        ' users get bNextTokenRequied and a session reply asking
                                        ' for the next code.
                                        If p_nfconly = True Then
                                            sPasscode_nopin = sNFCNextPasscode
                                            pinstring = sUserData.Substring(17, 24) & "=" & softtoken.ulLastAuthCount
                                            mydebug.message("a", "auth.auth.passcode data and last auth count to hash with sKey=********", "")
                                            sSessionKey = "SE" & oCrypt.HashSha1(pinstring & seldap.sKey) & "=" & softtoken.ulLastAuthCount
                                            mydebug.message("a", "auth.auth.SessionKey=" + sSessionKey, "")
                                            GoTo softtokencheck
                                        Else
                                            bNextTokenRequied = True
                                        End If

                                    ElseIf sResultAuth = "OK,Denied,AlreadyUsed" Then
                                        mydebug.message("a", "auth.auth.One Time Passcode Already Used", "")
                                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Soft Token Code Already Used Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                        sStatus = "OK,DENIED"
                                        bUpdateUser = True
                                        GoTo pinbad
                                    Else
                                        mydebug.message("a", "auth.auth.One Time Passcode Bad", "")
                                        log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Soft Token Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                                        sStatus = "OK,DENIED"
                                        bUpdateUser = True
                                        GoTo pinbad
                                    End If
                                Else
                                    sStatus = sResultAuth

                                    GoTo myquit
                                End If
                            End If
                        Else
                            mydebug.message("a", "auth.auth.softtoken returned error " + sResultAuth, "")
                            sStatus = sResultAuth
                            GoTo myquit
                        End If

                    ElseIf Left(sLdapPasscodes, 1) = "M" Then

                        ' Three-code data after "M" is split into the first six characters, the
                        ' next six and the last six of the remainder. These are the three codes
                        ' when the remainder is 18 characters.
                        Dim sTemp As String = Mid(sLdapPasscodes, 2)
                        Groups(1) = Left(sTemp, 6)
                        Groups(2) = Mid(sTemp, 7)
                        Groups(2) = Left(Groups(2), 6)
                        Groups(3) = Right(sTemp, 6)
                        If (Groups(1) <> "######" And Groups(1) = sPasscode_nopin) Or (Groups(2) <> "######" And Groups(2) = sPasscode_nopin) Or (Groups(3) <> "######" And Groups(3) = sPasscode_nopin) Then
                            mydebug.message("a", "auth.auth.Passcode OK", "")
                            Mode = eMode.THREECODES
                        Else
                            mydebug.message("a", "auth.auth.One Time Passcode Bad", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode (Three Codes) Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bUpdateUser = True
                            GoTo pinbad
                        End If
                    Else

                        ' Any other data holds plain one-time codes from its first character,
                        ' split in the same way, and a "######" slot is spent and never matches.
                        Groups(1) = Left(sLdapPasscodes, 6)
                        Groups(2) = Mid(sLdapPasscodes, 7)
                        Groups(2) = Left(Groups(2), 6)
                        Groups(3) = Right(sLdapPasscodes, 6)
                        If (Groups(1) <> "######" And Groups(1) = sPasscode_nopin) Or (Groups(2) <> "######" And Groups(2) = sPasscode_nopin) Or (Groups(3) <> "######" And Groups(3) = sPasscode_nopin) Then
                            mydebug.message("a", "auth.auth.Passcode OK", "")
                            Mode = eMode.ONETIME
                        Else
                            mydebug.message("a", "auth.auth.One Time Passcode Bad", "")
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            sStatus = "OK,DENIED"
                            bUpdateUser = True
                            GoTo pinbad
                        End If
                    End If

                End If
            End If

            ' The PIN or password check runs unless a second-phase path or a successful next-token
            ' check has already accepted the request.
            If bAccessAccepted = False Then
                Dim sResult As String = ""

                If sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then

                    mydebug.message("a", "auth.auth.Pin Source=WINDOWS", "")

                    ' The password is the entry without its passcode tail, so "Winter1!123456"
                    ' gives "Winter1!", and 44 characters are cut when the entry has at least 44.
                    ' Real-time and voice entries with PIN-first, and two-step voice entries, are
                    ' taken whole as the password.
                    If (Mode <> eMode.REALTIME And Mode <> eMode.VOICECALL) Or envm.bRealTimePINFirst = False Then
                        If bUseTwoStepAuthentication = False Or Mode <> eMode.VOICECALL Then
                            If sPasscode.Length < 7 Then
                                mydebug.message("a", "auth.auth.Ldap Password & Passcode must be at least 7 long", "")
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Too Short " & seldap.sLdapType & " Password & Passcode must be at least 7 long, try setting Authenticate passcode only in Radius settings", AuditLog.AlertType.None)
                                GoTo pinbad
                            End If
                            If sPasscode.Length >= 44 Then
                                newpin = Left(sPasscode, sPasscode.Length - 44)
                            Else
                                If sPasscode.Length > 6 Then
                                    newpin = Left(sPasscode, sPasscode.Length - 6)
                                End If
                            End If
                        Else
                            newpin = sPasscode
                        End If

                    Else
                        newpin = sPasscode
                    End If
                    sResult = ""
                    sResult = Me.seldap.authldapuser(newpin)

                    If sResult = "OK" Then
                        mydebug.message("a", "auth.auth.Pin checked out OK", "")
                        'ldap will ensure that the password part of the passcode has not been re-used

                    ElseIf sResult = "DENIED" Then

                        ' For Active Directory types a refused bind is explained from account
                        ' flags. Bit 0x2 of userAccountControl is a disabled account, bit 0x10 of
                        ' msDS-User-Account-Control-Computed a locked-out one and bit 0x800000 an
                        ' expired password. These cases raise a UserDisabled alert, and the
                        ' expired case can also set bPasswordWarning so that a code is still sent.
                        If Left(seldap.sLdapType, 2) = "AD" Then
                            Dim AccountControl As Integer = CInt(seldap.getoneproperty(UserDn, "userAccountControl"))
                            mydebug.message("a", "auth.auth.AccountControl=" & AccountControl, "")
                            Dim AccountControlComputed As Integer = CInt(seldap.getoneproperty(UserDn, "msDS-User-Account-Control-Computed"))
                            mydebug.message("a", "auth.auth.AccountControlComputed=" & AccountControlComputed, "")

                            If Convert.ToBoolean(AccountControl And &H2) Then
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, seldap.sLdapType & " Account Disabled ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.UserDisabled)
                            ElseIf Convert.ToBoolean(AccountControlComputed And &H10) Then
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, seldap.sLdapType & " Account Locked ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.UserDisabled)
                            ElseIf Convert.ToBoolean(AccountControlComputed And &H800000) Then
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Account Requires AD Password Changing ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.UserDisabled)
                                If Me.envm.bPassword_Enabled = True And sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
                                    bPasswordWarning = True
                                    bSendPasscode = True
                                    bUpdateUser = True

                                End If
                            Else
                                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect " + Me.seldap.sLdapType + " Password (Length Received=" & newpin.Length & ") ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                            End If
                        Else
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect " + Me.seldap.sLdapType + " Password (Length Received=" & newpin.Length & ") ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        End If
                        ' A wrong password does not cause day codes to be resent.
                        If Left(sLdapPasscodes, 1) = "D" Then
                            bSendPasscode = False
                        End If
                        GoTo pinbad
                    Else
                        mydebug.message("a", "auth.auth.authldapuser returned error " + sResult, "")
                        sStatus = sResult
                        GoTo myquit
                    End If

                    ' Once the password is accepted, the passcode is the last six characters of
                    ' the entry.
                    If sPasscode.Length > 6 Then
                        sPasscode_nopin = sPasscode.Substring(sPasscode.Length - 6)
                    End If

                ElseIf sPinSource = "NONE" Then
                    mydebug.message("a", "auth.auth.Pin Source=NONE, authenticating passcode only", "")

                ElseIf seldap.sLdapType = "ADAM" And Me.seldap.bLdapPasscodeOnly = True Then
                    mydebug.message("a", "auth.auth.Ldap Type=ADAM and LDapPasscodeOnly is set to True, authenticating passcode only", "")

                ElseIf seldap.sLdapType = "ADAM" And bCalledByEnrol = True And bPinBlank = True Then
                    mydebug.message("a", "auth.Ldap Type=ADAM and CalledByEnrol=True and PinBlank=True, need to enrol ADAM PIN, authenticating passcode only", "")

                Else
                    pinstring = Mid(sUserData, 3)
                    pinstring = Left(pinstring, iPinLength)
                    mydebug.message("a", "auth.auth.Pin Source=LORVILIN, data from Ldap=********", "")

                    Dim newpin1 As String
                    ' The PIN is normally the first iPinLength characters. When the PIN goes first
                    ' for real-time or two-step, and always for voice, the whole entry is the PIN.
                    ' The log tells a wrong PIN from a wrong length by the configured PIN length.
                    If (Mode = eMode.REALTIME And envm.bRealTimePINFirst = True) Or (bUseTwoStepAuthentication = True And envm.bRealTimePINFirst = True) Or Mode = eMode.VOICECALL Then

                        newpin1 = sPasscode
                    Else
                        newpin1 = Left(sPasscode, iPinLength)
                    End If

                    If newpin1 = pinstring Then
                        newpin = pinstring
                        mydebug.message("a", "auth.auth.Pin checked out OK", "")
                    Else
                        If newpin1.Length = envm.iPinLength Then
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect PIN ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        Else
                            log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Incorrect PIN Length Received " & newpin1.Length & " Should Be " & envm.iPinLength & " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        End If

                        If Left(sLdapPasscodes, 1) = "D" Then
                            bSendPasscode = False
                        End If
                        GoTo pinbad

                    End If


                    ' If no passcode was split off earlier, the PIN prefix is removed now when
                    ' PIN-first is off and the mode is not real-time, or under two-step. Otherwise
                    ' the whole entry is used.
                    If sPasscode_nopin = "" Then
                        If Mode <> eMode.REALTIME And envm.bRealTimePINFirst = False Or (bUseTwoStepAuthentication = True And envm.bRealTimePINFirst = False) Then
                            sPasscode_nopin = Mid(sPasscode, iPinLength + 1)
                        Else
                            sPasscode_nopin = sPasscode
                        End If
                    End If
                    mydebug.message("a", "auth.auth.sPasscode_nopin=********", "")
                End If
            End If
            ' The acceptance is logged by code type. In the first step of two-step authentication
            ' logpin is called in place of the acceptance line. Static, day, temporary and
            ' soft-token codes are not resent.
            If bYubikeyOK = True Then
                log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Yubikey Serial " + sSerialNumber + " From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                bSendPasscode = False
            ElseIf Left(sLdapPasscodes, 2) = "PW" Then
                If bUseTwoStepAuthentication = False Or bAccessAccepted = True Then
                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Static Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                Else
                    logpin()
                End If
                bSendPasscode = False
            ElseIf Left(sLdapPasscodes, 1) = "D" Then
                If bUseTwoStepAuthentication = False Or bAccessAccepted = True Then
                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Day Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                Else
                    logpin()
                End If
                bSendPasscode = False
            ElseIf Left(sLdapPasscodes, 1) = "T" Then
                If bUseTwoStepAuthentication = False Or bAccessAccepted = True Then
                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Tmp Static Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                Else
                    logpin()
                End If
                bSendPasscode = False
            ElseIf Left(sLdapPasscodes, 1) = "R" Then
                If bRealTimePostChallenge = False Then
                    If envm.bRealTimePINFirst = True Then
                        logpin()
                    End If
                Else
                    If envm.bRealTimePINFirst = False Then
                        log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    End If
                End If
            ElseIf Left(sLdapPasscodes, 1) = "V" Then
                If bRealTimePostChallenge = False Then
                    logpin()
                    bHideEntryBox = True
                Else
                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Voice Call One Time Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                End If
            ElseIf Left(sLdapPasscodes, 1) = "S" Then

                If bUseTwoStepAuthentication = False Or bAccessAccepted = True Then
                    If bPushed = False Then
                        log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Soft Token From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                        If envm.bOneSwipeAllowOnLine = True Then
                            mydebug.message("a", "auth.auth.clearing SEB and SEC", "")
                            ' After a normal soft-token acceptance with OneSwipe online, two
                            ' fields of the second LDAP attribute, named SEB and SEC in the debug
                            ' log, are cleared.
                            seldap.settwopropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False)
                        End If
                    End If
                Else
                    logpin()
                    'We are doing 2 step auth, lets see if we need to change 2nd step
                    'NFC FIRST
                    If p_nfconly = True Then
                        ' NFC entries finish both steps in one request. The first NFC code becomes
                        ' the passcode, two-step is turned off and the PIN is marked accepted,
                        ' then control returns to checkpasscode to verify the codes.
                        sPasscode_nopin = sNFCPasscode1

                        bUseTwoStepAuthentication = False
                        bAccessAccepted = True
                        mydebug.message("NFCOnly detected so setting use two step to false and jumping to checkpasscode")
                        GoTo checkpasscode
                    End If
                    'end of NFC FIRST

                    If envm.bOneSwipeAllowOnLine = True And p_nopush = False Then
                        ' A successful push accepts at once. Setting bRealTimePostChallenge stops
                        ' the session-key rewrite at endauth from replacing the AUTHOK status. If
                        ' the user is offline, bPushTimedOut is set and the normal two-step
                        ' session reply follows.
                        If PushInit(sLdapPasscodes) = True Then

                            Dim bIsRealTime As Boolean = False
                            If PushCheck(sLdapPasscodes, bIsRealTime) Then
                                c_ok = True
                                sStatus = "OK,AUTHOK"
                                bUpdateUser = True
                                bRealTimePostChallenge = True  'I know this is a hack, but it actually means good
                                'We succeded, so set good, and set bRealTimeChallenge = true so that if the next passcode entry is correct we accept
                                'failing bRealTimePostChallenge happens if the next passcode is correct but you are using gateways,
                                'and the first time is denied
                            Else
                                If bIsRealTime = False Then
                                    GoTo pinbad

                                Else
                                    'PushCheck detected that user is offline
                                    'Do normal checking and remember to book a packet of hashes
                                    bPushTimedOut = True

                                End If

                            End If

                        End If
                    Else
                        mydebug.message("a", "auth.auth.bOneSwipeAllowOnLine set to False skipping OneSwipe Online", "")
                    End If

                End If
                bSendPasscode = False
            ElseIf Left(sLdapPasscodes, 1) = "M" Then
                If bUseTwoStepAuthentication = False Or bAccessAccepted = True Then
                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode (Three Codes) From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                    ' The matched one-time code is handed to updateuser as the code to lock.
                    sPasscodeToLock = sPasscode_nopin
                    mydebug.message("a", "auth.auth.sPasscodeToLock=********", "")
                Else
                    logpin()
                    bSendPasscode = False

                End If
            Else
                If bUseTwoStepAuthentication = False Or bAccessAccepted = True Then
                    log.Add(AuditLog.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)

                    sPasscodeToLock = sPasscode_nopin
                    mydebug.message("a", "auth.auth.sPasscodeToLock=********", "")
                Else
                    logpin()
                    bSendPasscode = False

                End If
            End If

            ' Reaching this point means this phase succeeded. The status may still become a
            ' session reply below or at endauth.
            c_ok = True
            sStatus = "OK,AUTHOK"
            bUpdateUser = True

            ' First-phase real-time and voice requests go straight to endauth with bSendPasscode
            ' True, so updateuser sends the code. The status there becomes "OK,SESSION," plus the
            ' new session key.
            If Left(sLdapPasscodes, 1) = "R" And bRealTimePostChallenge = False Then
                mydebug.message("a", "auth.auth.Real time auth set, this is the first communication, skipping passcode check", "")
                sStatus = "OK,AUTHOK"
                bUpdateUser = True
                c_ok = True
                bSendPasscode = True
                GoTo endauth
            End If


            If Left(sLdapPasscodes, 1) = "V" And bRealTimePostChallenge = False Then
                mydebug.message("a", "auth.auth.Voice Call auth set, this is the first communication, skipping passcode check", "")
                sStatus = "OK,AUTHOK"
                bUpdateUser = True
                c_ok = True
                bSendPasscode = True
                GoTo endauth
            End If

            mydebug.message("a", "auth.auth.bSendPasscode=" & bSendPasscode, "")

            ' A soft token that needs its next code gets a session key of "SE", then the SHA-1 of
            ' passcode data characters 18 to 41 with "=", the count and seldap.sKey, then "=" and
            ' the count again. The reply asks for the next code and skips updateuser.
            If bNextTokenRequied = True Then
                pinstring = sUserData.Substring(17, 24) & "=" & softtoken.ulLastAuthCount
                mydebug.message("a", "auth.auth.passcode data and last auth count to hash with sKey=********", "")
                sNewSessionKey = "SE" & oCrypt.HashSha1(pinstring & seldap.sKey) & "=" & softtoken.ulLastAuthCount
                mydebug.message("a", "auth.auth.SessionKey=" + sNewSessionKey, "")
                log.Add(AuditLog.MessageType.Information, sUserIDFQ, "Next Token Code Required From Soft Token ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                sStatus = "OK,SESSION," + sNewSessionKey
                sReplyMessage = "Enter Next Code"
                GoTo myquit
            End If

            Dim sOfflineStatus As String
            Dim sAccountType As String
            ' Character 2 of the record, converted to a number for these tests, adds the account
            ' type: 1 or 3 gives ADMIN, 4 or 5 HELPDESK, 6 or 7 CONFIG, 8 or 9 LOG, and anything
            ' else NONE. An example result is "OK,AUTHOK,ADMIN". The two digits of each pair
            ' differ only in the offline flag.
            sOfflineStatus = Mid(sUserData, 2)
            sOfflineStatus = Left(sOfflineStatus, 1)
            mydebug.message("a", "auth.auth.Admin / Offline Status=" & sOfflineStatus, "")
            If sOfflineStatus = 1 Or sOfflineStatus = 3 Then
                sAccountType = "ADMIN"
            ElseIf sOfflineStatus = 4 Or sOfflineStatus = 5 Then
                sAccountType = "HELPDESK"
            ElseIf sOfflineStatus = 6 Or sOfflineStatus = 7 Then
                sAccountType = "CONFIG"
            ElseIf sOfflineStatus = 8 Or sOfflineStatus = 9 Then
                sAccountType = "LOG"
            Else
                sAccountType = "NONE"
            End If
            sStatus = sStatus & "," & sAccountType
            GoTo endauth
' pinbad denies the request but still updates the user record. Static, temporary, real-time and
' voice codes are not resent, and nothing is sent in a two-step first phase. The exception is an
' expired Windows password with a known mobile, which forces a send.
pinbad:
            mydebug.message("a", "auth.auth.Pin Bad", "")
            sStatus = "OK,DENIED"
            bUpdateUser = True
            If Left(sLdapPasscodes, 2) = "PW" Or Left(sLdapPasscodes, 1) = "T" Or Left(sLdapPasscodes, 1) = "R" Or Left(sLdapPasscodes, 1) = "V" Then
                bSendPasscode = False
            End If

            If bUseTwoStepAuthentication = True And bAccessAccepted = False Then
                bSendPasscode = False
            End If

            If bPasswordWarning = True And (sMobile <> "" And sMobile <> "User Enrol") Then
                bSendPasscode = True
            End If

            ' A failed soft-token attempt with OneSwipe online clears the same SEB and SEC fields
            ' as a success does.
            If Left(sLdapPasscodes, 1) = "S" Then
                If envm.bOneSwipeAllowOnLine = True Then
                    mydebug.message("a", "auth.auth.clearing SEB and SEC", "")
                    seldap.settwopropertymulti(UserDn, seldap.sLdapAttribute2, 11, "", False, 12, "", False)
                End If
            End If
        Else
            ' Disabled users are denied without calling updateuser, so their record is left as it
            ' is.
            If Left(sUserData, 1) = "2" Then
                mydebug.message("a", "auth.auth.User is disabled as ICE is not enabled", "")
                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login Request From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Rejected As ICE Users are not enabled", AuditLog.AlertType.None)
            Else
                mydebug.message("a", "auth.auth.User is disabled", "")
                log.Add(AuditLog.MessageType.AccessDeniad, sUserIDFQ, "Login Request From Client IP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Rejected As User is Disabled", AuditLog.AlertType.None)
            End If
            sStatus = "OK,DENIED"
        End If

endauth:

        ' updateuser receives the record, the success flag, whether to send a code, the
        ' destination and the code to lock, and an "ERR," reply replaces the status.
        If bUpdateUser = True Then

            sResultAuth = ""
            sResultAuth = updateuser(sUserData, c_ok, bSendPasscode, sMobile, sPasscodeToLock)
            If Left(sResultAuth, 4) = "ERR," Then
                sStatus = sResultAuth
            End If


            ' A successful first phase of real-time, voice or two-step authentication returns
            ' "OK,SESSION," plus sNewSessionKey in place of the AUTHOK status, so the client must
            ' come back with the code.
            If (Left(sLdapPasscodes, 1) = "R" And bRealTimePostChallenge = False And c_ok = True) Or bUseTwoStepAuthentication = True And bRealTimePostChallenge = False And c_ok = True Or (Left(sLdapPasscodes, 1) = "V" And bRealTimePostChallenge = False And c_ok = True) Then
                mydebug.message("a", "auth.auth.SessionKey=" + sNewSessionKey, "")
                sStatus = "OK,SESSION," + sNewSessionKey
            End If

        End If
' myquit is the common exit, where the status is logged and returned.
myquit:
        mydebug.message("a", "auth.auth.returning " + sStatus, "")
        Authenticate = sStatus
        Exit Function
' Err.Number is non-zero whenever an error brought control here, so the ERR status and its
' description are returned.
errhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.auth.---------- WARNING ERROR " & Err.Description, "")
            sStatus = "ERR," & Err.Description
            Authenticate = sStatus
        End If
        Exit Function
    End Function

End Class
