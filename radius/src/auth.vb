Imports System.Threading

Partial Friend Class auth

    Friend Function auth() As String
        ' Any runtime error below jumps to ErrHandler, which turns it into an "ERR,<description>"
        ' return. This covers a Substring past the end of a short sUserData, a CInt, CLng, CDbl or
        ' CUInt of non-numeric directory data, and a missing line in a gateway response file.
        ' Callers therefore get a status string, never an exception.
        On Error GoTo ErrHandler

        mydebug.message("a", "auth.auth.Called")

        Dim sEnteredPasscode As String
        Dim eGatewayCheck As secommon.Gateway_To_Check
        Dim sYubikeySerial As String
        Dim bPushOK As Boolean
        Dim bSave As Boolean
        Dim sAdminStatus As String
        ' bPasscodeOK starts False and is the gate for the updateuser call in CompileOutput, not a
        ' plain success flag. Most deny paths for managed users set it True, so the user record is
        ' still passed to updateuser after a wrong code. The unmanaged-user and disabled-user
        ' paths never set it, so no update happens for them.
        Dim bPasscodeOK As Boolean
        ' sPasscodeToLock is handed to updateuser at the end. It is filled only by a successful
        ' real-time or voice code check and by the accept paths of the three-code types (M and the
        ' default). Every other path leaves it empty.
        Dim sPasscodeToLock As String
        ' bSendPasscode is the send request passed to updateuser. It starts True, so any path that
        ' never clears it asks for a new code. Static codes, tokens, soft tokens and most denials
        ' switch it off, while first-phase real-time and voice logins switch it back on.
        Dim bSendPasscode As Boolean
        Dim bNoPasscodeEntered As Boolean
        Dim bUseTwoStepAuthenticationNFC As Boolean
        Dim sNextPasscode As String
        Dim sFirstPasscode As String
        ' After the ReDim below, sDayCode holds up to three six-character stored codes in indices
        ' 1 to 3. A slot holding "######" is a placeholder that is never accepted, because every
        ' comparison checks for it before matching the entered value.
        Dim sDayCode() As String
        Dim bSkipCheckPin As Boolean
        Dim sTempData As String
        Dim iLoopCounter As Short
        Dim iCharIndex As Short
        Dim sUserIDStatus As String
        Dim sThirdPartyRadiusReply As String
        Dim sEnteredPIN As String
        Dim sStaticPasscode As String
        Dim sPinNotSet As String

        ' These starting values define what happens when a path never touches a variable. With no
        ' change, the request is neither saved nor sent, and the updateuser step is skipped.
        bSave = False
        bPasscodeOK = False
        sPasscodeToLock = ""
        bSendPasscode = True
        bNoPasscodeEntered = False
        bUseTwoStepAuthenticationNFC = False
        sNextPasscode = ""
        sFirstPasscode = ""

        ' init must succeed before any request state is used. On failure the method leaves through
        ' Err_Renamed with whatever sStatus holds at that point.
        If Not init() Then GoTo Err_Renamed

        ' The suffix is matched case-insensitively and cut off, and the flag later blocks the push
        ' attempts in the soft token paths. The "-nopush" check runs before the "-nfconly" check,
        ' so both work only in the order "-nfconly-nopush". For example,
        ' "x111111222222-nfconly-nopush" sets both flags, while "-nopush-nfconly" leaves "-nopush"
        ' inside the passcode.
        If Right(sPasscode.ToLower, 7) = "-nopush" Then
            mydebug.message("a", "auth.auth.-nopush found on the end of passcode, stripping and setting nopush flag")
            bNoPasscodeEntered = True
            sPasscode = Left(sPasscode, sPasscode.Length - 7)
        End If
        ' "-nfconly" turns on two-step mode for this request and splits the last 12 remaining
        ' characters into two six-character codes. Worked example: "pin1111111222222-nfconly"
        ' loses its suffix, its last 12 characters "111111222222" give sFirstPasscode "111111" and
        ' sNextPasscode "222222", and sPasscode becomes "pin1". Fewer than 12 characters left
        ' raises an error through Left with a negative length.
        If Right(sPasscode.ToLower, 8) = "-nfconly" Then
            mydebug.message("a", "auth.auth.-nfconly found on the end of passcode, stripping and setting nfconly flag")
            bUseTwoStepAuthenticationNFC = True
            bUseTwoStepAuthentication = True
            sPasscode = Left(sPasscode, sPasscode.Length - 8)
            Dim sTwoStepAuthenticationCombined As String
            sTwoStepAuthenticationCombined = Right(sPasscode, 12)
            sPasscode = Left(sPasscode, sPasscode.Length - 12)
            sNextPasscode = Right(sTwoStepAuthenticationCombined, 6)
            sFirstPasscode = Left(sTwoStepAuthenticationCombined, 6)

            ' Only asterisks matching the password length are logged, so the length is visible in
            ' debug output but the text is not.
            mydebug.message("a", "auth.auth.sPassword=", New String("*"c, sPasscode.Length))
            mydebug.message("a", "auth.auth.sFirstPasscode=********")
            mydebug.message("a", "auth.auth.sNextPasscode=********")
        End If

        Dim sDomain As String
        ' A domain reply starting "ERR" is logged as an access denial and becomes the returned
        ' status through Err_Renamed. Nothing later runs.
        sDomain = getusersdomain(sUserID, sDefaultDomainNumber)
        If Left(sDomain, 3) = "ERR" Then
            log.Add(log.MessageType.AccessDeniad, sUserID, sDomain & " RemoteID=" & sRemoteID, log.AlertType.None)
            sStatus = sDomain
            GoTo Err_Renamed
        End If

        If sLdapType = "OpenLDAP" Then
            If InStr(sUserID, "\") > 0 Then
                sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                seldap.sUserID = sUserID
                mydebug.message("a", "auth.auth.UserID updated to " & sUserID)
            End If
        End If

        mydebug.message("a", "auth.auth.sDomainNumber=" & sDomainNumber)
        mydebug.message("a", "auth.auth.sUserID=" & sUserID)

        ' In SaaS mode, domain number "1" skips the license check; every other domain must pass
        ' license.checklic first.
        If (env.bSAASEnabled And sDomainNumber = "1") Then
            mydebug.message("a", "auth.auth.Special User Found Switching to it")
        Else
            mydebug.message("a", "auth.init.checking license for expired trial")
            If Not license.checklic(env.sKey, sDomainNumber) Then
                mydebug.message("a", "auth.init.checklic returned false, message=" & license.sWarning)
                log.Add(log.MessageType.Warning, "N/A", license.sWarning, log.AlertType.None)
                sStatus = "ERR," & license.sWarning
                ' This exit returns the text "False" (CStr of the Boolean) instead of going
                ' through Err_Renamed. The caller therefore receives "False", while the "ERR,"
                ' license message stays only in sStatus.
                Return CStr(False)
            End If
        End If

        ' Enrolment calls always admit ICE users. Other calls take the setting from the local
        ' admin record, and it decides below whether a user whose status character is "2" may
        ' continue.
        If bCalledByEnrol Then
            bIceEnabled = True
            mydebug.message("a", "auth.auth.Allowing ICE users to authenticate for Enrolment")
        Else
            Dim localAdmin0 As seldap.LocalAdmin0
            localAdmin0 = seldap.GetLocalAdmin0()
            bIceEnabled = localAdmin0.bIceEnabled
        End If

        mydebug.message("a", "auth.auth.bICEEnabled=" & CStr(bIceEnabled))
        ' getldapuser reads the user named in seldap.sUserID, so that must be set first. Its reply
        ' has three meanings: an empty string means an unmanaged user, an "ERR," prefix means a
        ' lookup failure, and anything else is the packed user record read by fixed character
        ' positions below.
        seldap.sUserID = sUserID
        sUserData = seldap.getldapuser()
        ' The domain's configuration is loaded before any envm value is read. A PIN source already
        ' set on this object takes priority over the configured one. A passcode-only directory
        ' forces "NONE" in every case, overriding both.
        envm.getconfig(sDomainNumber)
        If sPinSource = "" Then
            sPinSource = envm.sPinSource
        End If
        If seldap.bLdapPasscodeOnly Then
            sPinSource = "NONE"
        End If
        sUserIDFQ = sUserID
        Dim sTemp As String
        If InStr(sUserIDFQ, "\") > 0 Then
            sUserIDFQ = Mid(sUserIDFQ, InStr(sUserIDFQ, "\") + 1)
            sUserIDFQ = sUserIDFQ & "@" & seldap.getdomainname(seldap.sDomainNumber)
        End If
        If InStr(sUserIDFQ, "@") = 0 Then
            sUserIDFQ = sUserIDFQ & "@" & seldap.getdomainname(seldap.sDomainNumber)
        Else
            sTemp = Left(sUserIDFQ, InStr(sUserIDFQ, "@") - 1)
            sUserIDFQ = sTemp & "@" & seldap.getdomainname(seldap.sDomainNumber)
        End If

        Dim sRequestDomain As String
        sRequestDomain = seldap.getdomainname(seldap.sDomainNumber)

        ' An empty allow-list admits every domain. Otherwise the test is a substring search of the
        ' list text, so a list "a.local,b.local" admits the request domain "b.local".
        If sTheseDomainsOnly = "" Or InStr(sTheseDomainsOnly, sRequestDomain) > 0 Then
            mydebug.message("a", "auth.auth.this domain is allowed")
        Else
            mydebug.message("a", "auth.auth.this domain is not allowed")
            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "The Domain " & sRequestDomain & " is not allowed try changing Radius settings RemoteID=" & sRemoteID, log.AlertType.None)
            sStatus = "ERR, The Domain " & sRequestDomain & " is not allowed try changing Radius settings"
            GoTo Err_Renamed
        End If

        mydebug.message("a", "auth.auth.seldap.sDN=" & seldap.sDN)
        mydebug.message("a", "auth.auth.seldap.sLdapAdminUser=" & seldap.sLdapAdminUser)

        ' The directory account configured for administration is refused as a login identity. The
        ' check runs only when getldapuser found a DN.
        If seldap.sDN <> "" Then
            If seldap.sDN = seldap.sLdapAdminUser Then
                mydebug.message("a", "auth.auth.this is the lorvilin admin account!")
                log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "The LorviLin administration account can not be used for authentication RemoteID=" & sRemoteID, log.AlertType.None)
                sStatus = "ERR, the LorviLin administration account can not be used for authentication"
                GoTo Err_Renamed
            End If
        End If

        ' The DN found by getldapuser is copied before the error check, and every later property
        ' read, password check and attribute update uses this copy.
        sDN = seldap.sDN
        If Left(sUserData, 4) = "ERR," Then
            mydebug.message("a", "auth.auth.getldapuser returned " & sUserData)
            sStatus = sUserData
            GoTo Err_Renamed
        End If

        ' sMobile is what updateuser receives at the end. The group-deploy enrol branch below may
        ' replace it with a fresh mobile value or an "EMAIL"-prefixed address.
        sMobile = seldap.sMobile
        ' ReDim creates indices 0 to 3. Only 1 to 3 are filled, by the day code, real-time, voice,
        ' three-code and default checks.
        ReDim sDayCode(3)
        bSkipCheckPin = False

        ' An unmanaged user is tried in a fixed order. First comes the third-party RADIUS server,
        ' if enabled. Next comes the directory password, if enabled, not an enrolment call and a
        ' DN exists. Otherwise the request is denied. No branch here sets bPasscodeOK, so
        ' CompileOutput never calls updateuser for these users.
        If sUserData = "" Then
            mydebug.message("a", "auth.auth.user is unmanaged")
            If envm.bAuthUnmanagedUsersRadius Then
                mydebug.message("a", "auth.auth.passing authentication to back end third party radius server")
                Dim sUserName As String
                sUserName = sUserID
                ' With stripping on, only the part before the first "@" is forwarded, e.g.
                ' "user1@corp" becomes "user1". A "DOMAIN\name" form is forwarded unchanged.
                If envm.bAuthUnmanagedStripDomain Then
                    If InStr(sUserName, "@") > 0 Then
                        sUserName = Left(sUserName, InStr(sUserName, "@") - 1)
                    End If
                End If
                ' A new client is filled per request. The extra RADIUS attribute bytes are copied
                ' into its own array and the incoming state is passed along, so the forwarded
                ' request carries them. The shared secret is stored encrypted and is decrypted
                ' with env.sKey just before use.
                Dim seradius As New seradius
                seradius.sEncoding = env.sRadiusStringEncoding
                seradius.bytRadiusAttOther = New Byte(bytRadiusAttOther.Length - 1) {}
                bytRadiusAttOther.CopyTo(seradius.bytRadiusAttOther, 0)
                seradius.sPassState = sPassState
                seradius.sServerAddress = envm.sThirdPartyRadiusServer1
                seradius.iPort = envm.iThirdPartyRadiusPort1
                seradius.sSharedSecret = aes.DecryptStrStr(envm.sThirdPartyRadiusSecret1, env.sKey, True)
                seradius.iTimeout = envm.iThirdPartyRadiusTimeout1

                sThirdPartyRadiusReply = ""
                sThirdPartyRadiusReply = seradius.Send(sUserName, sPasscode)
                ' Failover to the second server happens only on the exact reply "ERR,Connection
                ' Timed Out" and only when a second server is configured. Any other error from the
                ' first server is reported without a retry.
                If sThirdPartyRadiusReply = "ERR,Connection Timed Out" And envm.sThirdPartyRadiusServer2 <> "" Then
                    seradius.sServerAddress = envm.sThirdPartyRadiusServer2
                    seradius.iPort = envm.iThirdPartyRadiusPort2
                    seradius.sSharedSecret = aes.DecryptStrStr(envm.sThirdPartyRadiusSecret2, env.sKey, True)
                    seradius.iTimeout = envm.iThirdPartyRadiusTimeout2
                    sThirdPartyRadiusReply = ""
                    sThirdPartyRadiusReply = seradius.Send(sUserName, sPasscode)
                End If

                ' The forwarded reply is mapped to this method's status strings. Accept gives
                ' "OK,AUTHOK". Challenge gives "OK,SESSION,<state>", with the server's reply
                ' message passed on for the client. Denied gives "OK,DENIED". Any other text is
                ' returned with the server address appended.
                If sThirdPartyRadiusReply = "OK,Access Accepted" Then
                    mydebug.message("a", "auth.auth.third party radius server returned OK,Access Accepted")
                    log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " & seradius.sServerAddress & " Returned Access Accepted ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    sStatus = "OK,AUTHOK"
                ElseIf sThirdPartyRadiusReply = "OK,Access Challange" Then
                    mydebug.message("a", "auth.auth.third party radius server returned OK,Access Challange")
                    log.Add(log.MessageType.Information, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " & seradius.sServerAddress & " Returned Access Challange Message=" & seradius.sReplyMessage & " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    mydebug.message("a", "auth.auth.State (SessionKey) Returned from Radius=" & seradius.sState)
                    mydebug.message("a", "auth.auth.Reply Message Returned from Radius=" & seradius.sReplyMessage)
                    sReplyMessage = seradius.sReplyMessage
                    sStatus = "OK,SESSION," & seradius.sState
                ElseIf sThirdPartyRadiusReply = "OK,Access Denied" Then
                    mydebug.message("a", "auth.auth.third party radius server returned OK,Access Denied")
                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " & seradius.sServerAddress & " Returned Access Denied ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    sStatus = "OK,DENIED"
                Else
                    mydebug.message("a", "auth.auth.seradius returned error " & sThirdPartyRadiusReply)
                    log.Add(log.MessageType.Warning, sUserIDFQ, "Unmanaged User Authenticated via Third party Radius Server " & seradius.sServerAddress & " Returned " & sThirdPartyRadiusReply & " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    sStatus = sThirdPartyRadiusReply & " when authenticating to third party server " & seradius.sServerAddress
                End If
            ElseIf envm.bAuthUnmanagedUsersLDAP AndAlso (Not bCalledByEnrol) AndAlso sDN <> "" Then
                ' With the group check switched off, every unmanaged user that has a DN is checked
                ' against the directory password. "OK" and "DENIED" map to status replies, and any
                ' other reply is returned as the status text.
                If envm.bSkipsepasswordonlyGroupCheck Then
                    mydebug.message("a", "auth.auth.skipping sepasswordonly group check, authenticating ldap password")
                    sThirdPartyRadiusReply = ""
                    seldap.sDN = sDN
                    sThirdPartyRadiusReply = seldap.authldapuser(sPasscode)
                    If sThirdPartyRadiusReply = "OK" Then
                        mydebug.message("a", "auth.auth.LDAP password checked out OK")
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Unmanaged User " & seldap.sLdapType & " Password is OK From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,AUTHOK"
                    ElseIf sThirdPartyRadiusReply = "DENIED" Then
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User Incorrect " & seldap.sLdapType & " Password From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                    Else
                        mydebug.message("a", "auth.auth.authldapuser returned error " & sThirdPartyRadiusReply)
                        sStatus = sThirdPartyRadiusReply
                    End If

                Else
                    mydebug.message("a", "auth.auth.checking if unmanaged user is in group sepasswordonly")

                    Dim oGroupsPropReply As Object
                    ' The group attribute is read into seldap.LDAPValue only when the call answers
                    ' "OK". Each non-empty group DN then costs one more lookup for its CN. The
                    ' match is exact and case-sensitive on "sepasswordonly", and the loop stops at
                    ' the first hit.
                    oGroupsPropReply = seldap.getonepropertybinary(sDN, seldap.sLdapGroupAttribute)

                    ' Any reply other than "OK" while reading group membership is treated as a
                    ' denial, not returned as an error, so the client just sees "OK,DENIED".
                    If oGroupsPropReply = "OK" Then

                        Dim sGroupDN As String
                        sGroupDN = ""
                        Dim bGotMatch As Boolean
                        bGotMatch = False
                        For Each sGroupDN In seldap.LDAPValue
                            If sGroupDN <> "" Then

                                mydebug.message("a", "auth.auth.getting group CN of " & sGroupDN)
                                Dim sGroupCN As String
                                sGroupCN = CStr(seldap.getoneproperty(sGroupDN, "CN"))

                                mydebug.message("a", "auth.auth.group CN=" & sGroupCN)

                                If sGroupCN = "sepasswordonly" Then
                                    mydebug.message("a", "auth.auth.match found, user is in group sepasswordonly")
                                    bGotMatch = True
                                    Exit For
                                End If
                            End If
                        Next
                        If bGotMatch Then

                            mydebug.message("a", "auth.auth.user is a member of group sepasswordonly, authenticating ldap password")
                            sThirdPartyRadiusReply = ""
                            seldap.sDN = sDN
                            sThirdPartyRadiusReply = seldap.authldapuser(sPasscode)

                            If sThirdPartyRadiusReply = "OK" Then
                                mydebug.message("a", "auth.auth.LDAP password checked out OK")
                                log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Unmanaged User is a Member of sepasswordonly. " & seldap.sLdapType & " Password is OK From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                                sStatus = "OK,AUTHOK"
                            ElseIf sThirdPartyRadiusReply = "DENIED" Then
                                log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User is a Member of sepasswordonly. Incorrect " & seldap.sLdapType & " Password From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                                sStatus = "OK,DENIED"
                            Else
                                mydebug.message("a", "auth.auth.authldapuser returned error " & sThirdPartyRadiusReply)
                                sStatus = sThirdPartyRadiusReply
                            End If
                        Else
                            mydebug.message("a", "auth.auth.no ldap user data found and user isn't a member of sepasswordonly group")
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Unmanaged User Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " user is not a member of sepasswordonly group", log.AlertType.None)
                            sStatus = "OK,DENIED"
                        End If
                    Else
                        mydebug.message("a", "auth.auth,seldap.getoneproperty returned error " & oGroupsPropReply)
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Unknown User Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " unable to determine if user is a member of sepasswordonly", log.AlertType.None)
                        sStatus = "OK,DENIED"
                    End If

                End If
            Else
                mydebug.message("a", "auth.auth.no ldap user data found, sending Denied!")
                log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Unknown User Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                sStatus = "OK,DENIED"
            End If
        Else

            ' The second character of the user record is read here and again later for the role
            ' suffix. The values "2", "3", "5", "7" and "9" set bOfflineLaptop.
            sAdminStatus = sUserData.Substring(1, 1)
            If sAdminStatus = "2" Or sAdminStatus = "3" Or sAdminStatus = "5" Or sAdminStatus = "7" Or sAdminStatus = "9" Then
                'Admin users
                bOfflineLaptop = True
            End If

            ' The first character of the record gates the whole managed path. "1" is enabled and
            ' "4" is a temporary user with a date window. "2" passes only when ICE is allowed.
            ' Every other value falls to the disabled branch at the end, which denies without
            ' calling updateuser.
            If Left(sUserData, 1) = "1" Or Left(sUserData, 1) = "4" Or (Left(sUserData, 1) = "2" And bIceEnabled) Then
                'User is enabled
                mydebug.message("a", "auth.auth.User is enabled")

                Dim dSEDate As Date
                If Left(sUserData, 1) = "4" Then
                    Dim sTempUserDate As String

                    ' For a temporary user, attribute2 entries 10 and 16 are read into LDAPValue
                    ' and LDAPValue2 in one call. The first five characters of entry 10 give the
                    ' expiry as a count of days after the fixed base date.
                    seldap.gettwopropertymulti(sDN, seldap.sLdapAttribute2, 10, True, 16, True)

                    sTempUserDate = Left(CStr(seldap.LDAPValue), 5)

                    mydebug.message("a", "auth.auth.sTempUserDate=" & sTempUserDate)
                    Dim lTempUserDate As Long
                    lTempUserDate = CLng(sTempUserDate)
                    dSEDate = #1/1/2000#
                    dSEDate = dSEDate.AddDays(lTempUserDate)

                    mydebug.message("a", "auth.auth.Temp User Expiry Date excluding hours=" & dSEDate.ToLongDateString)
                    Dim dSEDataHours As Date
                    dSEDataHours = dSEDate
                    Dim sSE16 As String
                    sSE16 = CStr(seldap.LDAPValue2)
                    mydebug.message("a", "auth.auth.SE16 Data=" & sSE16)
                    ' Without entry-16 data only the expiry day counts. TimeSpan.Days truncates
                    ' toward zero, so a user is refused once less than a whole day remains. For
                    ' example, an expiry 30 hours away gives Days = 1 and passes, while 20 hours
                    ' away gives 0 and is denied through Err_Renamed.
                    If sSE16 = "" Then
                        Dim ts As TimeSpan
                        Dim iTempUserDaysLeft As Integer
                        ts = dSEDate.Subtract(Now)
                        iTempUserDaysLeft = ts.Days
                        mydebug.message("a", "auth.auth.Temp User Days Left=" & CStr(iTempUserDaysLeft))

                        If iTempUserDaysLeft < 1 Then
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Temp User Expired", log.AlertType.None)
                            sStatus = "OK,DENIED"
                            GoTo Err_Renamed
                        End If
                    Else
                        'add hours to end date
                        dSEDataHours = dSEDataHours.AddHours(CDbl(sSE16.Substring(0, 2)))
                        ' Entry 16 is read by position: characters 0-1 are hours added to the
                        ' expiry day, 2-6 the start day count, and 7-8 the start hour. Example:
                        ' "080012309" gives an end of expiry day plus 8 hours and a start of base
                        ' date plus 123 days plus 9 hours. A value shorter than nine characters
                        ' raises an error.
                        Dim dSEDateStart As Date
                        dSEDateStart = #1/1/2000#
                        dSEDateStart = dSEDateStart.AddDays(CDbl(sSE16.Substring(2, 5)))
                        dSEDateStart = dSEDateStart.AddHours(CDbl(sSE16.Substring(7, 2)))

                        mydebug.message("a", "auth.auth.start date=" & dSEDateStart.ToString)
                        mydebug.message("a", "auth.auth.end date=" & dSEDataHours.ToString)

                        ' Logins before the start or after the end are denied through Err_Renamed,
                        ' so no user update is made.
                        If dSEDateStart > Now Then
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Temp User Start Date Not Reached", log.AlertType.None)
                            sStatus = "OK,DENIED"
                            GoTo Err_Renamed
                        End If
                        If dSEDataHours < Now Then
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Temp User Expired", log.AlertType.None)
                            sStatus = "OK,DENIED"
                            GoTo Err_Renamed
                        End If
                    End If
                End If

                ' Character index 11 is a delivery flag read twice. "N" or "T" selects simple SMS
                ' text here. Below, "E" or "Z" sends to email rather than mobile.
                If sUserData.Substring(11, 1) = "N" Or sUserData.Substring(11, 1) = "T" Then
                    bSimpleSMS = True
                Else
                    bSimpleSMS = False
                End If
                mydebug.message("a", "auth.auth.Simple SMS Messages=" & CStr(bSimpleSMS))
                ' Characters 12-16 carry an enrol code, and the four checks are independent, so at
                ' most one of them matches. "00000" marks a help-desk enrol and checks the SMS
                ' gateway. "00001" to "00003" each check the email gateway and refuse any login
                ' outside an enrolment call.
                If sUserData.Substring(12, 5) = "00000" Then
                    bHelpdesk_Enrol = True
                    bHelpDeskEnrol = True
                    bDoingEnrol = True
                    eGatewayCheck = secommon.Gateway_To_Check.SMS
                Else
                    bHelpdesk_Enrol = False
                    bHelpDeskEnrol = False
                End If
                mydebug.message("a", "auth.auth.helpdesk enrol=" & CStr(bHelpdesk_Enrol))

                If sUserData.Substring(12, 5) = "00001" Then
                    bMobileNumberEnrol = True
                    bDoingEnrol = True
                    eGatewayCheck = secommon.Gateway_To_Check.EMAIL
                    If bCalledByEnrol = False Then
                        mydebug.message("a", "auth.auth.User Must Enrol Their Mobile Number First")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " User Must Enrol First", log.AlertType.None)
                        sStatus = "OK,DENIED"
                        GoTo Err_Renamed
                    End If
                Else
                    bMobileNumberEnrol = False
                End If
                mydebug.message("a", "auth.auth.Mobile Number Enrol=" & CStr(bMobileNumberEnrol))

                If sUserData.Substring(12, 5) = "00002" Then
                    bSoftTokenEnrol = True
                    eGatewayCheck = secommon.Gateway_To_Check.EMAIL
                    bDoingEnrol = True
                    If bCalledByEnrol = False Then
                        mydebug.message("a", "auth.auth.User Must Enrol Their Soft Token First")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " User Must Enrol First", log.AlertType.None)
                        sStatus = "OK,DENIED"
                        GoTo Err_Renamed
                    End If
                Else
                    bSoftTokenEnrol = False
                End If
                mydebug.message("a", "auth.auth.Soft Token Enrol=" & CStr(bSoftTokenEnrol))

                If sUserData.Substring(12, 5) = "00003" Then
                    bVoiceCallEnrol = True
                    eGatewayCheck = secommon.Gateway_To_Check.EMAIL
                    bDoingEnrol = True
                    If bCalledByEnrol = False Then
                        mydebug.message("a", "auth.auth.User Must Enrol Their Voice Call First")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " User Must Enrol First", log.AlertType.None)
                        sStatus = "OK,DENIED"
                        GoTo Err_Renamed
                    End If
                Else
                    bVoiceCallEnrol = False
                End If
                mydebug.message("a", "auth.auth.Voice Call Enrol=" & CStr(bVoiceCallEnrol))

                ' Characters 2-9 hold the stored PIN padded with "#"; eight "#" means no PIN at
                ' all.
                If sUserData.Substring(2, 8) = "########" Then
                    bPinBlank = True
                Else
                    bPinBlank = False
                End If
                mydebug.message("a", "auth.auth.Pin Blank=" & CStr(bPinBlank))

                ' The PIN length is the position of the first "#" minus one. For example,
                ' "1234####" gives 4, "12345678" gives 8, and "########" gives 0. sPinNotSet is
                ' then that many "#" characters, and it is empty for length 0, so a padded slot
                ' can be compared with it.
                sTempData = sUserData.Substring(2, 8)
                If InStr(sTempData, "#") > 0 Then
                    iPinLength = CShort(InStr(sTempData, "#") - 1)
                Else
                    iPinLength = 8
                End If
                mydebug.message("a", "auth.auth.Pin length of stored pin=" & CStr(iPinLength))
                sPinNotSet = ""
                For iLoopCounter = 1 To iPinLength
                    sPinNotSet = sPinNotSet & "#"
                Next
                ' Everything from the 18th character (index 17) on is the passcode data. Its
                ' leading characters choose the method checked later: "PW" static, "D" day code,
                ' "T" temporary static, "R" real time, "V" voice, "S" soft token, "M" three codes,
                ' "NA" token only, and anything else three one-time codes. Empty data is denied at
                ' once.
                sLdapPasscodes = Mid(sUserData, 18)
                mydebug.message("a", "auth.auth.LDAP Passcodes=********")
                If sLdapPasscodes = "" Then
                    mydebug.message("a", "auth.auth.No Passcode Data Found")
                    log.Add(log.MessageType.Warning, sUserIDFQ, "Error No Passcode Data Found ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    sStatus = "OK,DENIED"
                    GoTo Err_Renamed
                End If

                ' FIND OUT WHAT TO LOAD FOR NUMBERS BEFORE DOING ENROL
                If envm.bGroupDeployEnable And envm.bGroupDeploySentAtEnrol And bCalledByEnrol And bDoingEnrol And Not bRealTimePostChallenge Then
                    If Not envm.bGroupDeployOnlyViaEmail Then
                        mydebug.message("a", "auth.auth.GroupDeploySentAtEnrol=True so trying to get mobile number")
                        sMobile = CStr(seldap.getoneproperty(sDN, seldap.sLdapMobileAttribute))
                    End If
                    If sMobile = "" Then
                        mydebug.message("a", "auth.auth.GroupDeploySentAtEnrol=True so setting sMobile as email address")
                        Dim sTempEmail As String
                        sTempEmail = CStr(seldap.getoneproperty(sDN, seldap.sLdapMailAttribute))

                        If Left(sTempEmail, 3) = "ERR" Then
                            mydebug.message("a", "auth.auth.error getting email address")
                        Else
                            sMobile = "EMAIL" & sTempEmail
                        End If

                    End If

                    mydebug.message("a", "auth.auth.sMobile=" & sMobile)
                    Mode = eMode.REALTIME
                Else
                    mydebug.message("a", "auth.auth.sMobile=" & sMobile)
                    Dim bSendtoMobile As Boolean
                    If sUserData.Substring(11, 1) = "E" Or sUserData.Substring(11, 1) = "Z" Then
                        bSendtoMobile = False
                    Else
                        bSendtoMobile = True
                    End If

                    mydebug.message("a", "auth.auth.bSendtoMobile=" & CStr(bSendtoMobile))

                    Dim bCheckGateway As Boolean

                    ' Enrol calls always check the gateway chosen by the enrol code above.
                    ' Otherwise the first character decides. "P", "T", "S" and "N" need no
                    ' gateway, and these also cover "PW" and "NA". "V" needs the voice gateway.
                    ' "R", "M", "D" and any other value need SMS or email, according to
                    ' bSendtoMobile.
                    If bDoingEnrol Then
                        bCheckGateway = True
                    Else
                        Select Case Left(sLdapPasscodes, 1)
                            Case "P"
                                bCheckGateway = False
                            Case "T"
                                bCheckGateway = False
                            Case "R"
                                If bSendtoMobile Then
                                    eGatewayCheck = secommon.Gateway_To_Check.SMS
                                Else
                                    eGatewayCheck = secommon.Gateway_To_Check.EMAIL
                                End If
                                bCheckGateway = True
                            Case "M"
                                If bSendtoMobile Then
                                    eGatewayCheck = secommon.Gateway_To_Check.SMS
                                Else
                                    eGatewayCheck = secommon.Gateway_To_Check.EMAIL
                                End If
                                bCheckGateway = True
                            Case "D"
                                If bSendtoMobile Then
                                    eGatewayCheck = secommon.Gateway_To_Check.SMS
                                Else
                                    eGatewayCheck = secommon.Gateway_To_Check.EMAIL
                                End If
                                bCheckGateway = True
                            Case "S"
                                bCheckGateway = False
                            Case "V"
                                eGatewayCheck = secommon.Gateway_To_Check.VOICE
                                bCheckGateway = True
                            Case "N"
                                bCheckGateway = False
                            Case Else
                                If bSendtoMobile Then
                                    eGatewayCheck = secommon.Gateway_To_Check.SMS
                                Else
                                    eGatewayCheck = secommon.Gateway_To_Check.EMAIL
                                End If
                                bCheckGateway = True
                        End Select
                    End If

                    If bCheckGateway Then
                        Dim sGatewayCheck As String
                        ' A gateway reply starting "ERR" rejects the request before any credential
                        ' is checked, and that text becomes the status.
                        sGatewayCheck = secommon.gateway_check(eGatewayCheck, False)
                        If Left(sGatewayCheck, 3) = "ERR" Then
                            sStatus = sGatewayCheck
                            log.Add(log.MessageType.Warning, sUserID, sGatewayCheck & ", Rejecting This Request", log.AlertType.None)
                            GoTo Err_Renamed
                        End If
                    End If

                    'CODE FOR PASSCODE STARTS HERE

                    If Left(sLdapPasscodes, 2) <> "PW" And Left(sLdapPasscodes, 1) <> "D" And Left(sLdapPasscodes, 1) <> "T" Then
                        ' This is reached for every method except static (PW), day code (D) and
                        ' temporary static (T).
                        bOneTimePasscodeMode = True
                        mydebug.message("a", "auth.auth.OneTimePasscodeMode set To True")
                    End If

                    ' VB evaluates And before Or, so this reads as (real-time second phase) or
                    ' (two-step first phase). In either case the PIN source becomes "NONE", so
                    ' neither PIN branch below runs, unless the PIN-first setting is on.
                    If sLdapPasscodes.Substring(0, 1) = "R" And bRealTimePostChallenge Or bUseTwoStepAuthentication And Not bRealTimePostChallenge Then
                        If Not envm.bRealTimePINFirst Then
                            sPinSource = "NONE"
                        End If
                    End If

                    ' With PIN first, a second-phase real-time or two-step request carries only
                    ' the code. The whole input becomes the code, and bSkipCheckPin makes CheckPin
                    ' bypass all PIN tests.
                    If sLdapPasscodes.Substring(0, 1) = "R" And bRealTimePostChallenge And envm.bRealTimePINFirst Or bUseTwoStepAuthentication And bRealTimePostChallenge And envm.bRealTimePINFirst Then
                        mydebug.message("a", "auth.auth.Challenge 2nd Phase Detected for Real Time Code, PIN Already authenticated, Skipping PIN Checking")
                        sEnteredPasscode = sPasscode
                        bSkipCheckPin = True
                    End If
                    ' The second phase of a voice login always skips the PIN test, whatever the
                    ' PIN-first setting.
                    If sLdapPasscodes.Substring(0, 1) = "V" And bRealTimePostChallenge Then
                        mydebug.message("a", "auth.auth.Challenge 2nd Phase Detected For Voice Call, PIN Already authenticated, Skipping PIN Checking")
                        sEnteredPasscode = sPasscode
                        bSkipCheckPin = True
                    End If
                    ' With the directory password as PIN, the user types password then code. At
                    ' least 7 characters are required, meaning one password character plus a
                    ' six-character code. Soft-token next-code replies and two-step requests are
                    ' exempt. For example, "abc123456" yields the code "123456" here, while
                    ' CheckPin later checks "abc" as the password.
                    If sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
                        If (sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V") Or Not envm.bRealTimePINFirst Then
                            If sLdapPasscodes.Substring(0, 1) = "S" And sSessionKey <> "" Then
                                mydebug.message("a", "auth.auth.soft token next token code detected")
                            ElseIf Not bUseTwoStepAuthentication Then
                                If sPasscode.Length < 7 Then
                                    mydebug.message("a", "auth.auth.Windows Password & Passcode must be at least 7 long")
                                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Too Short Windows Password & Passcode must be at least 7 long, try setting Authenticate passcode only in Radius settings", log.AlertType.None)
                                    GoTo InValidPIN
                                End If
                            End If
                        End If
                        mydebug.message("a", "auth.auth.sPasscode length=" & CStr(sPasscode.Length))
                        ' Voice logins carry no typed code, since the code arrives from the call.
                        ' An input of 44 or more characters keeps its last 44 for the token check.
                        ' Inputs of 7 to 43 keep the last six. Six characters or fewer do not set
                        ' sEnteredPasscode here.
                        If sLdapPasscodes.Substring(0, 1) = "V" Then
                            sEnteredPasscode = ""
                        ElseIf sPasscode.Length > 6 Then
                            If sPasscode.Length >= 44 Then
                                sEnteredPasscode = sPasscode.Substring(sPasscode.Length - 44)
                            Else
                                sEnteredPasscode = sPasscode.Substring(sPasscode.Length - 6)
                            End If
                        End If
                    Else
                        ' VB precedence gives three cases: source "NONE"; a passcode-only
                        ' directory of type ADAM; or an ADAM enrolment with a blank PIN. In each
                        ' case the whole input is the code. With bPinMustBeBlank set, a user who
                        ' already has a stored PIN is refused.
                        If sPinSource = "NONE" Or seldap.sLdapType = "ADAM" And seldap.bLdapPasscodeOnly Or seldap.sLdapType = "ADAM" And bCalledByEnrol And bPinBlank Then
                            mydebug.message("a", "auth.auth.Pin Source=NONE, authenticating passcode only")

                            sEnteredPasscode = sPasscode
                            If bPinMustBeBlank Then
                                mydebug.message("a", "auth.auth.Checking Pin isn't blank")

                                sTempData = Mid(sUserData, 3)
                                sTempData = Left(sTempData, iPinLength)
                                mydebug.message("a", "auth.auth.Pin from Ldap=********")
                                If sTempData <> sPinNotSet Then
                                    mydebug.message("a", "auth.auth.Pin isn't blank!")
                                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "User Already Has a Pin Set", log.AlertType.None)
                                    GoTo InValidPIN
                                End If
                            End If
                        Else
                            ' With the PIN stored in the user record, a user whose PIN slot is
                            ' still all "#" is refused. For types other than R or V, and for R
                            ' without PIN-first, the PIN is cut off the front. For example, a PIN
                            ' length of 4 turns "1234987654" into "987654". A next-code reply (a
                            ' session key containing "=") or a two-step request keeps the whole
                            ' input.
                            sTempData = Mid(sUserData, 3)
                            sTempData = Left(sTempData, iPinLength)
                            mydebug.message("a", "auth.auth.Pin Source=LORVILIN, data from Ldap=" & New String("*"c, sTempData.Length))
                            If sTempData = sPinNotSet Then
                                log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login Request From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Rejected As User Must Set Their Pin First", log.AlertType.None)
                                GoTo InValidPIN
                            End If
                            If sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V" Or sLdapPasscodes.Substring(0, 1) = "R" And Not envm.bRealTimePINFirst Then
                                If Not bUseTwoStepAuthentication Then
                                    If InStr(sSessionKey, "=") > 0 Then
                                        sEnteredPasscode = sPasscode
                                    Else
                                        mydebug.message("a", "auth.auth.stripping PIN from Passcode data")
                                        sEnteredPasscode = Mid(sPasscode, iPinLength + 1)
                                    End If
                                Else
                                    sEnteredPasscode = sPasscode
                                End If
                            Else
                                sEnteredPasscode = sPasscode
                            End If
                        End If
                    End If

                    ' The first phase of a real-time or two-step login sets REALTIME, and the
                    ' first phase of a voice login sets VOICECALL. Both skip CheckPasscode and go
                    ' straight to CheckPin, so phase one checks only the PIN. Every other request
                    ' goes to verify the code.
                    If sLdapPasscodes.Substring(0, 1) = "R" And Not bRealTimePostChallenge Or bUseTwoStepAuthentication And Not bRealTimePostChallenge Then
                        Mode = eMode.REALTIME
                    ElseIf sLdapPasscodes.Substring(0, 1) = "V" And Not bRealTimePostChallenge Or bUseTwoStepAuthentication And Not bRealTimePostChallenge Then
                        Mode = eMode.VOICECALL
                    Else
                        GoTo CheckPasscode
                    End If
                End If
                ' Only the group-deploy enrol branch and first-phase real-time, voice or two-step
                ' requests arrive here.
                GoTo CheckPin

CheckPasscode:
                mydebug.message("a", "auth.auth.User Entered Passcode=********")
                ' Attribute2 entry 17 holds the registered token serial, and CheckPasscode is also
                ' re-entered from the NFC step after the PIN check. Input of 44 or more characters
                ' from a user with no registered serial is denied.
                seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 17, True)
                sYubikeySerial = CStr(seldap.LDAPValue)
                If sEnteredPasscode.Length >= 44 And sYubikeySerial = "" Then
                    sEnteredPasscode = ""
                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Yubikey Received, Option Not Chosen By Client From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    sStatus = "OK,DENIED"
                    ' Deny paths in the code check set bPasscodeOK True so CompileOutput still
                    ' calls updateuser, and set bSendPasscode False so no new code is requested.
                    bSendPasscode = False
                    bPasscodeOK = True
                    GoTo InValidPIN
                End If
                sStaticPasscode = ""
                bPushOK = False
                ' Exactly 44 characters are sent to yubikey.auth. The first 12 are converted by
                ' yubikey.modHexDecoding and must equal the stored serial. Success sets bYubikeyOK
                ' and moves on to the PIN check. Inputs longer than 44 fall through to the type
                ' checks below.
                If sEnteredPasscode.Length = 44 Then
                    mydebug.message("a", "auth.auth.authentication mode=Yubikey")
                    Dim sYubikeyReply As String
                    Dim sYubikeySerialEntered As String
                    sYubikeyReply = yubikey.auth(sEnteredPasscode)
                    sYubikeySerialEntered = yubikey.modHexDecoding(Left(sEnteredPasscode, 12))
                    If Left(sYubikeyReply, 2) = "OK" Then
                        If sYubikeySerial <> sYubikeySerialEntered Then
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Wrong Serial Number Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Got=" & sYubikeySerialEntered & " Correct=" & sYubikeySerial, log.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bPasscodeOK = True
                            GoTo InValidPIN
                        End If
                        bYubikeyOK = True
                        GoTo CheckPin
                    End If
                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Yubikey Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Reason=" & sYubikeyReply, log.AlertType.None)
                    sStatus = "OK,DENIED"
                    bSendPasscode = False
                    bPasscodeOK = True
                    GoTo InValidPIN
                End If
                ' "NA" users accept only the 44-character token, so reaching this point means no
                ' usable token was given.
                If Left(sLdapPasscodes, 2) = "NA" Then
                    mydebug.message("a", "auth.auth.Yubikey Not Entered No Other Option Selected")
                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Yubikey Not Received No Other Option Selected From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    bSendPasscode = False
                    bPasscodeOK = True
                    sStatus = "OK,DENIED"
                    GoTo InValidPIN
                End If

                ' Static code example: "PW12ab####" is scanned from character 3, with "#" skipped,
                ' giving "12ab" to compare with the entered code. On success, this branch and the
                ' D, T, M and default branches fall through the end of the ElseIf chain into
                ' CheckPin.
                If Left(sLdapPasscodes, 2) = "PW" Then
                    mydebug.message("a", "auth.auth.authentication mode=Static Code")
                    For iCharIndex = 3 To Len(sLdapPasscodes)
                        If Mid(sLdapPasscodes, iCharIndex, 1) <> "#" Then
                            sStaticPasscode = sStaticPasscode & Mid(sLdapPasscodes, iCharIndex, 1)
                        End If
                    Next
                    mydebug.message("a", "auth.auth.Static Password from LDAP=" & New String("*"c, sStaticPasscode.Length))
                    If sStaticPasscode = sEnteredPasscode Then
                        mydebug.message("a", "auth.auth.Passcode OK")
                        Mode = eMode.STATICPW
                    Else
                        mydebug.message("a", "auth.auth.Static Passcode Bad")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Static Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If

                ElseIf Left(sLdapPasscodes, 1) = "D" Then
                    mydebug.message("a", "auth.auth.authentication mode=Day Code")
                    ' Day codes sit at indices 2-7 and 8-13. bPasscode1Used is set True exactly
                    ' when the entered code equals the second slot, and it keeps that name as it
                    ' stands.
                    sDayCode(1) = sLdapPasscodes.Substring(2, 6)
                    sDayCode(2) = sLdapPasscodes.Substring(8, 6)
                    mydebug.message("a", "auth.auth.Daycode 1=********")
                    mydebug.message("a", "auth.auth.Daycode 2=********")
                    If (sDayCode(1) <> "######" And sDayCode(1) = sEnteredPasscode) Or (sDayCode(2) <> "######" And sDayCode(2) = sEnteredPasscode) Then
                        mydebug.message("a", "auth.auth.Daycode OK")
                        If sDayCode(2) = sEnteredPasscode Then
                            bPasscode1Used = True
                        Else
                            bPasscode1Used = False
                        End If
                        mydebug.message("a", "auth.auth.Passcode1Used=" & CStr(bPasscode1Used))
                        ' With the password update option on, the full input is also tried as the
                        ' directory password. "DENIED" makes the code set the input as the new
                        ' password; if that fails, the failure is logged but login continues. Any
                        ' other reply ends the request with that reply as an error.
                        If envm.bMSPasswordUpdate Then
                            mydebug.message("a", "auth.auth.checking entered passcode is the current Windows password")
                            sThirdPartyRadiusReply = ""
                            sThirdPartyRadiusReply = seldap.authldapuser(sPasscode)
                            If sThirdPartyRadiusReply = "OK" Then
                                mydebug.message("a", "auth.auth.passcode is the current Windows Password")
                            ElseIf sThirdPartyRadiusReply = "DENIED" Then
                                mydebug.message("a", "auth.auth.***** This Is Not The Current Password *****, Updating Windows Password for user " & sDN)
                                sTempData = seldap.setuserpassword(sPasscode, sDN)
                                If sTempData <> "OK" Then
                                    mydebug.message("a", "auth.auth.Error Updating Windows Password for user " & sDN)
                                    log.Add(log.MessageType.Warning, "System", "Error Updating Windows Password for user " & sDN & " " & sTempData, log.AlertType.None)
                                End If
                            Else
                                mydebug.message("a", "auth.auth.authldapuser returned error " & sThirdPartyRadiusReply)
                                sStatus = sThirdPartyRadiusReply
                                GoTo Err_Renamed
                            End If
                        End If
                        Mode = eMode.DAYCODE
                    Else
                        mydebug.message("a", "auth.auth.Day Code Bad")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Day Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        ' Unlike the other wrong-code paths, a wrong day code leaves bSendPasscode
                        ' True, so updateuser is still asked to send.
                        bSendPasscode = True
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If

                ElseIf Left(sLdapPasscodes, 1) = "T" Then
                    mydebug.message("a", "auth.auth.authentication mode=Tmp Static Code")
                    ' The temporary static code starts at character 4, so the first three
                    ' characters are skipped. "#" padding is dropped as in the PW case.
                    For iCharIndex = 4 To Len(sLdapPasscodes)
                        If Mid(sLdapPasscodes, iCharIndex, 1) <> "#" Then
                            sStaticPasscode = sStaticPasscode & Mid(sLdapPasscodes, iCharIndex, 1)
                        End If
                    Next
                    mydebug.message("a", "auth.auth.Tmp Password from LDAP=********")
                    If sStaticPasscode = sEnteredPasscode Then
                        mydebug.message("a", "auth.auth.Passcode OK")
                        Mode = eMode.TMPPW
                    Else
                        mydebug.message("a", "auth.auth.Tmp Static Passcode Bad")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Tmp Static Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If

                ElseIf Left(sLdapPasscodes, 1) = "R" Then
                    mydebug.message("a", "auth.auth.Checking Real Time Passcode")
                    Mode = eMode.REALTIME
                    ' The caller's session key must match the stored passcode data, as judged by
                    ' checksessionkey; a mismatch is a denial.
                    If Not checksessionkey(sLdapPasscodes, sSessionKey) Then
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If
                    Dim sTempResponseCodeHashed As String
                    Dim sTempChallengeHashed As String
                    ' The real-time layout is as follows: code at characters 1-6, challenge day
                    ' count at 7-11, and time hhmmss at 12-17. The code expires at the base date
                    ' plus those days and time, plus iRealTimeExpire minutes, compared with UTC
                    ' now. Example: days "00010" and time "143005" with expiry 5 give a code valid
                    ' until 14:35:05 on day 10 after the base date.
                    sDayCode(1) = sLdapPasscodes.Substring(1, 6)
                    sTempResponseCodeHashed = sLdapPasscodes.Substring(12, 6)
                    sTempChallengeHashed = sLdapPasscodes.Substring(7, 5)
                    If sDayCode(1) <> "######" And sDayCode(1) = sEnteredPasscode Then
                        mydebug.message("a", "auth.auth.Passcode Checked Out OK")
                        Dim dToday As Date
                        dToday = DateTime.UtcNow
                        mydebug.message("a", "auth.auth.Current Time=" & dToday.ToString)
                        Dim dResponseCodeTime As Date
                        dResponseCodeTime = New DateTime(2000, 1, 1, CInt(sTempResponseCodeHashed.Substring(0, 2)), CInt(sTempResponseCodeHashed.Substring(2, 2)), CInt(sTempResponseCodeHashed.Substring(4, 2)))
                        dResponseCodeTime = dResponseCodeTime.AddDays(CDbl(sTempChallengeHashed))
                        mydebug.message("a", "auth.auth.Stored Time=" & dResponseCodeTime.ToString)
                        Dim dTimeoutTime As Date
                        dTimeoutTime = dResponseCodeTime.AddMinutes(envm.iRealTimeExpire)
                        mydebug.message("a", "auth.auth.Stored Time Plus Timeout=" & dTimeoutTime.ToString)
                        If dToday < dTimeoutTime Then
                            mydebug.message("a", "auth.auth.Passcode OK")
                            ' With PIN first, this second phase completes the login. In both cases
                            ' the matched code is recorded as sPasscodeToLock and no new code is
                            ' requested before moving to CheckPin.
                            If envm.bRealTimePINFirst Then
                                log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                                sStatus = "OK,AUTHOK"
                                bSave = True
                            End If
                            bPasscodeOK = True
                            bSendPasscode = False
                            sPasscodeToLock = sEnteredPasscode
                            GoTo CheckPin
                        Else
                            mydebug.message("a", "auth.auth.One Time Passcode Expired")
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "One Time Passcode Expired From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bPasscodeOK = True
                            GoTo InValidPIN
                        End If
                    Else
                        mydebug.message("a", "auth.auth.One Time Passcode Bad")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If

                ElseIf Left(sLdapPasscodes, 1) = "V" Then
                    mydebug.message("a", "auth.auth.Checking Voice Call Passcode")
                    Mode = eMode.VOICECALL
                    ' For voice codes the session key is checked against only the first 18
                    ' characters of the passcode data. The gateway response file is named "SE"
                    ' plus the SHA-1 of those 18 characters with env.sKey. The file is looked for
                    ' in the GATEWAYRESPONCE folder under env.sDirData.
                    If Not checksessionkey(Left(sLdapPasscodes, 18), sSessionKey) Then
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If
                    sEnteredPasscode = ""
                    Dim sSessionKeyHash As String = "SE" & oCrypt.HashSha1(Left(sLdapPasscodes, 18) & env.sKey)
                    mydebug.message("a", "auth.auth.Hash of Existing Stored SessionKey=" & sSessionKeyHash)
                    Dim sResponseFile As String
                    sResponseFile = env.sDirData & "\GATEWAYRESPONCE\" & sSessionKeyHash
                    mydebug.message("a", "auth.auth.############# Checking for response file " & sResponseFile)
                    Dim bTimeOut As Boolean
                    bTimeOut = True
                    ' The file is polled 30 times at one-second intervals, so this request thread
                    ' can block for about 30 seconds before the call counts as unanswered.
                    For iLoopCounter = 1 To 30
                        If System.IO.File.Exists(sResponseFile) Then
                            bTimeOut = False
                            Exit For
                        End If
                        Thread.Sleep(1000)
                    Next

                    mydebug.message("a", "auth.auth.TimeOut=" & CStr(bTimeOut))
                    If bTimeOut Then
                        mydebug.message("a", "auth.auth.One Time Passcode Expired")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Voice Call No Response From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If
                    Dim sResponseData As String
                    'read in the data and decrypt
                    sResponseData = getfile(sResponseFile)
                    Dim sResponseData1 As String
                    ' The file is decrypted with env.sKey and must start with "FLAG". Otherwise it
                    ' is deleted and the login is denied.
                    sResponseData1 = oCrypt.Decrypt(sResponseData, env.sKey)
                    'Check the data is a Gateway response
                    If Left(sResponseData1, 4) <> "FLAG" Then
                        mydebug.message("a", "auth.auth.Failed to Decrypt the respone file, deleting")
                        log.Add(log.MessageType.Warning, "System", "Failed to Decrypt Request File " & sResponseFile & " Deleting", log.AlertType.None)
                        System.IO.File.Delete(sResponseFile)
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If

                    Dim sRecievedData() As String
                    sRecievedData = Split(sResponseData1, vbCrLf)
                    Dim sFlag As String
                    sFlag = sRecievedData(0)
                    sFlag = Mid(sFlag, InStr(sFlag, " ") + 1)
                    Dim sStatusFromGateway As String
                    sStatusFromGateway = sRecievedData(1)
                    sStatusFromGateway = Mid(sStatusFromGateway, InStr(sStatusFromGateway, " ") + 1)
                    Dim sDTMF As String
                    sDTMF = sRecievedData(2)
                    sDTMF = Mid(sDTMF, InStr(sDTMF, " ") + 1)
                    sDTMF = sDTMF.Trim
                    mydebug.message("a", "auth.auth.FLAG=" & sFlag)
                    mydebug.message("a", "auth.auth.STATUS=" & sStatusFromGateway)
                    mydebug.message("a", "auth.auth.DTMF=********")
                    ' The file is deleted as soon as it is read, so each call response is used at
                    ' most once.
                    System.IO.File.Delete(sResponseFile)
                    Dim sTempResponseCodeHashed As String
                    Dim sTempChallengeHashed As String
                    sDayCode(1) = ""
                    ' The stored code and time use the same layout as the real-time check but
                    ' expire after iVoiceCallExpire minutes. Because sEnteredPasscode was cleared
                    ' above, sPasscodeToLock ends up empty on success.
                    sDayCode(1) = sLdapPasscodes.Substring(1, 6)
                    sTempResponseCodeHashed = sLdapPasscodes.Substring(12, 6)
                    sTempChallengeHashed = sLdapPasscodes.Substring(7, 5)
                    mydebug.message("a", "auth.auth.Stored Passcode=********")
                    If sDayCode(1) <> "######" And sDayCode(1) = sDTMF Then
                        mydebug.message("a", "auth.auth.Passcode Checked Out OK")
                        Dim dToday As Date
                        dToday = DateTime.UtcNow
                        mydebug.message("a", "auth.auth.Current Time=" & dToday.ToString)
                        Dim dResponseCodeTime As Date
                        dResponseCodeTime = New DateTime(2000, 1, 1, CInt(sTempResponseCodeHashed.Substring(0, 2)), CInt(sTempResponseCodeHashed.Substring(2, 2)), CInt(sTempResponseCodeHashed.Substring(4, 2)))
                        dResponseCodeTime = dResponseCodeTime.AddDays(CDbl(sTempChallengeHashed))
                        mydebug.message("a", "auth.auth.Stored Time=" & dResponseCodeTime.ToString)
                        Dim dTimeoutTime As Date
                        dTimeoutTime = dResponseCodeTime.AddMinutes(envm.iVoiceCallExpire)
                        mydebug.message("a", "auth.auth.Stored Time Plus Timeout=" & dTimeoutTime.ToString)
                        If dToday < dTimeoutTime Then
                            mydebug.message("a", "auth.auth.Passcode OK")
                            If envm.bRealTimePINFirst Then
                                sStatus = "OK,AUTHOK"
                                bSave = True
                            End If
                            bPasscodeOK = True
                            bSendPasscode = False
                            sPasscodeToLock = sEnteredPasscode
                            GoTo CheckPin
                        Else
                            mydebug.message("a", "auth.auth.One Time Passcode Expired")
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "One Time Passcode Expired From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bPasscodeOK = True
                            GoTo InValidPIN
                        End If
                    Else
                        mydebug.message("a", "auth.auth.One Time Passcode Bad")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        bSendPasscode = False
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If

                ElseIf Left(sLdapPasscodes, 1) = "S" Then
                    mydebug.message("a", "auth.auth.Checking Soft Token")
                    ' A push is tried only when OneSwipe is allowed, the entered code is exactly
                    ' "#" and "-nopush" was not given. If the push succeeds it jumps to
                    ' InSoftToken as an accepted code. If it fails without needing help, the login
                    ' is denied. If it fails and help is needed, the normal token check runs on
                    ' "#".
                    If envm.bOneSwipeAllowOnLine AndAlso sEnteredPasscode = "#" AndAlso Not bNoPasscodeEntered Then
                        Dim bPushNeedHelp As Boolean
                        bPushNeedHelp = False
                        If PushCheck(sLdapPasscodes, bPushNeedHelp) Then
                            bPushOK = True
                            GoTo InSoftToken
                        End If
                        If Not bPushNeedHelp Then GoTo InValidPIN
                    End If
