' Fills license, usage and warning placeholders in admin HTML templates, counts registered senders
' from an encrypted control file, sends a once-a-month SMS warning, and builds the admin redirect
' and report pages. dolicense is the main path. It decodes a licence string with
' license.getlicinfo and fills the template from it. It also sets module-wide flags and counters
' (bTrial, bSecurMailAllowed, bSecurPasswordAllowed, bSecurICEAllowed, bEnterpriseLicense,
' sIceMaxUsers, lUserCount and others). For usage numbers it calls countsenders2 and
' UsersFromAdminControl. Every routine here uses On Error GoTo with a handler that logs the error
' and resumes at the next statement, so a failure gives partial output instead of an exception.
Imports FENDANIX.SMS.SmppClient
Imports System.DirectoryServices
Imports System.Runtime.InteropServices

Partial Module Main

#Region "App specific Class (Auto-populated)"
#End Region

#Region "Application Specific Functions"

    ''' <summary>
    ''' Returns one of three things: sHTML with its placeholders filled, "" when a SAAS licence is
    ''' detected, or "ERROR" when user counts cannot be read or the licence is in a blocking state.
    ''' sDomainNumber only matters in the SAAS top-level branch.
    ''' </summary>
    Private Function dolicense(ByVal sHTML As String, Optional ByVal bCheckLicense As Boolean = True, Optional ByVal sDomainNumber As String = "1") As String

        Dim sCustomer As String
        Dim sLicdate As String
        Dim sLic As String
        Dim sWarning As String
        Dim iLicChar As Short
        Dim sTemp As String
        Dim sUsers As String
        Dim lMailUsers As Long

        Dim sLicense As String
        Dim domainadmin As domainadmin
        Dim domains As SortedDictionary(Of String, String)
        Dim sDomainName As String


        ' This exit comes before the error handler is installed, and it clears only these four
        ' placeholders; $VERSION$ and the usage placeholders are left as they are.
        If bCheckLicense = False Or String.IsNullOrWhiteSpace(AppEnvironment.sLdapPrimaryDomain) = True Then
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$CUSTOMERID$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$LICTEXT$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$LICD$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$WARNING$"), "")
            Return sHTML
        End If

        ' From here on, any runtime error is logged by proc_error and execution resumes at the
        ' next statement, so a failed parse leaves variables at their earlier values and the
        ' function carries on.
        On Error GoTo proc_error

        sCustomer = "License&nbsp;&nbsp; CustomerID"
        sWarning = ""
        sHTML = secommon.SafeHTMLReplace(sHTML, "$VERSION$", AppEnvironment.sVersion)

        mydebug.message("a", "dolicense.sHelpdeskAdmin_DomainNumber=" & sHelpdeskAdmin_DomainNumber, "")
        mydebug.message("a", "dolicense.Optional DomainNumber=" & sDomainNumber, "")

        sLicense = ""

        ' A SAAS top-level admin (domain number empty or "1") gets every licence placeholder
        ' cleared. When sDomainNumber is also "1", that is the whole result. Otherwise the
        ' selected domain's licence is read from LDAP and checked, then flows into the shared
        ' parsing below.
        If AppEnvironment.bSAASEnabled = True AndAlso (sHelpdeskAdmin_DomainNumber = "" OrElse sHelpdeskAdmin_DomainNumber = "1") Then
            'V5.7 Allow AE admin to see top level dashboard licence
            ' V8.0 Reset all licence to blank if SAAS enabled
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$CUSTOMERID$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$LICTEXT$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$LICD$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$WARNING$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$USED$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$LICU$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$MUSED$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$LICE$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$ICEUSED$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$LICICE$"), "")
            sHTML = secommon.SafeHTMLReplace(sHTML, ("$ICEDAYS$"), "")

            dolicense = sHTML
            If sDomainNumber = "1" Then
                Return dolicense
            Else
                domainadmin = New domainadmin
                domains = New SortedDictionary(Of String, String)
                domains = domainadmin.GetDomains(False)
                sDomainName = domains.Keys.First 'Set the selected domain to be the first
                mydebug.message("a", "dolicense.Default DomainNumber=" & sSelectedDomainNumber, "")

                ' Connects to the selected domain's directory and reads the licence string from
                ' the streetAddress attribute of its CN=<number> entry under OU=Users,O=internal.
                seldap.remoteldap(sSelectedDomainNumber)
                sLicense = seldap.getoneproperty("CN=" & sSelectedDomainNumber & ",OU=Users,O=internal", "streetAddress")
                mydebug.message("a", "dolicense.license=" & sLicense, "")

                sLic = license.getlicinfo(sLicense, sSelectedDomainNumber)

                mydebug.message("a", "dolicense.seldap.sKey=" & seldap.sKey, "")

                license.licwarning(sLic, seldap.sKey, sSelectedDomainNumber)

            End If

        Else
            ' Non-SAAS path: decodes the configured licence. A "1" at character index 9 marks it
            ' as a trial, and the result goes into the module-level bTrial.
            sLic = license.getlicinfo(AppEnvironment.sLicense, sHelpdeskAdmin_DomainNumber)
            If sLic.Substring(9, 1) = 1 Then
                bTrial = True
            Else
                bTrial = False
            End If
            ''enterprise license check
            mydebug.message("a", "dolicense.bTrial=" & bTrial, "")

            ' If the licence warning reports a SAAS licence, an error page is sent and "" is
            ' returned, so the caller gets no page body.
            If license.licwarning(sLic, AppEnvironment.sKey, sHelpdeskAdmin_DomainNumber).ToLower.StartsWith("error: saas") Then
                'V7.0.1 Check to see if a wrong licence has been loaded for the currently selected domain
                Senderror("Error: SAAS licences are not currently supported in Version 9.", False)
                ' If the selected domains admin has a saas licence, they cant be seen
                Return ""
            End If
        End If

        ' Customer ID and expiry are hidden for helpdesk admins on a SAAS licence and for domain
        ' "0" in SAAS mode. Every other case shows them.
        If ((license.bSAAS = True AndAlso bHelpDeskAdmin = True) OrElse (AppEnvironment.bSAASEnabled = True AndAlso sHelpdeskAdmin_DomainNumber = "0")) Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$CUSTOMERID$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICTEXT$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICD$", "")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICTEXT$", sCustomer)
            ' The customer ID is the text after the first "C", cut before an "I" if one follows,
            ' otherwise cut to five characters. For example, a tail "C4711I5Z30E" gives "4711".
            sCustomer = Mid(sLic, InStr(sLic, "C") + 1)
            If InStr(sCustomer, "I") > 0 Then
                sCustomer = Left(sCustomer, InStr(sCustomer, "I") - 1)
            Else
                sCustomer = Left(sCustomer, 5)
            End If
            sHTML = Replace(sHTML, "$CUSTOMERID$", secommon.webdisplay(sCustomer) & "<br /><br />")
            ' Month comes from indexes 1-2 and a two-digit year from indexes 3-4, with "20" put in
            ' front. For example, "03" and "14" give 1 March 2014, shown as "Licence Expires 1st
            ' Mar 2014" (the month name follows the current culture).
            sLicdate = " 20" & sLic.Substring(3, 2)

            Dim dateLicExpiry As New Date(CInt(sLicdate), CInt(sLic.Substring(1, 2)), 1) 'new licensing dates ie 03/2014

            sHTML = Replace(sHTML, ("$LICD$"), "Licence Expires 1st " & secommon.webdisplay(dateLicExpiry.ToString("MMM")) & " " & secommon.webdisplay(dateLicExpiry.Year) & "<br /><br />")

        End If

        ' The two digits at index 6 minus 9 form a bit mask: 1 = mail, 2 = access, 4 = password.
        ' For example, "12" gives 3 (mail and access), and "16" gives 7 (all three).
        iLicChar = CInt(sLic.Substring(6, 2))
        iLicChar -= 9

        If (iLicChar And 1) = 1 Then
            bSecurMailAllowed = True
            mydebug.message("a", "dolicense.SecurMail Enabled", "")
        End If

        If (iLicChar And 2) = 2 Then
            mydebug.message("a", "dolicense.SecurAccess Enabled", "")
        End If

        If (iLicChar And 4) = 4 Then
            bSecurPasswordAllowed = True
            mydebug.message("a", "dolicense.SecurPassword Enabled", "")
        End If

        bEnterpriseLicense = True

        ' The licensed user count is the text from index 11 up to the next "C"; for example,
        ' "0250C..." gives "0250".
        sUsers = sLic.Substring(11)
        sUsers = Left(sUsers, InStr(sUsers, "C") - 1)

        ' The optional ICE segment runs from the first "I" to the following "E" and has the form
        ' <users>Z<days>, with users counted in hundreds. For example, "I5Z30E" gives 500 users
        ' and 30 days.
        If InStr(sLic, "I") > 0 Then
            sIceMaxUsers = Mid(sLic, InStr(sLic, "I") + 1)
            sIceMaxUsers = Left(sIceMaxUsers, InStr(sIceMaxUsers, "E") - 1)
            iIceMaxDays = Mid(sIceMaxUsers, InStr(sIceMaxUsers, "Z") + 1)
            sIceMaxUsers = Left(sIceMaxUsers, InStr(sIceMaxUsers, "Z") - 1)
            sIceMaxUsers = sIceMaxUsers * 100
            bSecurICEAllowed = True
            mydebug.message("a", "dolicense.SecurICE Enabled", "")
        Else
            sIceMaxUsers = 0
            iIceMaxDays = 0
            lIceUsers = 0
        End If

        ' A False result from UsersFromAdminControl aborts with "ERROR". SAAS mode asks about the
        ' helpdesk admin's domain; otherwise domain "1" is used.
        If AppEnvironment.bSAASEnabled = True Then
            If UsersFromAdminControl(sHelpdeskAdmin_DomainNumber) = False Then
                dolicense = "ERROR"
                Return dolicense
            End If
        Else
            If UsersFromAdminControl("1") = False Then
                dolicense = "ERROR"
                Return dolicense
            End If
        End If


        ' The days left shown in $ICEDAYS$ are licensed days minus days used; for example, 30 - 12
        ' = 18.
        lICEDaysRemaining = iIceMaxDays - lIceDaysUsed

        mydebug.message("a", "dolicense.ICE Days Remaining=" & lICEDaysRemaining, "")


        ' With quotas on and a helpdesk admin, getconfig must run before sQuotaMax is read. A
        ' non-zero per-domain quota replaces the licence limit, and the access and ICE user counts
        ' come from the domain's LDAP local admin entry.
        If AppEnvironment.bQuotaEnabled = True And bHelpDeskAdmin = True Then
            '''''''''''''''' Get Max from LDAP
            'get max licence allowed for domain from seldap
            envm.getconfig(sHelpdeskAdmin_DomainNumber)

            If envm.sQuotaMax <> 0 Then
                sUsers = envm.sQuotaMax

            End If

            If envm.sQuotaICEMax <> 0 Then
                sIceMaxUsers = envm.sQuotaICEMax

            End If

            seldap.remoteldap(sHelpdeskAdmin_DomainNumber)
            Dim ldapresponse0 As seldap.LocalAdmin0
            ldapresponse0 = seldap.GetLocalAdmin0
            lUserCount = ldapresponse0.iAccessUsers
            lIceUsers = ldapresponse0.iIceUsers
            '''' end get max from LDAP

        End If

        mydebug.message("a", "dolicense.max users=" & sUsers, "")
        mydebug.message("a", "dolicense.ICE Max Users=" & sIceMaxUsers, "")
        mydebug.message("a", "dolicense.ICE Max Days=" & iIceMaxDays, "")

        ' The label is built up step by step: access alone gives "SecurAccess: ", password alone
        ' gives "SecurPassword:", and when both bits are set the last assignment replaces it with
        ' "Access/Password:".
        If ((iLicChar And 2) = 2) Or ((iLicChar And 4) = 4) Then
            If ((iLicChar And 2) = 2) Then
                sTemp = "SecurAccess: "
            End If
            If ((iLicChar And 4) = 4) Then
                sTemp = "SecurPassword:"
            End If
            If ((iLicChar And 2) = 2) And ((iLicChar And 4) = 4) Then
                sTemp = "Access/Password:"
            End If

            ' Values placed with plain Replace carry their own <br /> markup, and their variable
            ' parts go through webdisplay first.
            sHTML = secommon.SafeHTMLReplace(sHTML, "$USED$", sTemp & CStr(lUserCount))
            sHTML = Replace(sHTML, "$LICU$", "of " & secommon.webdisplay(sUsers) & "<br />")
        Else
            sHTML = Replace(sHTML, "$USED$", "")
            sHTML = Replace(sHTML, "$LICU$", "")
        End If

        'check options if licenced
        If ((iLicChar And 1) = 1 And (AppEnvironment.bSAASEnabled = False Or bHelpDeskAdmin = False)) Then

            lMailUsers = countsenders2()
            sHTML = secommon.SafeHTMLReplace(sHTML, "$MUSED$", "SecurMail:" & CStr(lMailUsers))
            sHTML = Replace(sHTML, "$LICE$", "of " & secommon.webdisplay(sUsers) & "<br />")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$MUSED$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICE$", "")
        End If

        ' lUserCount becomes the larger of mail senders and access users. $USED$ is already filled
        ' by this point, so the page shows the access count as it was before this merge.
        If lMailUsers > lUserCount Then
            lUserCount = lMailUsers
        End If

        ' The ICE line appears only when a positive ICE limit exists and the viewer is not a SAAS
        ' helpdesk admin.
        If sIceMaxUsers > 0 And (AppEnvironment.bSAASEnabled = False Or bHelpDeskAdmin = False) Then
            lMailUsers = countsenders2()
            sHTML = secommon.SafeHTMLReplace(sHTML, "$ICEUSED$", "ICE:" & CStr(lIceUsers))
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICICE$", "of " & sIceMaxUsers)
            sHTML = Replace(sHTML, "$ICEDAYS$", "(" & secommon.webdisplay(lICEDaysRemaining) & " days left)<br />")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$ICEUSED$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$LICICE$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$ICEDAYS$", "")
        End If

        ' The warning text is shown in $WARNING$, except for SAAS helpdesk admins, and it is
        ' compared against fixed strings below.
        sTemp = license.licwarning(sLic, AppEnvironment.sKey, sHelpdeskAdmin_DomainNumber)
        mydebug.message("a", "dolicense.licwarning result=" & sTemp, "")

        If AppEnvironment.bSAASEnabled = True And bHelpDeskAdmin = True Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$WARNING$", "")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$WARNING$", sTemp)
        End If


        ' 8.0 Why do we check licence here, should be done in oLicense.licwarning
        If bCheckLicense = True Then ''' V8

            ' Each of the four blocking states (revoked, trial expired, expired over 90 days,
            ' decrypt failed) sends an error page and returns "ERROR". The exception is when the
            ' action is CONFIG, updateconf (any case) or NONE, so the admin can still reach config
            ' to paste a new key instead of being sent back to the same error.
            If sTemp = "LICENCE HAS BEEN REVOKED" Then
                If sAction = "CONFIG" Or sAction.ToLower = "updateconf" Or sAction = "NONE" Then
                    'stop error looping
                Else
                    Senderror("Licence Has Been Revoked. Select Config From The Menu Bar And Paste A New License Key", False)
                    dolicense = "ERROR"
                    Return dolicense
                End If

            End If

            If sTemp = "TRIAL EXPIRED" Then
                If sAction = "CONFIG" Or sAction.ToLower = "updateconf" Or sAction = "NONE" Then
                    'stop error looping
                Else
                    Senderror("Trial License Expired! Select Config From The Menu Bar And Paste A New License Key", False)
                    dolicense = "ERROR"
                    Return dolicense
                End If
            End If
            If sTemp = "LICENSE EXPIRED OVER 90 DAYS AGO" Then
                If sAction = "CONFIG" Or sAction.ToLower = "updateconf" Or sAction = "NONE" Then
                    'stop error looping
                Else
                    Senderror("License Expired Over 90 Days Ago! Select Config From The Menu Bar And Paste A New License Key", False)
                    dolicense = "ERROR"
                    Return dolicense
                End If
            End If

            If sTemp = "LICENSE CONTROL DECRYPT FAILED" Then
                If sAction = "CONFIG" Or sAction.ToLower = "updateconf" Or sAction = "NONE" Then
                    'stop error looping
                Else
                    Senderror("Licence Control Decrypt Failed, Select Config From The Menu Bar And Paste A New License Key", False)
                    dolicense = "ERROR"
                    Return dolicense
                End If
            End If
        End If


        dolicense = sHTML
        Return dolicense

