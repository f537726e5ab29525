Imports System.Management
Imports System.Web.Script.Serialization

Partial Friend Class Authenticator


    ''' <summary>
    ''' Rewrites the user's record string after an authentication attempt and writes it back through
    ''' seldap.setldap. The record keeps a failed-attempt digit at character 11, a five-character
    ''' last-login field at characters 13 to 17 and the passcode store from character 18. The method
    ''' may send a new passcode through sendauthcode2 and updates the shared fields iFailedAuth,
    ''' sLdapPasscodes, bPinEnrol, sMultiPasscode1 to 3 and sNewSessionKey.
    ''' </summary>
    Private Function updateuser(ByVal sUserData As String, ByVal bAuthOK As Boolean, ByVal bSendPassCode As Boolean, ByVal sMobile As String, ByVal sPCodeToLock As String) As String
        Dim sUserLdapData, sNewUserDate, sResult As String, sNew As String, sSetResult As String
        Dim iloop As Int16, iNumberOfDaysSinseStartOf2000 As Long, sCodes, sHashedData As String
        Dim dNow, dStart As Date, dNowA As DateTime
        Dim sPcodes() As String


        ' Any runtime error jumps to Whoops and the method returns at once, so nothing after the
        ' failing statement runs and the record is not written.
        On Error GoTo Whoops
        mydebug.message("a", "auth.updateuser.sPCodeToLock set")
        mydebug.message("a", "auth.updateuser.sMobile=" & sMobile)

        ' CInt raises an error on a non-digit here, which ends the method through the handler.
        iFailedAuth = CInt(Left(Mid(sUserData, 11), 1))
        sLdapPasscodes = Mid(sUserData, 18)
        mydebug.message("a", "auth.updateuser.LDAP Passcodes read")
        ' Slots 1 to 3 hold the three passcodes, and slot 0 is never used.
        ReDim sPcodes(3)
        ' An empty store makes Substring throw, which also lands in the error handler.
        If sLdapPasscodes.Substring(0, 1) = "S" Then
            ' In "S" mode slot 1 holds either the whole stored string or the soft token's
            ' passcodes when those are set, and slots 2 and 3 are cleared.
            If softtoken.sPasscodes = "" Then
                sPcodes(1) = sLdapPasscodes
            Else
                sPcodes(1) = softtoken.sPasscodes
            End If

            sPcodes(2) = "" : sPcodes(3) = ""
        Else

            If sLdapPasscodes.Substring(0, 1) = "V" Then
                sPcodes(1) = Left(sLdapPasscodes, 6)
                sPcodes(2) = Mid(sLdapPasscodes, 7) : sPcodes(2) = Left(sPcodes(2), 6)
                sPcodes(3) = Right(sLdapPasscodes, 7)
            Else
                ' The "M" prefix is dropped before splitting. For example, "MABCDEFGHIJKLMNOPQR"
                ' gives ABCDEF, GHIJKL and MNOPQR.
                If sLdapPasscodes.Substring(0, 1) = "M" Then
                    sCodes = Mid(sLdapPasscodes, 2)
                    mydebug.message("a", "auth.updateuser.sCodes=" & sCodes)
                    sPcodes(1) = Left(sCodes, 6)
                    sPcodes(2) = Mid(sCodes, 7) : sPcodes(2) = Left(sPcodes(2), 6)
                    sPcodes(3) = Right(sCodes, 6)
                Else
                   ' Any other prefix is split the same way without dropping a character, so the
                   ' first code keeps a leading mode letter such as "D" or "R".
                   sPcodes(1) = Left(sLdapPasscodes, 6)
                    sPcodes(2) = Mid(sLdapPasscodes, 7) : sPcodes(2) = Left(sPcodes(2), 6)
                    sPcodes(3) = Right(sLdapPasscodes, 6)
                End If
            End If
        End If
        mydebug.message("a", "auth.updateuser.sPcode1 read")
        mydebug.message("a", "auth.updateuser.sPcode2 read")
        mydebug.message("a", "auth.updateuser.sPcode3 read")

        If bAuthOK Then

            'reset the fradulant usage number of fals attempts
            dNowA = DateTime.Now
            ' dStart is a fixed date given in ticks. The whole-day count from it to now becomes
            ' the new last-login field.
            dStart = New DateTime(630822816000000000)
            dNow = Now
            iNumberOfDaysSinseStartOf2000 = DateDiff(DateInterval.Day, dStart, dNowA)
            mydebug.message("a", "auth.updateuser.Number Of Days sense 1/1/2000= " & iNumberOfDaysSinseStartOf2000)

            ' The access attribute is only touched when neither bIceEnabled nor bCalledByEnrol is
            ' set.
            If Not bIceEnabled And Not bCalledByEnrol Then
                Dim sTempUserDate As String = "00000"
                Dim sEnableDate As String = "00000"
                Dim sAccessPasword As String = ""


                seldap.getonepropertymulti(UserDn, seldap.sLdapAttribute2, 10, True)
                Dim s As String = seldap.LDAPValue
                ' The attribute holds a five-character date, a five-character enable date and then
                ' one access letter. For example, "1234567890A" gives "12345", "67890" and "A".
                ' Missing parts keep "00000" and an empty letter.
                If s <> "" Then
                    sTempUserDate = Left(s, 5)
                    mydebug.message("a", "auth.updateuser.Existing sTempUserDate=" & sTempUserDate)

                    If s.Length > 5 Then
                        sEnableDate = Mid(s, 6)

                        If sEnableDate.Length > 5 Then
                            sAccessPasword = sEnableDate.Substring(5, 1)
                            sEnableDate = Left(sEnableDate, 5)
                        End If
                    End If
                End If

                mydebug.message("a", "auth.updateuser.Existing sEnableDate=" & sEnableDate)
                mydebug.message("a", "auth.updateuser.Existing sAccessPasword=" & sAccessPasword)
                ' The letter records which login kinds have succeeded. A secure-password login
                ' turns "A" into "B" and any other letter into "P". Any other login turns "P" into
                ' "B" and any other letter into "A".
                If bCalledBySecurPassword Then
                    If sAccessPasword = "A" Then sAccessPasword = "B" Else sAccessPasword = "P"
                Else
                    If sAccessPasword = "P" Then sAccessPasword = "B" Else sAccessPasword = "A"
                End If
                ' Both dates go back unchanged, so only the letter can differ from what was read.
                seldap.setonepropertymulti(UserDn, seldap.sLdapAttribute2, 10, sTempUserDate & sEnableDate & sAccessPasword, True)

            End If
            ' A four-digit count gets one leading zero so the field stays five characters, for
            ' example 8765 becomes "08765". Larger counts are used as they are.
            If iNumberOfDaysSinseStartOf2000 < 10000 Then
                sNewUserDate = "0" & iNumberOfDaysSinseStartOf2000
            Else
                sNewUserDate = iNumberOfDaysSinseStartOf2000
            End If
            ' Enrolment keeps the stored last-login field instead.
            If bCalledByEnrol Then
                'ignore date rec
                sNewUserDate = sUserData.Substring(12, 5)
            End If

            ' Splices the five-character date into characters 13 to 17 and leaves the rest of the
            ' record as it was.
            sNew = Left(sUserData, 12) : sUserData = sNew & sNewUserDate & Mid(sUserData, 18)
            mydebug.message("a", "auth.updateuser.Last login date set to " & sNewUserDate)

            bHelpdesk_Enrol = False

            ' These enrolment kinds cancel the send on success. The enrolment rules further down
            ' can turn it back on.
            If bMobileNumberEnrol Then bSendPassCode = False
            If bSoftTokenEnrol Then bSendPassCode = False
            If bVoiceCallEnrol Then bSendPassCode = False

            'reset the failed logon count
            If (sLdapPasscodes.Substring(0, 1) = "R" And Not bRealTimePostChallenge) Or (bUseTwoStepAuthentication And Not bRealTimePostChallenge) _
             Or (sLdapPasscodes.Substring(0, 1) = "V" And Not bRealTimePostChallenge) Then

                ' With no PIN source, the count goes up by one even on success in these modes,
                ' instead of being cleared.
                If sPinSource = "NONE" Then
                    iFailedAuth += 1
                    mydebug.message("a", "auth.updateuser.failed auth updated to " & iFailedAuth)
                End If
                If envm.bGroupDeploySentAtEnrol And bCalledByEnrol Then
                    bSendPassCode = True
                End If
            Else
                iFailedAuth = 0
                mydebug.message("a", "auth.updateuser.Failed Auth Reset To 0")
            End If


            ' ===================================================================================
            'Set up the LDAP stored Passcodes .This bit will rotiate the passcodes amongst
            'the interface


            If sLdapPasscodes.Substring(0, 1) = "D" Then
                Dim s As Int16

                ' "D" mode reads a digit from the second character, and values 2 and 3 leave the
                ' codes as parsed. If passcode 1 was used, 0 or 4 maps to 2 and other values to 3.
                ' For example, "D0" becomes "D2####", and slot 2 becomes "##" plus characters 9 to
                ' 12. If it was not used, 0 or 4 maps to 4 and others to 5, keeping characters 3
                ' to 6.
                s = CShort(sLdapPasscodes.Substring(1, 1))
                If s < 2 Or s > 3 Then
                    If bPasscode1Used Then

                        If s = 0 Or s = 4 Then
                            s = 2
                        Else
                            s = 3
                        End If
                        sPcodes(1) = "D" & s & "####" : sPcodes(2) = "##" & sLdapPasscodes.Substring(8, 4)
                    Else

                        If s = 0 Or s = 4 Then
                            s = 4
                        Else
                            s = 5
                        End If
                        sPcodes(1) = "D" & s & sLdapPasscodes.Substring(2, 4)
                    End If
                End If
            Else
                ' Real-time and voice stores are cleared to "#" placeholders on success. Voice
                ' keeps character 19 of the old store at the end of slot 3.
                If sLdapPasscodes.Substring(0, 1) = "R" Then
                    sPcodes(1) = "R#####" : sPcodes(2) = "######" : sPcodes(3) = "######"
                Else
                    If sLdapPasscodes.Substring(0, 1) = "V" Then
                        sPcodes(1) = "V#####" : sPcodes(2) = "######" : sPcodes(3) = "######" & sLdapPasscodes.Substring(18, 1)
                    Else
                        If sLdapPasscodes.Substring(0, 1) = "S" Then
                            If softtoken.sPasscodes = "" Then
                                sPcodes(1) = sLdapPasscodes
                            Else
                                sPcodes(1) = softtoken.sPasscodes
                            End If

                            sPcodes(2) = "" : sPcodes(3) = ""
                        Else
                            ' A code equal to sPCodeToLock is used up. In "M" mode each match gets
                            ' a new random six-character code. Other modes do the same only with
                            ' b3OneTimeCodes set, and otherwise blank it to "######".
                            If sLdapPasscodes.Substring(0, 1) = "M" Then
                                For iloop = 1 To 3
                                    If sPcodes(iloop) = sPCodeToLock Then
                                        mydebug.message("a", "auth.updateuser.Replacing Passcode " & iloop)
                                        sPcodes(iloop) = oCrypt.Random(6)
                                    End If
                                Next
                            Else
                                For iloop = 1 To 3
                                    If sPcodes(iloop) = sPCodeToLock Then
                                        mydebug.message("a", "auth.updateuser.Deleting Passcode " & iloop)
                                        If AppEnvironment.b3OneTimeCodes Then
                                            sPcodes(iloop) = oCrypt.Random(6)
                                        Else
                                            sPcodes(iloop) = "######"
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If

        Else
            ' On failure only "R" and "V" stores are cleared, and other modes keep their parsed
            ' codes.
            If sLdapPasscodes.Substring(0, 1) = "R" Then

                sPcodes(1) = "R#####"
                sPcodes(2) = "######"
                sPcodes(3) = "######"

            ElseIf sLdapPasscodes.Substring(0, 1) = "V" Then

                sPcodes(1) = "V#####"
                sPcodes(2) = "######"
                sPcodes(3) = "######" & sLdapPasscodes.Substring(18, 1)
            End If
            mydebug.message("a", "auth.updateuser.passcodes reset")

            'failed auth
            If (sLdapPasscodes.Substring(0, 1) = "R" And bRealTimePostChallenge) Or (bUseTwoStepAuthentication And bRealTimePostChallenge) _
            Or (sLdapPasscodes.Substring(0, 1) = "V" And bRealTimePostChallenge) Then
                If sPinSource = "NONE" Then
                    iFailedAuth -= 1
                    mydebug.message("a", "auth.updateuser.failed auth updated to " & iFailedAuth)
                End If
            End If
            iFailedAuth += 1
            mydebug.message("a", "auth.updateuser.Failed Auth Updated To " & iFailedAuth)

        End If


        '==========================================================================================
        'These settings may well overide the bAuthOK so takeout any settings for bSendPassCode that would 
        'have allowed it to go through on any previous path. Remeber it might update on these changes
        'below
        If bCalledByEnrol And bDoingEnrol Then
            ' During enrolment the send is cancelled unless resend-after-auth is configured or a
            ' password warning is due. Real-time and voice stores are exempt.
            If Not envm.bEnrolResendPasscodeAfterAuth And Not bPasswordWarning _
             And sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V" Then
                mydebug.message("a", "auth.updateuser.EnrolResendPasscodeAfterAuth=False so skipping passcode resend")
                bSendPassCode = False
            End If
            ' When the resend is forced and no number is known, the user's mail attribute with an
            ' "EMAIL" prefix becomes the destination.
            If bRealTimePostChallenge And envm.bEnrolResendPasscodeAfterAuth And Not envm.bGroupDeploySentAtEnrol _
             And sLdapPasscodes.Substring(0, 1) <> "R" And sLdapPasscodes.Substring(0, 1) <> "V" Then
                mydebug.message("a", "auth.updateuser.EnrolResendPasscodeAfterAuth=True so passcode resend required")
                If sMobile = "" Then
                    sMobile = "EMAIL" & seldap.getoneproperty(UserDn, seldap.sLdapMailAttribute)
                End If
                bSendPassCode = True
            End If
        End If
        mydebug.message("a", "auth.updateuser.bSendPassCode=" & bSendPassCode)
        ' Reaching the lockout limit also enters the send path, even when no send was requested.
        If bSendPassCode Or iFailedAuth >= envm.iMaxFailedLogin Then
            ' These stores are left as they are. Only a password warning sends a message, and only
            ' to a real destination, with both flags False.
            If sLdapPasscodes.Substring(0, 2) = "PW" Or sLdapPasscodes.Substring(0, 1) = "T" Or sLdapPasscodes.Substring(0, 1) = "S" Then
                mydebug.message("a", "auth.updateuser.this passcode mode does not need updating")
                If bPasswordWarning And sMobile <> "" And sMobile <> "User Enrol" Then
                    sendauthcode2(sMobile, False, False)
                End If
            Else
                mydebug.message("a", "auth.updateuser.Mobile Number=" & sMobile)
                ' A missing destination records the error result, but the method carries on and
                ' still writes the record.
                If sMobile = "" Then
                    mydebug.message("a", "auth.updateuser.No Mobile number found")
                    sResult = "ERR,No mobile or email found, can't send next Passcode"
                End If
                mydebug.message("a", "auth.updateuser.Creating New Passcode")
                'If send passcode is false then no code is generated
                Dim bNewPINDueForEnrol As Boolean = False 'For session 7243 (VPN Cisco)
                If sPinSource = "LORVILIN" Then

                    'NOTE:----------This section shows true problems in the logic flow
                    'I am going to guess that the pin is passed only in a reply to the passcode
                    'sent when the pin mode is devivered. This ALSO activates the user but has another
                    'flaw. This means a user mjust already exist to be enrolled so user must not be needed.

                    ' If Pin in first 5 characters sent enable is true, pin is being enroled
                    '6/3/2011 24 characters into ldap necause of other requirements fro access mode
                    sNew = Mid(sUserData, 3) : sNew = Left(sNew, iPinLength) 'additional required for softtoken
                    Dim sBlank As String = ""
                    For iloop = 1 To iPinLength
                        sBlank = sBlank & "#"
                    Next
                    If sNew = sBlank Then
                        bPinEnrol = True

                        'This is blank pin so must be enroled again 
                        If bAuthOK And bPinMustBeBlank Then
                            bNewPINDueForEnrol = False 'OutofBand otherwise session 7243 VPN Cisco occured
                        Else
                            bNewPINDueForEnrol = True
                        End If
                    Else
                        bPinEnrol = False    'User has an exisitng pin (known as Logon)
                    End If

                    End If

                ' Placeholder slots 1 and 2 are refilled with random codes before sending, and
                ' slot 3 is not refilled here. "M" mode always refills; other non-D/R/V modes
                ' refill only with b3OneTimeCodes.
                If Left(sLdapPasscodes, 1) <> "D" And Left(sLdapPasscodes, 1) <> "R" And Left(sLdapPasscodes, 1) <> "V" Then
                    If AppEnvironment.b3OneTimeCodes Then

                        If sPcodes(2) = "######" Then
                            sPcodes(2) = oCrypt.Random(6)
                            mydebug.message("a", "auth.updateuser.Passcode 2 updated")
                        End If

                        If sPcodes(1) = "######" Then
                            sPcodes(1) = oCrypt.Random(6)
                            mydebug.message("a", "auth.updateuser.Passcode 3 updated")
                        End If

                    End If
                End If
                If Left(sLdapPasscodes, 1) = "M" Then

                    If sPcodes(2) = "######" Then
                        sPcodes(2) = oCrypt.Random(6)
                        mydebug.message("a", "auth.updateuser.Passcode 2 updated")
                    End If

                    If sPcodes(1) = "######" Then
                        sPcodes(1) = oCrypt.Random(6)
                        mydebug.message("a", "auth.updateuser.Passcode 3 updated")
                    End If

                End If

                ' The slots are copied in reverse order, so slot 3 becomes sMultiPasscode1.
                sMultiPasscode1 = sPcodes(3)
                sMultiPasscode2 = sPcodes(2)
                sMultiPasscode3 = sPcodes(1)

                Dim bUpdatePassword As Boolean = False
                If Left(sLdapPasscodes, 1) = "D" And envm.bMSPasswordUpdate Then
                    bUpdatePassword = True
                End If

                ' The returned hash becomes part of the new store for "R" and "V", and for other
                ' modes without b3OneTimeCodes.
                sHashedData = sendauthcode2(sMobile, bNewPINDueForEnrol, bUpdatePassword)

                'Store new passcodes in ldap
                If Left(sLdapPasscodes, 1) <> "D" Then
                    If sLdapPasscodes.Substring(0, 1) = "R" Then
                        mydebug.message("a", "auth.updateuser.Sending Real Time Passcode")
                        ' A real-time store is the prefix, the hash and getdatetime(). A voice
                        ' store also appends character 19 of the old store.
                        sNew = "R" & sHashedData & getdatetime()
                    Else
                        If sLdapPasscodes.Substring(0, 1) = "V" Then
                            mydebug.message("a", "auth.updateuser.Sending Voice Call Passcode Request")
                            sNew = "V" & sHashedData & getdatetime() & sLdapPasscodes.Substring(18, 1)
                        Else
                            If sLdapPasscodes.Substring(0, 1) = "M" Then
                                sNew = "M" & sPcodes(1) & sPcodes(2) & sPcodes(3)
                            Else

                                If AppEnvironment.b3OneTimeCodes Then
                                    sNew = sPcodes(1) & sPcodes(2) & sPcodes(3)

                                Else
                                    ' Old slots 2 and 3 move forward and the hash fills the last
                                    ' place.
                                    sNew = sPcodes(2) & sPcodes(3) & sHashedData
                                End If

                            End If
                        End If

                    End If
                    mydebug.message("a", "auth.updateuser.New LDAP Passcodes set")

                    ' Replaces everything from character 18 with the new store. A "D" store is not
                    ' rewritten on this path.
                    sUserData = Left(sUserData, 17) & sNew
                End If

            End If

        Else
            'Store new passcodes in ldap
            If sLdapPasscodes.Substring(0, 1) = "M" Then
                ' With no send and no lockout, the store is rebuilt from the three slots. "M" gets
                ' its prefix back because parsing removed it.
                sNew = "M" & sPcodes(1) & sPcodes(2) & sPcodes(3)
            Else
                sNew = sPcodes(1) & sPcodes(2) & sPcodes(3)

            End If


            mydebug.message("a", "auth.updateuser.New LDAP Passcodes set")

            sUserData = Left(sUserData, 17) & sNew
        End If


        mydebug.message("a", "auth.updateuser.envm.iMaxFailedLogin=" & envm.iMaxFailedLogin)
        ' Lockout sets the first character to "5" when it was "2" and to "0" otherwise. It also
        ' caps the count at the limit or 9, whichever is lower; for example, a limit of 12 stores
        ' 9.
        If iFailedAuth >= envm.iMaxFailedLogin Then
            mydebug.message("a", "auth.updateuser.Disable this user")
            log.Add(AuditLog.MessageType.Information, sUserIDFQ, "Too Many Failed Authentications User Disabled Client IP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.UserDisabled)

            Dim sEmail As String = seldap.getoneproperty(UserDn, seldap.sLdapMailAttribute)
            If sEmail <> "" Then
                Dim sMessage As String
                sMessage = secommon.GetMultiDomainTemplate(sSMSTemplateDir, "smsaccountdisabled.txt", sUserID)
                sMessage = Replace(sMessage, "$CUSTOMER$", AppEnvironment.sCustomerName, , , CompareMethod.Binary)

            End If

            'bu ldap disabling is taken act in updateuser2
            If sUserData.Substring(0, 1) = 2 Then
                sUserData = 5 & Mid(sUserData, 2)
            Else
                sUserData = 0 & Mid(sUserData, 2)
            End If
            If envm.iMaxFailedLogin > 9 Then
                iFailedAuth = 9
            Else
                iFailedAuth = envm.iMaxFailedLogin
            End If

        End If
        ' The count occupies one character, so it is capped at 9 before being written to character
        ' 11. For example, 10 is stored as 9.
        If iFailedAuth > 9 Then iFailedAuth = 9
        mydebug.message("a", "auth.updateuser.Updating Failed Auth Count to " & iFailedAuth)
        sNew = Left(sUserData, 10) : sUserData = sNew & iFailedAuth & Mid(sUserData, 12)


        'Encryption of the passcode store

        ''Store in LDAP
        mydebug.message("a", "auth.updateuser.Updating LDAP")

        ' The session key is "SE" plus the SHA-1 of the 18 characters from character 18 joined
        ' with seldap.sKey.
        If sLdapPasscodes.Substring(0, 1) = "R" Or bUseTwoStepAuthentication Or bNextTokenRequied Then
            'ccreating sessionkey
            sUserLdapData = sUserData.Substring(17, 18)
            mydebug.message("a", "auth.updateuser.passcode data to hash with sKey")
            sNewSessionKey = "SE" & oCrypt.HashSha1(sUserLdapData & seldap.sKey)
            mydebug.message("a", "auth.updateuser.SessionKey=" & sNewSessionKey)
        End If
        ' The whole record is encrypted with seldap.sKey, and only the first 64 characters of the
        ' result are stored.
        sUserLdapData = _cipher.EncryptASCII7(sUserData, seldap.sKey)
        sUserLdapData = Left(sUserLdapData, 64)
        mydebug.message("a", "auth.updateuser.Encryped LDAP data=" & sUserLdapData)
        sSetResult = seldap.setldap(sUserLdapData)

        ' A setldap error replaces any earlier result. Otherwise an earlier "ERR" message stays,
        ' and "OK" is used only when nothing was set.
        If Left(sSetResult, 3) = "ERR" Then
            sResult = sSetResult
        ElseIf sResult = "" Then
            sResult = "OK"
        End If

        Return sResult
Whoops:
        ' Only reached through an error, because the normal path returns before this label.
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.updateuser.---------- WARNING ERROR " & Err.Description)
            Return "ERR," & Err.Description
        End If
    End Function


End Class