' SoftToken is re-entered by the NFC flow below once sSessionKey has been rebuilt. GetInfo loads
' the token from the passcode data, and a reply not starting "OK" ends the request with that
' reply.
SoftToken:
                    Mode = eMode.SOFTTOKEN
                    softtoken.bAllowNextToken = True
                    softtoken.sPasscodes = sLdapPasscodes
                    sThirdPartyRadiusReply = softtoken.GetInfo
                    If Left(sThirdPartyRadiusReply, 2) <> "OK" Then
                        mydebug.message("a", "auth.auth.softtoken returned error " & sThirdPartyRadiusReply)
                        sStatus = sThirdPartyRadiusReply
                        GoTo Err_Renamed
                    End If

                    'next token code required
                    If InStr(sSessionKey, "=") > 0 Then
                        mydebug.message("a", "auth.auth.next token code check required")
                        softtoken.ulLastAuthCount = CUInt(Mid(sSessionKey, InStr(sSessionKey, "=") + 1))
                        mydebug.message("a", "auth.auth.last auth count set to " & CStr(softtoken.ulLastAuthCount))
                        If Not checksessionkey(sLdapPasscodes & "=" & CStr(softtoken.ulLastAuthCount), sSessionKey) Then
                            sStatus = "OK,DENIED"
                            bSendPasscode = False
                            bPasscodeOK = True
                            GoTo InValidPIN
                        End If
                        sThirdPartyRadiusReply = ""
                        sThirdPartyRadiusReply = softtoken.checknexttoken(sEnteredPasscode)
                        If Left(sThirdPartyRadiusReply, 2) <> "OK" Then
                            mydebug.message("a", "auth.auth.softtoken returned error " & sThirdPartyRadiusReply)
                            sStatus = sThirdPartyRadiusReply
                            GoTo Err_Renamed
                        End If
                        If sThirdPartyRadiusReply = "OK,Accepted" Then
                            mydebug.message("a", "auth.auth.Passcode OK")
                            bSave = True
                            bPasscodeOK = True
                            bSkipCheckPin = True
                            GoTo CheckPin
                        Else
                            mydebug.message("a", "auth.auth.Next Token Code Incorrect")
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Next Token Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            sStatus = "OK,DENIED"
                            bPasscodeOK = True
                            GoTo InValidPIN
                        End If

                    End If
                    sThirdPartyRadiusReply = ""
                    ' The first code's reply decides the path. "OK,Accepted" accepts.
                    ' "OK,NextToken" either runs the NFC step or sets bNextTokenRequied for a
                    ' challenge reply. "OK,Denied,AlreadyUsed" and every other "OK" reply deny. A
                    ' reply not starting "OK" is returned as an error.
                    sThirdPartyRadiusReply = softtoken.checkpasscode(sEnteredPasscode)
                    mydebug.message("a", "auth.auth.softtoken returned " & sThirdPartyRadiusReply)
                    If Left(sThirdPartyRadiusReply, 2) <> "OK" Then
                        sStatus = sThirdPartyRadiusReply
                        GoTo Err_Renamed
                    End If

                    If sThirdPartyRadiusReply = "OK,Accepted" Then