' The handler logs the error and resumes after the failing statement. The final Return is reached
' only if the handler is entered with no error set.
proc_error:
        If Err.Number Then
            mydebug.message("a", "dolicense.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

        Return dolicense ' can return anything, just avoids an error in vs.net

    End Function


    ''' <summary>
    ''' Decrypts the SENDERS file in the control directory with AppEnvironment.sKey and counts lines
    ''' that contain "@" but not "TRIAL". For example, lines "SENDERS", "a@x", "b@y TRIAL", "c@z"
    ''' give 2. It returns 0 in SAAS mode, when the file is absent, or when the decrypted text lacks
    ''' "SENDERS", which is taken as a failed decrypt.
    ''' </summary>
    Private Function countsenders2() As Integer '''''V8
        'change to read SENDERS file

        ''''''''''''''''''''''
        ' Returns the count of senders that have completed registration
        ''''''''''''''''''''''
        On Error GoTo proc_error
        Dim sLine As String
        Dim sSenders As String
        Dim sTemp As String
        Dim iSenderCount As Integer
        Dim aSenders() As String

        If AppEnvironment.bSAASEnabled = False Then
            'V7.0.5965.17289 Uses SENDERS file)

            If System.IO.File.Exists(sDirControl & "SENDERS") Then

                sTemp = getfile(sDirControl & "SENDERS")

                sLine = oCrypt.Decrypt(sTemp, AppEnvironment.sKey)

                If InStr(sLine, "SENDERS") = 0 Then
                    'Decrypt failed skip
                    mydebug.message("a", "countsenders2.ERROR decrypting SENDERS, using default 0", "")
                    Return 0
                End If

                aSenders = sLine.Split(vbCrLf)

                iSenderCount = 0

                For Each sSenders In aSenders
                    If InStr(sSenders, "@") > 0 Then
                        If InStr(sSenders, "TRIAL") > 0 Then
                            'Skip over trial entries
                        Else
                            iSenderCount += 1
                        End If

                    End If
                Next

                Return iSenderCount

            Else
                Return 0
            End If
        Else
            Return 0
        End If


proc_error:
        If Err.Number Then
            mydebug.message("a", "countsenders2.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

        Return countsenders2 ' can return anything, just avoids an error in vs.net
    End Function
    ''' <summary>
    ''' Sends sMessage as an SMS command through secommon.writesmsid to a fixed number. With
    ''' bOncePerMonth, the encrypted UPDATE file holds "month,year" of the last send, and the send
    ''' is skipped when the current month and year do not exceed it. For example, with month 6 of
    ''' this year stored, today in month 4 or 6 returns, while month 7 sends.
    ''' </summary>
    Private Sub warnlorvilin(ByVal sMessage As String, ByVal bOncePerMonth As Boolean)

        On Error GoTo proc_error
        Dim userData As String
        Dim sFile As System.IO.StreamReader
        Dim mobilenumber As String
        Dim commandString As String
        Dim result As String
        Dim datafile As Integer
        Dim sDecrypted As String
        Dim sMonth As String
        Dim sYear As String


        mobilenumber = "447700900123"

        If bOncePerMonth = True Then
            ' The read runs under Resume Next, so a missing or unreadable UPDATE file only leaves
            ' Err set; the code then skips the check and writes a fresh file.
            On Error Resume Next
            sFile = New System.IO.StreamReader(sDirControl & "UPDATE", True)
            userData = sFile.ReadToEnd
            sFile.Close()

            If Err.Number = 0 Then
                On Error GoTo proc_error
                sDecrypted = oCrypt.Decrypt(userData, AppEnvironment.sKey)
                mydebug.message("a", "warnlorvilin.Decrypted UPDATE file=" & sDecrypted, "")
                sMonth = Left(sDecrypted, InStr(sDecrypted, ",") - 1)
                sYear = Mid(sDecrypted, InStr(sDecrypted, ",") + 1)
                If Today.Year <= sYear Then
                    If Today.Month <= sMonth Then
                        mydebug.message("a", "warnlorvilin.message already sent this month", "")
                        Return
                    End If
                End If

            End If

            'write new date to file
            On Error GoTo proc_error
            ' The new month is saved before the SMS is sent, so a send that fails still counts as
            ' this month's message.
            userData = oCrypt.Encrypt(CStr(Today.Month) & "," & CStr(Today.Year), AppEnvironment.sKey)
            datafile = FreeFile()
            FileOpen(datafile, sDirControl & "UPDATE", OpenMode.Output)
            PrintLine(datafile, userData)
            FileClose(datafile)

        End If


        ' The command is three CRLF-separated lines: FLAG AUTH, MOBILE_NUMBER and MESSAGE. An
        ' "ERROR" result from writesmsid is only logged.
        commandString = "FLAG AUTH" & vbCrLf
        commandString = commandString & "MOBILE_NUMBER " & mobilenumber & vbCrLf
        commandString = commandString & "MESSAGE " & sMessage & vbCrLf

        mydebug.message("a", "warnlorvilin.sending Warning Message", "")
        result = secommon.writesmsid(commandString)
        If result = "ERROR" Then
            mydebug.message("a", "warnlorvilin.writesmsid returned ERROR", "")
        End If

        Exit Sub

proc_error:
        If Err.Number Then
            mydebug.message("a", "warnlorvilin.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Chooses the landing page by role, checking config admin first, then log admin, then helpdesk
    ''' admin, with dashboard as the fallback. It sends a redirect (empty body, URL only) that
    ''' carries sCookieNonce as senonce.
    ''' </summary>
    Private Sub goNOACTION()

        On Error GoTo proc_error

        Dim sAdminPage As String, surl As String

        mydebug.message("a", "goNOACTION.Called", "")

        sAdminPage = ""
        If bConfigAdmin = True Then
            sAdminPage = "config"
        Else
            If bLogAdmin = True Then
                sAdminPage = "menulog"
            Else
                If bHelpDeskAdmin = True Then
                    sAdminPage = "menuuser"
                Else
                    sAdminPage = "dashboard"
                End If
            End If

        End If

        surl = sAdminURL & "?action=" & sAdminPage & "&senonce=" & sCookieNonce
        mydebug.message("a", "goNOACTION.sending " & surl & " as redirect location", "")
        send_data("", surl)

        Exit Sub

proc_error:
        If Err.Number Then
            mydebug.message("a", "goNOACTION.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub
    ''' <summary>
    ''' sDomainName is ByRef, so the caller's variable receives the default or normalised name set
    ''' below.
    ''' </summary>
    Private Sub goMENUREPORT(Optional ByRef report As String = "", Optional ByRef message As String = "", Optional ByRef session As String = "0", _
Optional ByRef sDomainName As String = "", Optional ByRef sLDAPBase As String = "", Optional ByRef sCustomFilter As String = "", _
Optional ByRef charts As List(Of report.ChartValues) = Nothing)
        On Error GoTo proc_error

        Dim sReportTemplate As String

        mydebug.message("a", "goMENUREPORT.Called", "")
        mydebug.message("a", "goMENUREPORT.arg report: " & report, "")
        mydebug.message("a", "goMENUREPORT.arg message:" & message, "")
        mydebug.message("a", "goMENUREPORT.arg session: " & session, "")
        mydebug.message("a", "goMENUREPORT.arg domain name: " & sDomainName, "")
        mydebug.message("a", "goMENUREPORT.arg LDAP base: " & sLDAPBase, "")
        mydebug.message("a", "goMENUREPORT.arg custom filter: " & sCustomFilter, "")

        ' An empty domain falls back to the primary LDAP domain. Both URL-encoded forms of "All
        ' Domains" are turned back into the plain text.
        If sDomainName = "" Then sDomainName = AppEnvironment.sLdapPrimaryDomain

        If sDomainName = "All+Domains" Or sDomainName = "All%20Domains" Then
            'V5.0 Need to set sDomainName
            sDomainName = "All Domains"

        End If


        'V6.0
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "report.html", sAdministrator)


        ' domainsetup runs on the multi-domain report.html before the placeholders are filled, and
        ' $DOMAIN$ gets the normalised name.
        PageHtml = domainsetup(PageHtml, sDomainName, False, True)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DOMAIN$", sDomainName)


        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REPORT$", report)
        ' Unlike its neighbours, $REPORTDATA$ goes through plain Replace, so message is inserted
        ' exactly as given.
        PageHtml = Replace(PageHtml, "$REPORTDATA$", message)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SESSIONID$", session)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LDAPBASE$", sLDAPBase)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CUSTOMFILTER$", sCustomFilter)
        sReportTemplate = GetTemplate("report", True)
        ' The filled page becomes $CONTENT$ of the outer "report" template. $HELPSECTION$ is
        ' replaced after this wrapping, so it reaches a placeholder in either template.
        PageHtml = sReportTemplate.Replace("$CONTENT$", PageHtml)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPSECTION$", "reportingwiz")

        send_data(PageHtml, "")

        Exit Sub

proc_error:
        If Err.Number Then

            mydebug.message("a", "goMENUREPORT.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub


#End Region


End Module
