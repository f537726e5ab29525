Imports System.Collections.Specialized
Imports System.IO
Imports System.Text

Partial Module Main

    ''' <summary>
    ''' Handles both halves of a report request. With a sessionid it returns a report that an
    ''' earlier background run finished. Without one it either starts that background run or, when
    ''' ajax reporting is off, builds the report in this request. Any runtime error is logged and
    ''' execution resumes at the next statement.
    ''' </summary>
    Private Sub goREPORT()
        On Error GoTo error_handler
        mydebug.message("a", "goREPORT.Called", "")
        ' This stays "0" unless a worker is started. The "0" is passed on to goMENUREPORT.
        Dim sSessionID As String = "0"
        Dim sData As String = ""
        Dim reportajax As reportajax = New reportajax

        ' The report URL that goREPORTPROGRESS builds includes sessionid, so following that
        ' redirect lands here.
        If Not nvQuery("sessionid") Is Nothing Then ' sessionid is set so we are requesting the finished report
            reportajax.sSessionID = nvQuery("sessionid")
            reportajax.sDomainName = nvQuery("domain")
            reportajax.sReportName = nvQuery("report")
            reportajax.sLdapBase = nvQuery("ldapbase")
            reportajax.sCustomFilter = nvQuery("custom")
            ' The session file of a finished run starts with "OK ", as goREPORTPROGRESS checks.
            ' Skipping its 3 characters leaves only the report data, so "OK a,b" becomes "a,b".
            ' The string "3" is converted to the integer 3.
            sData = reportajax.ReadSessionFile().Substring("3")
        Else 'no sessionid is not set so this is a request to do the reporting
            ' The query is passed to parse_options as "key=value" pieces split on "&". The
            ' returned text is "OK" on success, and anything else is shown to the user as the
            ' message.
            sData = reportajax.parse_options(nvQuery.ToString.Split("&"))
            If AppEnvironment.bAdminReportingAjax Then
                mydebug.message("a", "goREPORT.Using ajax", "")
                ' When parsing fails, sData still holds the parse message, so goMENUREPORT
                ' displays it.
                If sData <> "OK" Then
                    mydebug.message("a", "goREPORT.Parse returned false", "")
                Else
                    ' sData is cleared so the menu page shows no data while the worker runs. Only
                    ' the session ID, set after a successful start, tells the page what to poll.
                    sData = ""
                    mydebug.message("a", "goREPORT.Starting working process...", "")
                    If reportajax.start = False Then
                        mydebug.message("a", "goREPORT.Worker process start failed", "")
                    Else
                        mydebug.message("a", "goREPORT.worker process started successfully", "")
                        sSessionID = reportajax.sSessionID
                    End If
                End If
            Else ' ajax reporting is switched off so run the slow non ajax version
                mydebug.message("a", "goREPORT.Not using ajax", "")
                ' The report is built in this request, and its text is returned directly as sData.
                sData = reportajax.workerthread()
                If reportajax.bDownloadReport Then
                    Dim textEncoding As Encoding = Encoding.GetEncoding(AppEnvironment.sStringEncoding)
                    ' Raw headers are written to standard output, ending with a blank line, so the
                    ' CSV bypasses send_data and the menu page entirely.
                    Console.Write("Content-Type: application/octet-stream" & vbCrLf)
                    Console.Write("Content-Disposition: attachment; filename=""Report.csv""" & vbCrLf)
                    ' The length counts the encoding's preamble bytes plus the encoded text. The
                    ' client can then read the whole body when the writer emits a preamble ahead
                    ' of the data.
                    Console.Write("Content-Length: " & (textEncoding.GetPreamble().Length + textEncoding.GetByteCount(sData)) & vbCrLf & vbCrLf)
                    Dim writer As New StreamWriter(Console.OpenStandardOutput(), textEncoding)
                    writer.Write(sData)
                    writer.Close()
                    ' Returning here skips goMENUREPORT, because the response has already been
                    ' written.
                    Return
                End If
            End If
        End If
        ' Every path that has not returned ends here. Parse errors, a started session, a finished
        ' report and inline results all share one page.
        goMENUREPORT(reportajax.sReportName, sData, sSessionID, reportajax.sDomainName, reportajax.sLdapBase, reportajax.sCustomFilter, reportajax.charts)
        Return