InSoftToken:
                        mydebug.message("a", "auth.auth.Passcode OK")
                        GoTo CheckPin
                    Else
                        If sThirdPartyRadiusReply = "OK,NextToken" Then
                            mydebug.message("a", "auth.auth.Next Token Required")
                            ' In NFC mode both codes arrive in one request. The second code
                            ' becomes the entered code, and a session key is built exactly as for
                            ' a challenge reply: "SE", then the SHA-1 of the first 24 passcode
                            ' characters with seldap.sKey, then "=" and the count. SoftToken then
                            ' sees the "=" and runs checknexttoken within this same request.
                            If bUseTwoStepAuthenticationNFC Then
                                sEnteredPasscode = sNextPasscode
                                sTempData = sUserData.Substring(17, 24) & "=" & CStr(softtoken.ulLastAuthCount)
                                mydebug.message("a", "auth.auth.passcode data and last auth count to hash with sKey=********")
                                sSessionKey = "SE" & oCrypt.HashSha1(sTempData & seldap.sKey) & "=" & CStr(softtoken.ulLastAuthCount)
                                mydebug.message("a", "auth.auth.SessionKey=" & sSessionKey)
                                GoTo SoftToken
                            End If
                            bNextTokenRequied = True
                            GoTo CheckPin
                        ElseIf sThirdPartyRadiusReply = "OK,Denied,AlreadyUsed" Then
                            mydebug.message("a", "auth.auth.One Time Passcode Already Used")
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Soft Token Code Already Used Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            sStatus = "OK,DENIED"
                            bPasscodeOK = True
                            GoTo InValidPIN
                        Else
                            mydebug.message("a", "auth.auth.One Time Passcode Bad")
                            log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect Soft Token Code Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            sStatus = "OK,DENIED"
                            bPasscodeOK = True
                            GoTo InValidPIN
                        End If
                    End If

                ElseIf Left(sLdapPasscodes, 1) = "M" Then
                    ' Three-code example: "M111111222222333333" gives the slots "111111", "222222"
                    ' and "333333"; Right takes the last six characters of the whole string. Any
                    ' slot matching the entered code accepts.
                    Dim sTempPasscodes As String
                    sTempPasscodes = Mid(sLdapPasscodes, 2)
                    sDayCode(1) = Left(sTempPasscodes, 6)
                    sDayCode(2) = Mid(sTempPasscodes, 7)
                    sDayCode(2) = Left(sDayCode(2), 6)
                    sDayCode(3) = Right(sTempPasscodes, 6)
                    If sDayCode(1) <> "######" And sDayCode(1) = sEnteredPasscode Or sDayCode(2) <> "######" And sDayCode(2) = sEnteredPasscode Or sDayCode(3) <> "######" And sDayCode(3) = sEnteredPasscode Then
                        mydebug.message("a", "auth.auth.Passcode OK")
                        Mode = eMode.THREECODES
                    Else
                        mydebug.message("a", "auth.auth.One Time Passcode Bad")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode (Three Codes) Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If
                Else
                    ' The default one-time type reads the same three slots from the start of the
                    ' passcode data, with no prefix character.
                    sDayCode(1) = Left(sLdapPasscodes, 6)
                    sDayCode(2) = Mid(sLdapPasscodes, 7)
                    sDayCode(2) = Left(sDayCode(2), 6)
                    sDayCode(3) = Right(sLdapPasscodes, 6)
                    If sDayCode(1) <> "######" And sDayCode(1) = sEnteredPasscode Or sDayCode(2) <> "######" And sDayCode(2) = sEnteredPasscode Or sDayCode(3) <> "######" And sDayCode(3) = sEnteredPasscode Then
                        mydebug.message("a", "auth.auth.Passcode OK")
                        Mode = eMode.ONETIME
                    Else
                        mydebug.message("a", "auth.auth.One Time Passcode Bad")
                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect One Time Passcode Received From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sStatus = "OK,DENIED"
                        bPasscodeOK = True
                        GoTo InValidPIN
                    End If
                End If

                '###############################
                '##### PIN CHECKING
                '###############################
