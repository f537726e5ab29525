' Loads one directory user's token settings into this object's fields and returns "OK", or a
' string starting with "ERR" on failure. listuser runs Init on first use, selects the directory
' domain, and reads name, user ID, mail and mobile through seldap. It then decrypts the user's
' packed record with seldap.sKey and decodes it by character position. The first character gives
' enabled and temporary status and the second gives admin rights and offline use. Positions 2-9
' hold the PIN, 10 the failed count, 11 the delivery options, 12-16 an enrol marker or last-login
' day count, and 17 onward the passcode mode and its data. The hidden-mobile flag is written onto
' seldap before getmobilenumber is called.
Partial Public Class admin

    Public Function listuser(sMyDN As String) As String
        ' Any runtime error jumps to the handler at the end, which logs it and resumes at the
        ' statement after the one that failed, so decoding carries on with whatever fields were
        ' already set.
        On Error GoTo vbErrorHandler
        mydebug.message("a", "############## listuser Called ####################")

        ' Init runs lazily on the first call; any result other than "OK" is handed back to the
        ' caller unchanged, and the user is not read.
        If Not bInitOK Then
            mydebug.message("a", "listuser.init has not run yet, calling it")
            Dim sInit As String
            sInit = Init()
            If sInit <> "OK" Then
                Return sInit
            End If
        End If

        ' Stored on the instance; every directory lookup below passes this value to seldap.
        DistinguishedName = sMyDN

        'first check if using advanced feature to override authentiction path
        'and setup different ldap server
        If sDomainNumber <> "" Or sDomainNumber <> "1" Then
            ' For a domain number other than "1", the remote directory is set up before the
            ' environment switches; if that setup fails, the call returns an error string and no
            ' user data is read.
            seldap.sDomainNumber = sDomainNumber
            If sDomainNumber <> "1" Then
                If seldap.remoteldap(sDomainNumber) = False Then
                    listuser = "ERR,Multi Domain Setup Error, Check Log File For Details"
                    Exit Function
                End If
            End If
            envm.SwitchDomain(sDomainNumber)
        End If

        Dim sLDAPUSerDetail As String
        Dim sMaskedPin As String

        mydebug.message("a", "listuser.looking up first and last name " & DistinguishedName)
        sFirstName = seldap.getoneproperty(DistinguishedName, "givenName")
        sLastName = seldap.getoneproperty(DistinguishedName, "sn")

        mydebug.message("a", "listuser.looking up userID " & DistinguishedName)
        sUserID = seldap.getoneproperty(DistinguishedName, seldap.sLdapUserIDAttribute)

        sLDAPUSerDetail = seldap.getoneproperty(DistinguishedName, seldap.sLdapAttribute)

        ' A lookup error arrives as a string beginning "ERR,", which is passed straight back
        ' instead of being decrypted.
        If Left(sLDAPUSerDetail, 4) = "ERR," Then
            mydebug.message("a", "listuser Error returned " & sLDAPUSerDetail)
            listuser = sLDAPUSerDetail
            Exit Function
        End If

        mydebug.message("a", "listuser.LDAP Encrypted User Data=" & sLDAPUSerDetail)

        'if nothing is stored in LDAP lets put good values in for those checks
        'prior to enrolment
        If sLDAPUSerDetail = "" Then
            seldap.bHiddenMobile = False
            sMobile = seldap.getmobilenumber()
            sEmail = seldap.getoneproperty(DistinguishedName, seldap.sLdapMailAttribute)
            bHiddenMobile = False
            ' The country list is comma-separated; a match sets bSimpleSMS, and with no match the
            ' flag keeps its previous value.
            For Each ss As String In Split(AppSettings.sSimpleSMSForCountries, ",")
                mydebug.message("a", "listuser.checking if country code " & AppSettings.sCountryCode & " Matches " & ss)
                If AppSettings.sCountryCode = ss Then
                    bSimpleSMS = True
                End If
            Next
            mydebug.message("a", "listuser.bSimpleSMS=" & CStr(bSimpleSMS))

            sLdapType = seldap.sLdapType
            bLdapPasscodeOnly = seldap.bLdapPasscodeOnly

            ' Even though defaults were filled in above, a user with no stored record is reported
            ' as unknown.
            listuser = "ERR, Unknown User"
            Exit Function
        End If


        mydebug.message("a", "listuser.seldap.sKey=" & If(String.IsNullOrEmpty(seldap.sKey), "(empty)", "(set)"))

        Dim sLDAPUSerDetail2 As String
        sLDAPUSerDetail2 = _aesCipher.DecryptASCII7(sLDAPUSerDetail, seldap.sKey)

        mydebug.message("a", "listuser.LDAP User Data length=" & CStr(Len(sLDAPUSerDetail2)))

        ' After decryption, only a record whose first character is a digit from 0 to 5 is
        ' accepted; anything else, including an empty result, is reported as an unknown user.
        If Not Left(sLDAPUSerDetail2, 1) = "0" And
            Not Left(sLDAPUSerDetail2, 1) = "1" And
            Not Left(sLDAPUSerDetail2, 1) = "2" And
            Not Left(sLDAPUSerDetail2, 1) = "3" And
            Not Left(sLDAPUSerDetail2, 1) = "4" And
            Not Left(sLDAPUSerDetail2, 1) = "5" Then
            mydebug.message("a", "listuser.Decrypted data failed to start with 0,1,2,3,4 or 5 ignoring it")

            listuser = "ERR, Unknown User"
            Exit Function
        End If

        ' Status codes map as follows: 0, 3 and 5 are disabled, 1 and 4 are enabled, and 2 is ICE.
        ' Codes 3 and 4 also mark a temporary user below.
        If Left(sLDAPUSerDetail2, 1) = "0" _
            Or Left(sLDAPUSerDetail2, 1) = "3" _
            Or Left(sLDAPUSerDetail2, 1) = "5" Then
            Enabled = eEnabled.DISABLED

        ElseIf Left(sLDAPUSerDetail2, 1) = "1" _
            Or Left(sLDAPUSerDetail2, 1) = "4" Then
            Enabled = eEnabled.ENABLED

        ElseIf Left(sLDAPUSerDetail2, 1) = "2" Then
            Enabled = eEnabled.ICE
        Else
            Enabled = eEnabled.DISABLED
        End If
        mydebug.message("a", "listuser.Enabled=" & Enabled.ToString)

        Dim lLoginDate As Long

        Dim sTempUserDate As String
        Dim lTempUserDate As Long
        Dim dTempUserDate As Date
        Dim sTmpSE16Data As String
        If Left(sLDAPUSerDetail2, 1) = "3" Or Left(sLDAPUSerDetail2, 1) = "4" Then

            bTempUser = True

            ' Reads slots 10 and 16 of the second attribute into seldap.LDAPValue and LDAPValue2.
            ' The first five characters of LDAPValue are an expiry day count from the base date.
            seldap.gettwopropertymulti(DistinguishedName, seldap.sLdapAttribute2, 10, True, 16, True)

            sTempUserDate = Left(seldap.LDAPValue, 5)

            mydebug.message("a", "listuser.sTempUserDate=" & sTempUserDate)

            ' For example, "00010" becomes 10, and the expiry date lands ten days after the base
            ' date at midnight.
            lTempUserDate = CLng(sTempUserDate)

            dTempUserDate = New Date(2000, 1, 1)
            dTempUserDate = dTempUserDate.AddDays(lTempUserDate)

            mydebug.message("a", "listuser.Temp User Expiry Date excluding hours=" & dTempUserDate.ToLongDateString())

            dTempUserEndDate = dTempUserDate

            ' Days truncates toward zero, so with expiry at midnight tomorrow and the time now
            ' 15:00, only nine hours remain and the result is 0.
            iTempUserDays = dTempUserDate.Subtract(Now).Days

            mydebug.message("a", "listuser.Temp User Days Left=" & CStr(iTempUserDays))

            sTmpSE16Data = seldap.LDAPValue2

            mydebug.message("a", "listuser.SE16 Data=" & sTmpSE16Data)

            If sTmpSE16Data = "" Then
                Dim dtTemp As Date

                ' ToLocalTime treats this unspecified-kind date as UTC, so the hour added to the
                ' end date is iStartTime shifted by the local offset from UTC.
                dtTemp = New Date(Now.Year, Now.Month, Now.Day, envm.iStartTime, Now.Minute, Now.Second)

                dTempUserEndDate = dTempUserEndDate.AddHours(dtTemp.ToLocalTime.Hour)
                dTempUserStartDate = Now
            Else
                ' The slot 16 string is packed as two hours digits for the end time, five
                ' start-day digits and two start-hour digits. For example, "170010009" ends at
                ' 17:00 on the expiry day and starts at 09:00 on day 100 after the base.
                dTempUserEndDate = dTempUserEndDate.AddHours(sTmpSE16Data.Substring(0, 2))
                dTempUserStartDate = New Date(2000, 1, 1)
                dTempUserStartDate = dTempUserStartDate.AddDays(sTmpSE16Data.Substring(2, 5))
                dTempUserStartDate = dTempUserStartDate.AddHours(sTmpSE16Data.Substring(7, 2))
            End If
            mydebug.message("a", "listuser.start date=" & dTempUserStartDate.ToString)
            mydebug.message("a", "listuser.end date=" & dTempUserEndDate.ToString)

        Else
            dTempUserStartDate = Now
            dTempUserEndDate = Now
        End If

        mydebug.message("a", "listuser.bTempUser=" & CStr(bTempUser))

        Dim bit2 As String
        ' Mid from position 2 drops the first character, so Left(bit2, 1) is the record's second
        ' character.
        bit2 = Mid(sLDAPUSerDetail2, 2)

        ' Codes map as follows: 1 full, 2 none offline, 3 full offline, 4 and 5 helpdesk, 6 and 7
        ' config, 8 and 9 log. The odd codes from 5 up are offline, and any other character means
        ' no rights with offline off.
        If Left(bit2, 1) = "1" Then
            Admin = eAdmin.FULL
            bOffline = False
        ElseIf Left(bit2, 1) = "2" Then
            Admin = eAdmin.NONE
            bOffline = True
        ElseIf Left(bit2, 1) = "3" Then
            Admin = eAdmin.FULL
            bOffline = True
        ElseIf Left(bit2, 1) = "4" Then
            Admin = eAdmin.HELPDESK
            bOffline = False
        ElseIf Left(bit2, 1) = "5" Then
            Admin = eAdmin.HELPDESK
            bOffline = True
        ElseIf Left(bit2, 1) = "6" Then
            Admin = eAdmin.CONFIG
            bOffline = False
        ElseIf Left(bit2, 1) = "7" Then
            Admin = eAdmin.CONFIG
            bOffline = True
        ElseIf Left(bit2, 1) = "8" Then
            Admin = eAdmin.LOG
            bOffline = False
        ElseIf Left(bit2, 1) = "9" Then
            Admin = eAdmin.LOG
            bOffline = True
        Else
            Admin = eAdmin.NONE
            bOffline = False
        End If
        mydebug.message("a", "listuser.Admin=" & Admin.ToString)
        mydebug.message("a", "listuser.OffLine=" & CStr(bOffline))

        If Admin = eAdmin.HELPDESK Then
            ' getgroup leaves its result in seldap.sGroup; it is only fetched for helpdesk admins.
            seldap.getgroup()
            sHelpDeskGroup = seldap.sGroup
        End If


        ' Positions 12-16 hold a five-character field in which 00000 to 00003 are enrol markers
        ' for helpdesk, mobile, soft token and voice call. Only one of the four flags below can be
        ' true.
        If sLDAPUSerDetail2.Substring(12, 5) = "00000" Then
            bHelpdesk_Enrol = True
        Else
            bHelpdesk_Enrol = False
        End If
        mydebug.message("a", "listuser.HelpDesk_Enrol=" & CStr(bHelpdesk_Enrol))

        If sLDAPUSerDetail2.Substring(12, 5) = "00001" Then

            bMobile_Enrol = True
        Else
            bMobile_Enrol = False
        End If
        mydebug.message("a", "listuser.Mobile_Enrol=" & CStr(bMobile_Enrol))

        If sLDAPUSerDetail2.Substring(12, 5) = "00002" Then
            bSoftToken_Enrol = True
        Else
            bSoftToken_Enrol = False
        End If
        mydebug.message("a", "listuser.SoftToken_Enrol=" & CStr(bSoftToken_Enrol))

        If sLDAPUSerDetail2.Substring(12, 5) = "00003" Then
            bVoiceCall_Enrol = True
        Else
            bVoiceCall_Enrol = False
        End If
        mydebug.message("a", "listuser.VoiceCall_Enrol=" & CStr(bVoiceCall_Enrol))

        Dim dNow As DateTime = DateTime.Now
        Dim dtLastLogin As DateTime

        dtLastLogin = New Date(2000, 1, 1)
        ' Any value other than "#####" is read as a day count from the base date. For example,
        ' "00123" is shown as 123 days after it, formatted dd MMM yyyy. Values under 4 are the
        ' enrol markers, so those users are shown as still enrolling.
        If sLDAPUSerDetail2.Substring(12, 5) <> "#####" Then

            lLoginDate = CLng(sLDAPUSerDetail2.Substring(12, 5))
            mydebug.message("a", "listuser.Last login from user data=" & CStr(lLoginDate))

            If lLoginDate < 4 Then
                sLastLogInDate = "Waiting for user to enrol"
            Else

                sLastLogInDate = "User last logged in " & dtLastLogin.AddDays(lLoginDate).ToString("dd MMM yyyy")
            End If
        Else
            sLastLogInDate = "No authentication since last enabled"
        End If
        mydebug.message("a", "listuser.sLastLogInDate=" & sLastLogInDate)


        Dim iLoop As Integer

        ' The PIN occupies positions 2-9 padded with '#'. The mask has one star per non-#
        ' character, so "1234####" becomes "****". If all eight are '#', the PIN is shown as "User
        ' Create".
        If sLDAPUSerDetail2.Substring(2, 8) = "########" Then
            sPin = "User Create"
        Else

            sMaskedPin = ""
            For iLoop = 2 To 9
                If sLDAPUSerDetail2.Substring(iLoop, 1) <> "#" Then
                    sMaskedPin = sMaskedPin & "*"
                End If
            Next
            mydebug.message("a", "listuser.Replacing PIN with " & sMaskedPin)
            sPin = sMaskedPin
        End If
        mydebug.message("a", "listuser.PIN=" & sPin)


        ' The character at position 11 packs three flags. E gives email, and Z gives email with a
        ' hidden mobile. S gives a hidden mobile, T gives a hidden mobile with simple SMS, and N
        ' gives simple SMS. Any other character means plain mobile delivery.
        If sLDAPUSerDetail2.Substring(11, 1) = "E" Or sLDAPUSerDetail2.Substring(11, 1) = "Z" Then
            SendMode = eSendMode.EMAIL
        Else
            SendMode = eSendMode.MOBILE
        End If
        mydebug.message("a", "listuser.Send Mode=" & SendMode.ToString)

        If sLDAPUSerDetail2.Substring(11, 1) = "S" Or sLDAPUSerDetail2.Substring(11, 1) = "T" Or sLDAPUSerDetail2.Substring(11, 1) = "Z" Then
            bHiddenMobile = True
            seldap.bHiddenMobile = True
        Else
            bHiddenMobile = False
            seldap.bHiddenMobile = False
        End If
        mydebug.message("a", "listuser.Hidden Mobile=" & CStr(bHiddenMobile))

        If sLDAPUSerDetail2.Substring(11, 1) = "N" Or sLDAPUSerDetail2.Substring(11, 1) = "T" Then
            bSimpleSMS = True
        Else
            bSimpleSMS = False
        End If
        mydebug.message("a", "listuser.Simple SMS Messages=" & CStr(bSimpleSMS))

        ' Only one character is kept, so the failed count is a single digit in the record.
        sFailed = sLDAPUSerDetail2.Substring(10, 1)
        mydebug.message("a", "listuser.Failed Login Count=" & sFailed)


        ' Everything from position 17 on is the passcode area; its first one or two characters
        ' pick the mode below.
        sPasscode = sLDAPUSerDetail2.Substring(17)

        Dim sEncrypt As String

        If sLDAPUSerDetail2.Substring(17, 2) = "NA" Then
            Mode = eMode.NONE
        ElseIf sLDAPUSerDetail2.Substring(17, 2) = "PW" Then
            Mode = eMode.STATICPW

            sEncrypt = ""
            ' The star count stops at the first '#', so a password of "abc###..." is shown as
            ' three stars. This loop reads up to position 35, so the record must be at least 36
            ' characters long.
            For iLoop = 19 To 35
                If sLDAPUSerDetail2.Substring(iLoop, 1) <> "#" Then
                    sEncrypt = sEncrypt & "*"
                Else
                    Exit For
                End If
            Next
            sPassword = sEncrypt
            mydebug.message("a", "listuser.Static Password=" & sPassword)

        ElseIf sLDAPUSerDetail2.Substring(17, 1) = "T" Then
            Mode = eMode.TemporaryPassword

            ' In temporary-password mode, positions 18-19 hold a two-digit day count, and the
            ' password mask starts at position 20.
            iTmpDays = CInt(sLDAPUSerDetail2.Substring(18, 2))
            mydebug.message("a", "listuser.Tmp Days=" & CStr(iTmpDays))

            sEncrypt = ""
            For iLoop = 20 To 35
                If sLDAPUSerDetail2.Substring(iLoop, 1) <> "#" Then
                    sEncrypt = sEncrypt & "*"
                Else
                    Exit For
                End If
            Next
            sTmpPassword = sEncrypt
            mydebug.message("a", "listuser.Tmp Password=" & sTmpPassword)

            ' Cleared first so that the value left by the earlier slot 10 read cannot be taken as
            ' this lookup's result. An empty slot 13 sets bTmpNotLost to False.
            seldap.LDAPValue = ""
            seldap.getonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 13, True)
            If seldap.LDAPValue = "" Then
                bTmpNotLost = False
            Else
                bTmpNotLost = True
            End If

            mydebug.message("a", "listuser.Temp Not Lost=" & CStr(bTmpNotLost))

        ElseIf sLDAPUSerDetail2.Substring(17, 1) = "S" Then
            Mode = eMode.SOFTTOKEN
            ' The whole passcode area is handed to softtoken, which decodes it in GetInfo. The
            ' push type is then read back from softtoken.
            softtoken.sPasscodes = sLDAPUSerDetail2.Substring(17)
            softtoken.GetInfo()
            sOneSwipePushType = softtoken.OneSwipeOnline.ToString
        ElseIf sLDAPUSerDetail2.Substring(17, 1) = "D" Then
            Mode = eMode.DAYCODE
            ' In day-code mode, the number of days sits at positions 33-34, and a 1, 3 or 5 at
            ' position 18 enables weekends.
            iNumDays = CInt(sLDAPUSerDetail2.Substring(33, 2))
            mydebug.message("a", "listuser.DayCode Number Of Days=" & CStr(iNumDays))
            If sLDAPUSerDetail2.Substring(18, 1) = "1" _
                Or sLDAPUSerDetail2.Substring(18, 1) = "3" _
                Or sLDAPUSerDetail2.Substring(18, 1) = "5" Then
                bWeekend = True
            Else
                bWeekend = False
            End If
        ElseIf sLDAPUSerDetail2.Substring(17, 1) = "R" Then
            Mode = eMode.REALTIME
        ElseIf sLDAPUSerDetail2.Substring(17, 1) = "V" Then
            Mode = eMode.VOICECALL

            ' In voice-call mode, a 1 at position 35 sets hash-only.
            If sLDAPUSerDetail2.Substring(35, 1) = "1" Then
                bVoiceCall_HashOnly = True
            Else
                bVoiceCall_HashOnly = False
            End If

        ElseIf sLDAPUSerDetail2.Substring(17, 1) = "M" Then
            Mode = eMode.THREECODES
        Else
            ' Any passcode character not listed above falls back to one-time codes.
            Mode = eMode.ONETIME
        End If
        mydebug.message("a", "listuser.Mode=" & Mode.ToString)
        mydebug.message("a", "listuser.HashOnly=" & CStr(bVoiceCall_HashOnly))

        ' A mobile-enrol marker shows "User Enrol" instead of looking up the number. A lookup
        ' result starting with "ERR" ends the call with that string.
        If sLDAPUSerDetail2.Substring(12, 5) = "00001" Then
            sMobile = "User Enrol"
        Else
            sMobile = seldap.getmobilenumber()
            If Left(sMobile, 3) = "ERR" Then
                listuser = sMobile
                Exit Function
            End If
        End If

        ' The enrol markers override the Mode decoded from the passcode area. Voice-call enrolment
        ' also replaces the mobile number with the placeholder.
        If sLDAPUSerDetail2.Substring(12, 5) = "00002" Then
            bSoftToken_Enrol = True
            Mode = eMode.SOFTTOKEN
        End If

        If sLDAPUSerDetail2.Substring(12, 5) = "00003" Then
            bVoiceCall_Enrol = True
            Mode = eMode.VOICECALL
            sMobile = "User Enrol"
            mydebug.message("a", "listuser.Mode=" & Mode.ToString)
        End If

        ' Slot 17 of the second attribute holds the Yubikey serial, which is read back through
        ' seldap.LDAPValue.
        seldap.getonepropertymulti(DistinguishedName, seldap.sLdapAttribute2, 17, True)
        sYubikeySerialNumber = seldap.LDAPValue
        mydebug.message("a", "listuser.sYubikeySerialNumber = " & sYubikeySerialNumber)

        sLdapType = seldap.sLdapType
        bLdapPasscodeOnly = seldap.bLdapPasscodeOnly


        sEmail = seldap.getoneproperty(DistinguishedName, seldap.sLdapMailAttribute)

        ' The decoded values are delivered through the instance fields; the return value only
        ' signals success.
        listuser = "OK"



        mydebug.message("a", "############## listuser Completed ####################")
        Exit Function
vbErrorHandler:
        ' After logging, Resume Next continues at the statement after the failing one, so the
        ' function can still reach the "OK" assignment.
        If Err.Number <> 0 Then
            mydebug.message("a", "listuser.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number))
            Resume Next
        End If

    End Function



End Class