error_handler:
        ' Err.Number is used as a Boolean, so any nonzero error code counts as true.
        If Err.Number Then
            mydebug.message("a", "goREPORT.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Answers progress polls for a background report. It passes the query back through
    ''' parse_options to recover the session and options, then reports either the error text or the
    ''' URL of the finished report.
    ''' </summary>
    Private Sub goREPORTPROGRESS()
        On Error GoTo error_handler
        Dim i As Integer
        Dim sData As String
        Dim reportajax As reportajax = New reportajax
        ' The upper bound is nvQuery.Count, so the array has one more slot than there are keys.
        Dim MyArr(nvQuery.Count) As String

        For i = 0 To nvQuery.Keys.Count - 1
            ' Each entry is rebuilt as "key=value", the same form goREPORT passes to
            ' parse_options.
            MyArr(i) = nvQuery.Keys(i) & "=" & nvQuery(i)
        Next

        reportajax.parse_options(MyArr)

        mydebug.message("a", "goREPORTPROGRESS.Session:" & reportajax.sSessionID, "")
        sData = reportajax.ReadSessionFile()
        ' "OK " marks a finished run. Any other content is passed to the client unchanged as an
        ' error or status message.
        If sData.StartsWith("OK ") Then
            ' The URL repeats every report option and adds sessionid, so goREPORT takes its fetch
            ' branch. senonce carries the session nonce into that next request.
            Dim sReportURL As String = sAdminURL & "?action=report&domain=" & reportajax.sDomainName & "&report=" & reportajax.sReportName & "&ldapbase=" & reportajax.sLdapBase & "&custom=" & reportajax.sCustomFilter & "&sessionid=" & reportajax.sSessionID & "&senonce=" & sCookieNonce
            mydebug.message("a", "goREPORTPROGRESS.sending " & sReportURL & " as redirect location", "")
            ' The "OK " prefix is kept on the reply, so the client can tell a ready URL from a
            ' message.
            send_data("OK " & sReportURL, "")
        Else
            send_data(sData, "") ' we are sending an error message
        End If
        Return
error_handler:
        If Err.Number Then
            mydebug.message("a", "goREPORTPROGRESS.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the alert settings page. The domain selection comes from the query, and the alert
    ''' values come from the loaded application settings.
    ''' </summary>
    Private Sub goALERT()
        'Goes to the alert menu and displays the alert options

        On Error GoTo error_handler

        Dim sDomainName As String
        Dim sDomainNumber As String
        Dim sResult As String

        mydebug.message("a", "goALERT.Called", "")

        ' Only full and config admins get this page, and every other role gets the access error.
        If bFullAdmin Or bConfigAdmin Then
            mydebug.message("a", "goALERT.alert menu is allowed", "")
        Else
            mydebug.message("a", "goALERT.alert menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        Dim sVariable As String = ""
        Dim sValue As String = ""
        Dim sSection As String = "LICENCE"
        Dim sLicense As String = ""

        sDomainName = AppEnvironment.sLdapPrimaryDomain

        ' A DOMAINNAME in the query replaces the primary LDAP domain as the selected domain.
        If Not IsNullOrBlank(nvQuery, "DOMAINNAME") Then sDomainName = seURLDecode(nvQuery("DOMAINNAME"))
        If sLicense <> "" Then
            sDomainName = getdomainname(sLicense)
        End If
        mydebug.message("a", "goALERT.DomainName=" & sDomainName, "")

        ' The domain config is loaded before the page is built, so the domain helpers below see
        ' the selected domain's settings.
        sDomainNumber = domainnumber(sDomainName)
        'load the config for the domain
        envm.getconfig(sDomainNumber)

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "alert.html", sAdministrator)
        ' dolicense returns the literal "ERROR" when the licence check fails. The sub then stops
        ' without sending the page.
        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then
            Exit Sub
        End If

        PageHtml = menubar(PageHtml, "alert")
        PageHtml = domainsetup3(PageHtml, sSection, sDomainName)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CURRENTDOMAIN$", sDomainName)
        ' The alert values come from AppEnvironment, the same fields goALERTUPDATE writes to.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTLICENSE$", AppEnvironment.sAlertLicense)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTUSERDISABLED$", AppEnvironment.sAlertUserDisabled)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTGATEWAYDOWN$", AppEnvironment.sAlertGatewayDown)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTLDAPTIMEOUT$", AppEnvironment.sAlertLDAPTimeout)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTFATALERROR$", AppEnvironment.sAlertFatalError)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTBATCHMASTER$", AppEnvironment.sAlertBatchMaster)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTPASSWORDRESET$", AppEnvironment.sAlertPasswordReset)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALERTHELPDESK$", AppEnvironment.sAlertHelpDesk)
        sResult = GetTemplate("alert", True)
        ' The filled page is placed into the outer "alert" template at $CONTENT$.
        PageHtml = sResult.Replace("$CONTENT$", PageHtml)
        ' $HELPSECTION$ is replaced after the wrap, so the placeholder is filled even when it sits
        ' in the outer template.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPSECTION$", "alerting")
        send_data(PageHtml, "")
        Exit Sub
error_handler:
        If Err.Number Then
            mydebug.message("a", "goALERT.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    Private Sub goALERTUPDATE()
        ' Updates the config ini file for a domain
        ' Inputs:   GET request containing:
        '           domain=xxx&alertlicense=value&alertuserdisabled=value&alertgatewaydown=value&alertldaptimeout=value&alertfatalerror=value&alertbatchmaster=value&alertpasswordreset=value&alerthelpdesk=value

        On Error GoTo error_handler

        Dim sResponse As String
        Dim sDomainName As String
        Dim sLocation As String

        ' check the user is allowed to use this menu
        If bFullAdmin Or bConfigAdmin Then
            mydebug.message("a", "goALERTUPDATE.config menu is allowed", "")
        Else
            mydebug.message("a", "goALERTUPDATE.config menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        If AppEnvironment.bSyncServerINI Then
            ' The reply text depends on bSyncServerINI. Without it, the admin is told to copy
            ' server.ini to the replicas.
            sMessage = "OK"
        Else
            sMessage = "OK, you need to copy server.ini to all replica servers"
        End If
        sMessage2 = ""
        sLocation = ""
        sDomainName = AppEnvironment.sLdapPrimaryDomain

        ' get the input values
        If Not IsNullOrBlank(nvQuery, "DOMAIN") Then sDomainName = seURLDecode(nvQuery("DOMAIN"))
        mydebug.message("a", "goALERTUPDATE.Domain=" & sDomainName, "")

        ' The domain number is set before any update call, so every inifile.update below runs with
        ' this domain selected.
        inifile.iDomainNumber = domainnumber(sDomainName)

        ' this update the values in the server.ini file
        If Not nvQuery("alertlicense") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alertlicense"))
            AppEnvironment.sAlertLicense = sResponse
            mydebug.message("a", "goALERTUPDATE.Alert License=" & AppEnvironment.sAlertLicense, "")
            inifile.update("AlertLicense", AppEnvironment.sAlertLicense, "")
        End If

        If Not nvQuery("alertuserdisabled") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alertuserdisabled"))
            AppEnvironment.sAlertUserDisabled = sResponse
            mydebug.message("a", "goALERTUPDATE.AlertUserDisabled=" & AppEnvironment.sAlertUserDisabled, "")
            inifile.update("AlertUserDisabled", AppEnvironment.sAlertUserDisabled, "")
        End If

        If Not nvQuery("alertgatewaydown") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alertgatewaydown"))
            AppEnvironment.sAlertGatewayDown = sResponse
            mydebug.message("a", "goALERTUPDATE.AlertGatewayDown=" & AppEnvironment.sAlertGatewayDown, "")
            inifile.update("AlertGatewayDown", AppEnvironment.sAlertGatewayDown, "")
        End If

        If Not nvQuery("alertldaptimeout") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alertldaptimeout"))
            AppEnvironment.sAlertLDAPTimeout = sResponse
            mydebug.message("a", "goALERTUPDATE.AlertLDAPTimeout=" & AppEnvironment.sAlertLDAPTimeout, "")
            inifile.update("AlertLDAPTimeout", AppEnvironment.sAlertLDAPTimeout, "")
        End If

        If Not nvQuery("alertfatalerror") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alertfatalerror"))
            AppEnvironment.sAlertFatalError = sResponse
            mydebug.message("a", "goALERTUPDATE.AlertFatalError=" & AppEnvironment.sAlertFatalError, "")
            inifile.update("AlertFatalError", AppEnvironment.sAlertFatalError, "")
        End If

        If Not nvQuery("alertbatchmaster") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alertbatchmaster"))
            AppEnvironment.sAlertBatchMaster = sResponse
            mydebug.message("a", "goALERTUPDATE.AlertBatchMaster=" & AppEnvironment.sAlertBatchMaster, "")
            inifile.update("AlertBatchMaster", AppEnvironment.sAlertBatchMaster, "")
        End If

        If Not nvQuery("alertpasswordreset") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alertpasswordreset"))
            AppEnvironment.sAlertPasswordReset = sResponse
            mydebug.message("a", "goALERTUPDATE.AlertPasswordReset=" & AppEnvironment.sAlertPasswordReset, "")
            inifile.update("AlertPasswordReset", AppEnvironment.sAlertPasswordReset, "")
        End If

        If Not nvQuery("alerthelpdesk") Is Nothing Then
            sResponse = seURLDecode(nvQuery("alerthelpdesk"))
            AppEnvironment.sAlertHelpDesk = sResponse
            mydebug.message("a", "goALERTUPDATE.AlertHelpDesk=" & AppEnvironment.sAlertHelpDesk, "")
            inifile.update("AlertHelpDesk", AppEnvironment.sAlertHelpDesk, "")
        End If

        ' updates the local config values reloading them from the ini file
        env.getconfig(AppEnvironment.DebugType.Debug_admin, "", False)
        ' envm reloads domain "1" here, whichever domain was just updated.
        envm.getconfig("1")

        ' send a redirect to the client
        sResponse = sAdminURL & "?action=menualert&senonce=" & sCookieNonce
        mydebug.message("a", "goALERTUPDATE.sending " & sResponse & " as redirect location", "")
        send_data("", sResponse)
        Exit Sub
error_handler:
        If Err.Number Then
            mydebug.message("a", "goALERTUPDATE.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the empty user search page. The Create User button appears only for ADAM configs or
    ''' when OpenLDAP user editing is on.
    ''' </summary>
    Private Sub goUSERMENU()
        ' Goes to the user menu, no users are listed until a search is made
        On Error GoTo error_handler
        mydebug.message("a", "goUSERMENU.Called", "")
        Dim sUserCreateButton As String
        Dim sResult As String
        sUserCreateButton = "<button type=""submit"" alt=""Create User"" name=""btnSource"" value=""createuser"" class=""btn btn-primary"">Create User</button>"

        ' check the user is allowed to use this menu
        If bFullAdmin Or bHelpDeskAdmin Then
            mydebug.message("a", "goUSERMENU.user menu is allowed", "")
        Else
            mydebug.message("a", "goUSERMENU.user menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "search.html", sAdministrator)

        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then
            Exit Sub
        End If

        PageHtml = menubar(PageHtml, "user")

        ' hide the create user button for ldap systems
        If (InStr(AppEnvironment.sConfigs, "LdapType=ADAM") > 0 Or AppEnvironment.bOpenLdapUserEdit = True) Then
            ' Plain Replace inserts the button markup unchanged, while the empty case goes through
            ' SafeHTMLReplace.
            PageHtml = Replace(PageHtml, "$CREATEUSERBUTTON$", sUserCreateButton)
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CREATEUSERBUTTON$", "")
        End If

        PageHtml = domainsetup(PageHtml, sSelectedDomain, False, False)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FOUND$", "No users to show, please search above")
        ' The placeholder row is raw table markup, so it is inserted with plain Replace as well.
        PageHtml = Replace(PageHtml, "$SEARCH$", "<tr><td colspan=""3"">No users to display</td></tr>")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CREATEUSERERR$", "")
        sResult = GetTemplate("users", True)
        ' The search page is wrapped into the outer "users" template at $CONTENT$.
        PageHtml = sResult.Replace("$CONTENT$", PageHtml)
        send_data(PageHtml, "")
        Exit Sub

error_handler:
        If Err.Number Then
            mydebug.message("a", "goUSERMENU.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the RADIUS test form. When a user ID is submitted, it sends one request to the chosen
    ''' third-party RADIUS server and puts the reply into the page.
    ''' </summary>
    Private Sub goTESTRADIUS()
        'displays the testradius menu

        On Error GoTo error_handler

        Dim sServerNumber As String
        ' This local declaration shadows the module-level sUserID inside this sub, so the module
        ' value is not changed here.
        Dim sUserID As String
        Dim sPassword As String
        Dim sResponse As String
        Dim bProcess As Boolean
        mydebug.message("a", "goTESTRADIUS.Called", "")

        ' check the user is allowed to use this menu
        If bFullAdmin Or bConfigAdmin Then
            mydebug.message("a", "goTESTRADIUS.config menu is allowed", "")
        Else
            mydebug.message("a", "goTESTRADIUS.config menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        sServerNumber = "1"
        sUserID = ""
        sPassword = ""
        bProcess = False

        If Not IsNullOrBlank(nvQuery, "server") Then
            sServerNumber = nvQuery("server")
            mydebug.message("a", "goTESTRADIUS.sServerNumber=" & sServerNumber, "")
        End If

        If Not IsNullOrBlank(nvQuery, "userid") Then
            sUserID = seURLDecode(nvQuery("userid"))
            mydebug.message("a", "goTESTRADIUS.sUserID=" & sUserID, "")
            ' Only a user ID triggers a test. A password alone just refills the form.
            bProcess = True
        End If

        If Not IsNullOrBlank(nvQuery, "password") Then
            sPassword = seURLDecode(nvQuery("password"))
            ' The log records a fixed mask in place of the entered password.
            mydebug.message("a", "goTESTRADIUS.sPassword=", "********")
        End If

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "testradius.html", sAdministrator)

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSNUMBER$", sServerNumber)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USERIDVALUE$", sUserID)
        ' The entered values are written back into the form, including the password, so a retest
        ' keeps them.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSWORDVALUE$", sPassword)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$BASEURL$", "/secadmin/")

        If bProcess Then
            'user clicked send so do the query and show the result
            Dim serad As seradius = New seradius
            ' The RADIUS client uses the same debug switch and log file as the admin debug logger.
            serad.bDebug = mydebug.bDebug
            serad.sDebugFile = mydebug.sDebugFile
            serad.sEncoding = AppEnvironment.sRadiusStringEncoding

            ' "1" selects the first server's settings. Any other value, valid or not, selects the
            ' second server's.
            If sServerNumber = "1" Then
                serad.sServerAddress = envm.sThirdPartyRadiusServer1
                serad.iPort = envm.iThirdPartyRadiusPort1
                serad.iTimeout = envm.iThirdPartyRadiusTimeout1
                ' Shared secrets are stored encrypted with the application key and are decrypted
                ' only for this request.
                serad.sSharedSecret = _aesCipher.DecryptStrStr(envm.sThirdPartyRadiusSecret1, AppEnvironment.sKey, True)
            Else
                serad.sServerAddress = envm.sThirdPartyRadiusServer2
                serad.iPort = envm.iThirdPartyRadiusPort2
                serad.iTimeout = envm.iThirdPartyRadiusTimeout2
                serad.sSharedSecret = _aesCipher.DecryptStrStr(envm.sThirdPartyRadiusSecret2, AppEnvironment.sKey, True)
            End If
            sResponse = serad.Send(sUserID, sPassword)
            ' The reply text has its spelling "Challange" changed to "Challenge" before display.
            sResponse = secommon.SafeHTMLReplace(sResponse, "Challange", "Challenge")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MESSAGE$", sResponse)
        Else
            ' display an empty form
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MESSAGE$", "")
        End If
        send_data(PageHtml, "")
        Exit Sub
error_handler:
        If Err.Number Then
            mydebug.message("a", "goTESTRADIUS.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

End Module