CheckPin:
                ' PIN checking runs unless a second phase or next-code step has already checked
                ' the PIN. The directory-password branch applies only to non-ADAM directories.
                ' Within it, the password is the input minus its last 44 or last 6 characters. The
                ' whole input is the password for PIN-first real-time or voice logins, and for
                ' two-step voice.
                If Not bSkipCheckPin Then
                    If sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
                        mydebug.message("a", "auth.auth.Pin Source=WINDOWS")
                        ' VB precedence makes this (not REALTIME and not VOICECALL) or not
                        ' PIN-first.
                        If Not (Mode = eMode.REALTIME) And Not (Mode = eMode.VOICECALL) Or Not envm.bRealTimePINFirst Then
                            If Not bUseTwoStepAuthentication Or Not (Mode = eMode.VOICECALL) Then
                                If sPasscode.Length < 7 Then
                                    mydebug.message("a", "auth.auth.Ldap Password & Passcode must be at least 7 long")
                                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Too Short " & seldap.sLdapType & " Password & Passcode must be at least 7 long, try setting Authenticate passcode only in Radius settings", log.AlertType.None)
                                    GoTo InValidPIN
                                End If
                                ' Example: "abc123456" sends "abc" to the directory. An input of
                                ' 44 or more characters drops the trailing token instead.
                                If sPasscode.Length >= 44 Then
                                    sTempData = Left(sPasscode, sPasscode.Length - 44)
                                ElseIf sPasscode.Length > 6 Then
                                    sTempData = Left(sPasscode, sPasscode.Length - 6)
                                End If
                            Else
                                sTempData = sPasscode
                            End If
                        Else
                            sTempData = sPasscode
                        End If
                        sThirdPartyRadiusReply = ""
                        sThirdPartyRadiusReply = seldap.authldapuser(sTempData)
                        If sThirdPartyRadiusReply = "OK" Then
                            mydebug.message("a", "auth.auth.Pin checked out OK")
                        Else
                            If sThirdPartyRadiusReply = "DENIED" Then
                                ' For AD-type directories a refused password is diagnosed from the
                                ' standard flags. userAccountControl bit 2 means disabled.
                                ' msDS-User-Account-Control-Computed bit 16 means locked out and
                                ' bit 8388608 means the password must be changed. The last case,
                                ' with the password feature on, sets bPasswordWarning and requests
                                ' a code so InValidPIN can still send one.
                                If Left(seldap.sLdapType, 2) = "AD" Then
                                    Dim iAccountControl As Integer
                                    Dim iAccountControlComputed As Integer
                                    iAccountControl = CInt(seldap.getoneproperty(sDN, "userAccountControl"))
                                    mydebug.message("a", "auth.auth.AccountControl=" & CStr(iAccountControl))
                                    iAccountControlComputed = CInt(seldap.getoneproperty(sDN, "msDS-User-Account-Control-Computed"))
                                    mydebug.message("a", "auth.auth.AccountControlComputed=" & CStr(iAccountControlComputed))
                                    If CBool(iAccountControl And 2) Then
                                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, seldap.sLdapType & " Account Disabled ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.UserDisabled)
                                    ElseIf CBool(iAccountControlComputed And 16) Then
                                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, seldap.sLdapType & " Account Locked ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.UserDisabled)
                                    ElseIf CBool(iAccountControlComputed And 8388608) Then
                                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Account Requires AD Password Changing ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.UserDisabled)
                                        If envm.bPassword_Enabled And sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
                                            bPasswordWarning = True
                                            bSendPasscode = True
                                            bPasscodeOK = True
                                        End If
                                    Else
                                        log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect " & seldap.sLdapType & " Password (Length Received=" & CStr(sTempData.Length) & ") ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                                    End If
                                Else
                                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect " & seldap.sLdapType & " Password (Length Received=" & CStr(sTempData.Length) & ") ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                                End If
                                ' Both branches go to InValidPIN. The day-code case first clears
                                ' bSendPasscode, so updateuser is not asked to send.
                                If Left(sLdapPasscodes, 1) = "D" Then
                                    bSendPasscode = False
                                    GoTo InValidPIN
                                Else
                                    GoTo InValidPIN
                                End If
                            End If
                            mydebug.message("a", "auth.auth.authldapuser returned error " & sThirdPartyRadiusReply)
                            sStatus = sThirdPartyRadiusReply
                            GoTo Err_Renamed
                        End If
                        ' After the password is accepted, the code is reset to the last six
                        ' characters of the input.
                        If sPasscode.Length > 6 Then
                            sEnteredPasscode = sPasscode.Substring(sPasscode.Length - 6)
                        End If
                    ElseIf sPinSource = "NONE" Then
                        mydebug.message("a", "auth.auth.Pin Source=NONE, authenticating passcode only")
                    ElseIf seldap.sLdapType = "ADAM" And seldap.bLdapPasscodeOnly Then
                        mydebug.message("a", "auth.auth.Ldap Type=ADAM and LDapPasscodeOnly is set to True, authenticating passcode only")
                    ElseIf seldap.sLdapType = "ADAM" And bCalledByEnrol And bPinBlank Then
                        mydebug.message("a", "auth.Ldap Type=ADAM and CalledByEnrol=True and PinBlank=True, need to enrol ADAM PIN, authenticating passcode only")
                    Else
                        sTempData = Mid(sUserData, 3)
                        sTempData = Left(sTempData, iPinLength)
                        mydebug.message("a", "auth.auth.Pin Source=LORVILIN, data from Ldap=********")
                        ' The whole input is the PIN for PIN-first real-time or two-step logins
                        ' and for voice; otherwise it is the first iPinLength characters. For
                        ' example, stored "1234" matches input "1234987654". The log compares
                        ' lengths with the configured envm.iPinLength, which is not the stored
                        ' length used for matching.
                        If Mode = eMode.REALTIME And envm.bRealTimePINFirst Or bUseTwoStepAuthentication And envm.bRealTimePINFirst Or Mode = eMode.VOICECALL Then
                            sEnteredPIN = sPasscode
                        Else
                            sEnteredPIN = Left(sPasscode, iPinLength)
                        End If
                        If sEnteredPIN = sTempData Then
                            mydebug.message("a", "auth.auth.Pin checked out OK")
                        Else
                            If sEnteredPIN.Length = envm.iPinLength Then
                                log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect PIN ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            Else
                                log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Incorrect PIN Length Received " & CStr(sEnteredPIN.Length) & " Should Be " & CStr(envm.iPinLength) & " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            End If
                            If Left(sLdapPasscodes, 1) = "D" Then
                                bSendPasscode = False
                                GoTo InValidPIN
                            Else
                                GoTo InValidPIN
                            End If
                        End If
                        ' If no code was taken earlier, one is derived now: the input minus the
                        ' PIN, or the whole input when real-time and PIN-first settings apply.
                        If sEnteredPasscode = "" Then
                            If Not (Mode = eMode.REALTIME) And Not envm.bRealTimePINFirst Or bUseTwoStepAuthentication And Not envm.bRealTimePINFirst Then
                                sEnteredPasscode = Mid(sPasscode, iPinLength + 1)
                            Else
                                sEnteredPasscode = sPasscode
                            End If
                        End If
                        mydebug.message("a", "auth.auth.sPasscode_nopin=********")
                    End If
                End If

                ' Logging depends on the method. Static methods and tokens log an acceptance and
                ' stop any code send. During the PIN step of a two-step login, logpin replaces the
                ' acceptance entry.
                If bYubikeyOK Then
                    log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Yubikey Serial " & sYubikeySerial & " From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    bSendPasscode = False
                ElseIf Left(sLdapPasscodes, 2) = "PW" Then
                    If Not bUseTwoStepAuthentication Or bSkipCheckPin Then
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Static Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    Else
                        logpin()
                    End If
                    bSendPasscode = False
                ElseIf Left(sLdapPasscodes, 1) = "D" Then
                    If Not bUseTwoStepAuthentication Or bSkipCheckPin Then
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Day Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    Else
                        logpin()
                    End If
                    bSendPasscode = False
                ElseIf Left(sLdapPasscodes, 1) = "T" Then
                    If Not bUseTwoStepAuthentication Or bSkipCheckPin Then
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Tmp Static Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    Else
                        logpin()
                    End If
                    bSendPasscode = False
                ElseIf Left(sLdapPasscodes, 1) = "R" Then
                    ' In the first real-time phase only PIN-first logs the PIN. In the second
                    ' phase the acceptance is logged here only without PIN-first, because with
                    ' PIN-first it was logged during the code check.
                    If Not bRealTimePostChallenge Then
                        If envm.bRealTimePINFirst Then
                            logpin()
                        End If
                    ElseIf Not envm.bRealTimePINFirst Then
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    End If
                ElseIf Left(sLdapPasscodes, 1) = "V" Then
                    If Not bRealTimePostChallenge Then
                        logpin()
                        bHideEntryBox = True
                    Else
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Voice Call One Time Code From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    End If
                ElseIf Left(sLdapPasscodes, 1) = "S" Then
                    ' A soft-token acceptance is logged only when it did not come from a push.
                    ' With OneSwipe on, entries 11 and 12 of attribute2 are then blanked.
                    If Not bUseTwoStepAuthentication Or bSkipCheckPin Then
                        If Not bPushOK Then
                            log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with Soft Token From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                            If envm.bOneSwipeAllowOnLine Then
                                ' TIDY UP SEB AND SEC ON USER PROFILE
                                mydebug.message("a", "auth.auth.clearing SEB and SEC")
                                seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 11, "", False, 12, "", False)
                            End If
                        End If
                    Else
                        logpin()
                        ' NFC: after the PIN step, two-step mode is switched off and CheckPasscode
                        ' is re-entered with the first code, so the remaining soft-token checks
                        ' for this request run there.
                        If bUseTwoStepAuthenticationNFC Then
                            sEnteredPasscode = sFirstPasscode
                            bUseTwoStepAuthentication = False
                            bSkipCheckPin = True
                            mydebug.message("NFCOnly detected so setting use two step to false and jumping to checkpasscode")
                            GoTo CheckPasscode
                        End If

                        ' For a two-step soft token with OneSwipe, a push is started and awaited
                        ' here. On success the request is accepted and bRealTimePostChallenge is
                        ' set True, which stops CompileOutput from turning the status into a
                        ' session challenge. A failure without help denies, and a failure needing
                        ' help sets bPushTimedOut.
                        If envm.bOneSwipeAllowOnLine AndAlso Not bNoPasscodeEntered Then
                            If PushInit(sLdapPasscodes) Then
                                Dim bNeedHelp As Boolean = False
                                If PushCheck(sLdapPasscodes, bNeedHelp) Then
                                    bSave = True
                                    sStatus = "OK,AUTHOK"
                                    bPasscodeOK = True
                                    bRealTimePostChallenge = True
                                Else
                                    If Not bNeedHelp Then GoTo InValidPIN
                                    bPushTimedOut = True
                                End If
                            End If
                        Else
                            mydebug.message("a", "auth.auth.bOneSwipeAllowOnLine set to False skipping OneSwipe Online")
                        End If
                    End If
                    bSendPasscode = False
                ElseIf Left(sLdapPasscodes, 1) = "M" Then
                    If Not bUseTwoStepAuthentication Or bSkipCheckPin Then
                        log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode (Three Codes) From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                        sPasscodeToLock = sEnteredPasscode
                        mydebug.message("a", "auth.auth.sPasscodeToLock=********")
                    Else
                        logpin()
                        bSendPasscode = False
                    End If
                ElseIf Not bUseTwoStepAuthentication Or bSkipCheckPin Then
                    log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Access Accepted with One Time Passcode From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    sPasscodeToLock = sEnteredPasscode
                    mydebug.message("a", "auth.auth.sPasscodeToLock=********")
                Else
                    logpin()
                    bSendPasscode = False
                End If

                ' Every path reaching here is a success by default; the checks below only refine
                ' the reply.
                bSave = True
                sStatus = "OK,AUTHOK"
                bPasscodeOK = True

                ' The first phase of a real-time or voice login succeeds with a send request and
                ' goes straight to CompileOutput. There the status is replaced by a session reply.
                If Left(sLdapPasscodes, 1) = "R" And Not bRealTimePostChallenge Then
                    mydebug.message("a", "auth.auth.Real time auth set, this is the first communication, skipping passcode check")
                    sStatus = "OK,AUTHOK"
                    bPasscodeOK = True
                    bSave = True
                    bSendPasscode = True
                    GoTo CompileOutput
                End If
                If Left(sLdapPasscodes, 1) = "V" And Not bRealTimePostChallenge Then
                    mydebug.message("a", "auth.auth.Voice Call auth set, this is the first communication, skipping passcode check")
                    sStatus = "OK,AUTHOK"
                    bPasscodeOK = True
                    bSave = True
                    bSendPasscode = True
                    GoTo CompileOutput
                End If
                mydebug.message("a", "auth.auth.bSendPasscode=" & CStr(bSendPasscode))
                ' When a next code is required, the reply is "OK,SESSION,<key>", and the key
                ' carries the auth count after "=" for the follow-up request. Leaving through
                ' Err_Renamed skips both the role suffix and updateuser.
                If bNextTokenRequied Then
                    sTempData = sUserData.Substring(17, 24) & "=" & CStr(softtoken.ulLastAuthCount)
                    mydebug.message("a", "auth.auth.passcode data and last auth count to hash with sKey=********")
                    sNewSessionKey = "SE" & oCrypt.HashSha1(sTempData & seldap.sKey) & "=" & CStr(softtoken.ulLastAuthCount)
                    mydebug.message("a", "auth.auth.SessionKey=" & sNewSessionKey)
                    log.Add(log.MessageType.Information, sUserIDFQ, "Next Token Code Required From Soft Token ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, log.AlertType.None)
                    sStatus = "OK,SESSION," & sNewSessionKey
                    sReplyMessage = "Enter Next Code"
                    GoTo Err_Renamed
                End If

                '### check for admin or offline laptop
                sTempData = Mid(sUserData, 2)
                sTempData = Left(sTempData, 1)
                mydebug.message("a", "auth.auth.Admin / Offline Status=" & sTempData)
                ' The second character of the record gives the role suffix. "1" or "3" give ADMIN,
                ' "4" or "5" HELPDESK, "6" or "7" CONFIG, "8" or "9" LOG, and anything else NONE.
                ' For example, "3" yields "OK,AUTHOK,ADMIN". The comparison with numbers converts
                ' the character, so a non-digit raises an error.
                If sTempData = 1 Or sTempData = 3 Then
                    sUserIDStatus = "ADMIN"
                ElseIf sTempData = 4 Or sTempData = 5 Then
                    sUserIDStatus = "HELPDESK"
                ElseIf sTempData = 6 Or sTempData = 7 Then
                    sUserIDStatus = "CONFIG"
                ElseIf sTempData = 8 Or sTempData = 9 Then
                    sUserIDStatus = "LOG"
                Else
                    sUserIDStatus = "NONE"
                End If
                sStatus = sStatus & "," & sUserIDStatus
                GoTo CompileOutput

' Every PIN and code failure for a managed user converges here. bPasscodeOK is forced True so
' updateuser still runs. Sending is stopped for PW, T, R and V, and for a two-step request whose
' PIN was not yet accepted. A password-change warning with a mobile value other than empty or
' "User Enrol" re-enables sending.
InValidPIN:
                mydebug.message("a", "auth.auth.Pin Bad")
                sStatus = "OK,DENIED"
                bPasscodeOK = True
                If Left(sLdapPasscodes, 2) = "PW" Or Left(sLdapPasscodes, 1) = "T" Or Left(sLdapPasscodes, 1) = "R" Or Left(sLdapPasscodes, 1) = "V" Then
                    bSendPasscode = False
                End If
                If bUseTwoStepAuthentication And Not bSkipCheckPin Then
                    bSendPasscode = False
                End If
                If bPasswordWarning And ((sMobile <> "") And (sMobile <> "User Enrol")) Then
                    bSendPasscode = True
                End If
                ' A denied soft-token login with OneSwipe on clears the same two attribute entries
                ' as a successful one.
                If Left(sLdapPasscodes, 1) = "S" AndAlso envm.bOneSwipeAllowOnLine Then
                    ' TIDY UP SEB AND SEC ON USER PROFILE
                    mydebug.message("a", "auth.auth.clearing SEB and SEC")
                    seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 11, "", False, 12, "", False)
                End If
            Else
                ' Disabled users are denied without bPasscodeOK, so CompileOutput makes no update.
                If Left(sUserData, 1) = "2" Then
                    mydebug.message("a", "auth.auth.User is disabled as ICE is not enabled")
                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login Request From ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Rejected As ICE Users are not enabled", log.AlertType.None)
                Else
                    mydebug.message("a", "auth.auth.User is disabled")
                    log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Login Request From Client IP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID & " Rejected As User is Disabled", log.AlertType.None)
                End If
                sStatus = "OK,DENIED"
            End If
        End If

        '### COMPILE OUTPUT STRING
CompileOutput:
        ' updateuser receives the record, the save and send flags, the destination and the code to
        ' lock. A reply starting "ERR," replaces the status.
        If bPasscodeOK Then
            sThirdPartyRadiusReply = ""
            sThirdPartyRadiusReply = updateuser(sUserData, bSave, bSendPasscode, sMobile, sPasscodeToLock)
            If Left(sThirdPartyRadiusReply, 4) = "ERR," Then
                sStatus = sThirdPartyRadiusReply
            End If
            ' After a saved first phase of a real-time, voice or two-step login, the status
            ' becomes "OK,SESSION," plus sNewSessionKey. This method assigns that key itself only
            ' on the next-code path.
            If Left(sLdapPasscodes, 1) = "R" And Not bRealTimePostChallenge And bSave Or bUseTwoStepAuthentication And Not bRealTimePostChallenge And bSave Or Left(sLdapPasscodes, 1) = "V" And Not bRealTimePostChallenge And bSave Then
                mydebug.message("a", "auth.auth.SessionKey=" & sNewSessionKey)
                sStatus = "OK,SESSION," & sNewSessionKey
            End If
        End If

' Err_Renamed is the shared exit for errors, denials, challenges and successes alike; whatever
' sStatus holds becomes the return value.
Err_Renamed:
        mydebug.message("a", "auth.auth.returning " & sStatus)
        auth = sStatus
        Exit Function
ErrHandler:
        ' Only a real error produces the "ERR," reply.
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.auth.---------- WARNING ERROR " & Err.Description)
            sStatus = "ERR," & Err.Description
            mydebug.message("a", "auth.auth.returning " & sStatus)
            auth = sStatus
            Exit Function
        End If
    End Function
End Class
