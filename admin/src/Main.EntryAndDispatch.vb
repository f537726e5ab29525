Imports System.IO
Imports System.Web

Partial Module Main
    ''' <summary>
    ''' admin.exe: the CGI start of the admin portal (/secadmin/), and the report worker that
    ''' reportajax.start launches as `admin.exe reportworker "&lt;query&gt;"`.
    ''' </summary>
    Sub Main()
        ' Any runtime error in Main is logged and execution resumes at the next statement, so a
        ' failing step does not end the request by itself.
        On Error GoTo L1
        ' The debug file is named before configuration loads, so a configuration failure below is
        ' logged to it.
        mydebug.sDebugFile = "admin.txt"
        bDelCookie = False
        ' Nothing else can run without configuration. A minimal HTML response carries the
        ' HTML-encoded configuration error and Main ends.
        If env.getconfig(AppEnvironment.DebugType.Debug_admin, "", False) = False Then
            mydebug.message("a", "main.call to env.getconfig failed", "")
            Console.Write("Content-Type: text/html" & vbCrLf & vbCrLf & HttpUtility.HtmlEncode(AppEnvironment.sErrorMessage))
            Exit Sub
        End If
        mydebug.bDebug = AppEnvironment.bDebug
        envm.getconfig("1")
        AuditLog.CallingProcess = "admin"
        sDataDir = AppEnvironment.sDirData
        sInstallDir = AppEnvironment.sInstallDirFromEnv
        sTemplate = sDataDir & "\ADMINTEMPLATE\"
        sSMSTemplate = sDataDir & "\SMSTEMPLATE\"
        sDirControl = sDataDir & "\CONTROL\"
        nfctemplatedir = datadir.GetDataDir("NFCTEMPLATE")
        inifile.sInifile = sInstallDir & "server.ini"
        seldap.remoteldap("1")
        admin.sInstallDir = "..\"
        admin.sDebugFile = "admin.txt"
        admin.bDebug = mydebug.bDebug
        admin.Init()

        ' GetCommandLineArgs puts the executable path at index 0, so the worker form needs at
        ' least three entries: the path, "reportworker" and the query.
        Dim args() As String = Environment.GetCommandLineArgs()
        If args.Length > 2 AndAlso args(1) = "reportworker" Then
            mydebug.message("a", "main.reportworker " & args(2), "")
            Dim ra As New reportajax
            ' The worker query is split on "&" into its options. parse_options returns "OK" or an
            ' error text.
            Dim sRet As String = ra.parse_options(args(2).Split("&"c))
            If sRet = "OK" Then
                ra.workerthread()
            Else
                ' An options error goes to the session file instead of running the worker. Either
                ' way the process ends without serving a page.
                ra.WriteSessionFile(sRet)
            End If
            Exit Sub
        End If

        sQueryString = Environ("QUERY_STRING")
        mydebug.message("a", "main.All QUERY_STRING=" & sQueryString, "")
        ' Resource requests are answered before the body is read or any cookie is checked, so they
        ' need no session.
        If sQueryString.ToLower.Contains("action=getresource") Then
            GetResource()
            Exit Sub
        End If

        ' POST body: a form or a multipart upload; its fields win over the same fields of the query
        ' (a form posted back to its own page sends the page's query too), and sQueryString is the result
        Dim postdata As String = ""
        ' Val gives 0 when CONTENT_LENGTH is missing or non-numeric. That makes body an empty
        ' array and skips the read loop.
        Dim iLen As Integer = Val(Environ("CONTENT_LENGTH"))
        Dim body(iLen - 1) As Byte
        Dim iRead As Integer = 0
        Dim stdin As Stream = Console.OpenStandardInput()
        ' A stream read may return fewer bytes than asked, so reading repeats until iLen bytes
        ' arrive or the stream ends (n of 0).
        While iRead < iLen
            Dim n As Integer = stdin.Read(body, iRead, iLen - iRead)
            If n <= 0 Then Exit While
            iRead += n
        End While
        Dim sContentType As String = Environ("CONTENT_TYPE")
        ' InStr returning 1 means the content type begins with multipart/form-data. Any other body
        ' is decoded with the configured encoding and parsed as url-encoded form text.
        If InStr(LCase(sContentType), "multipart/form-data") = 1 Then
            multipartform = New HttpMultipartParser(body, sContentType)
        Else
            postdata = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding).GetString(body, 0, iRead)
        End If
        ' bPost is true only when body bytes were actually read; it is handed to goUPDATECONF.
        bPost = (iRead > 0)
        nvQuery = HttpUtility.ParseQueryString(sQueryString)
        Dim nvPost As Specialized.NameValueCollection = If(multipartform IsNot Nothing, multipartform.Parameters, HttpUtility.ParseQueryString(postdata))
        For Each sKey As String In nvPost.AllKeys : nvQuery(sKey) = nvPost(sKey) : Next
        sQueryString = nvQuery.ToString()
        ' Upper-casing makes action names case-insensitive, so "dashboard" and "DASHBOARD" both
        ' reach goDashboard. A missing action becomes NONE, the home page.
        sAction = UCase(nvQuery("action"))
        If sAction = "" Then sAction = "NONE"
        mydebug.message("a", "main.Action=" & sAction, "")

        sRemote_IP = secommon.seURLEncode(Environ("REMOTE_ADDR"))
        sServerName = Environ("SERVER_NAME")
        ' The request URL uses the Host header when present and falls back to SERVER_NAME, with
        ' the scheme taken from the HTTPS variable. sHelpURL is built on it.
        sRequestURL = If(Environ("HTTPS") = "on", "https://", "http://") & If(Environ("HTTP_HOST") <> "", Environ("HTTP_HOST"), sServerName)
        sAdminURL = If(AppEnvironment.sURLAdmin <> "", AppEnvironment.sURLAdmin, "/secadmin/")
        sHelpURL = sRequestURL & "/sechelp/"
        ' A fresh install (no licence entered yet) offers the initial setup wizard in the menu.
        bRunWizard = String.IsNullOrEmpty(AppEnvironment.sLicense)

        ' Cookies: LorviLinAdmin (session), LorviLinNonce, LorviLinGroup (group picker), LorviLinMessage
        Dim sPart As String
        sCookieGroup = ""
        ' Each cookie is split at its first "=" only, so a value that itself contains "=" stays
        ' whole. Names are trimmed of the space that follows each ";".
        For Each sPart In Split(Environ("HTTP_COOKIE"), ";")
            If InStr(sPart, "=") > 0 Then
                Dim sName As String = Trim(Left(sPart, InStr(sPart, "=") - 1))
                Dim sValue As String = Trim(Mid(sPart, InStr(sPart, "=") + 1))
                Select Case sName
                    Case "LorviLinAdmin"
                        sCookie = seURLDecode(sValue)
                    Case "LorviLinNonce"
                        sCookieNonce = sValue
                    Case "LorviLinGroup"
                        sCookieGroup = seURLDecode(sValue)
                    Case "LorviLinMessage"
                        ' The message cookie is URL-decoded, then decrypted with the configured
                        ' key.
                        If sValue <> "" Then sMessage = _aesCipher.DecryptStrStr(seURLDecode(sValue), AppEnvironment.sKey, True)
                End Select
            End If
        Next
        ' sMessage becomes an empty string when no message cookie set it, or when decryption gave
        ' Nothing, so later string work always sees a value.
        If sMessage Is Nothing Then sMessage = ""

        Dim bContinue As Boolean = False
        ' check_cookie validates the session cookie against the inactivity limit. The cookie's
        ' colon-separated fields hold the administrator in field 0 and the role in field 3.
        If sCookie <> "" AndAlso check_cookie(sCookie, AppEnvironment.iInactive) Then
            ' The role field is the inverse of create_cookie: ADMIN, HELPDESKn, LOGn or CONFIG
            Dim sFields() As String = Split(sCookie, ":")
            sAdministrator = sFields(0)
            Select Case True
                Case sFields(3) = "ADMIN"
                    bFullAdmin = True
                Case sFields(3).StartsWith("HELPDESK")
                    bHelpDeskAdmin = True
                    ' Mid from position 9 drops the eight letters of HELPDESK, so role HELPDESK3
                    ' gives domain number "3". The LOG case below uses position 4 in the same way,
                    ' turning LOG12 into "12".
                    sHelpdeskAdmin_DomainNumber = Mid(sFields(3), 9)
                Case sFields(3).StartsWith("LOG")
                    bLogAdmin = True
                    sHelpdeskAdmin_DomainNumber = Mid(sFields(3), 4)
                Case Else
                    ' Any role not matched above, CONFIG among them, makes a configuration admin.
                    bConfigAdmin = True
            End Select
            ' Only the NONE action, the home page, is exempt from the nonce check below.
            bCheckNonce = (sAction <> "NONE")
            bContinue = True
        Else
            mydebug.message("a", "main.no valid LorviLinAdmin cookie, calling authenticate", "")
            ' With no valid session, authenticate works on the posted form text. Only on success
            ' is a session nonce created and the home page shown, and Dispatch is never reached on
            ' this request.
            If authenticate(postdata) Then
                ' A new session gets its nonce; every link and form carries it back as senonce
                Dim bytes(15) As Byte
                ' The 16 random bytes become 32 hex characters: BitConverter writes them as pairs
                ' joined by hyphens, which are then removed.
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                    rng.GetBytes(bytes)
                End Using
                sCookieNonce = BitConverter.ToString(bytes).Replace("-", "")
                ' The nonce cookie is HttpOnly and scoped to /secadmin. The secure flag is left
                ' off only when HTTPS is exactly "off".
                Console.Write("Set-cookie: LorviLinNonce=" & sCookieNonce & "; path=/secadmin; HttpOnly; " & If(Environ("HTTPS") = "off", "", " secure") & vbCrLf)
                goNOACTION()
            End If
        End If

        If bContinue Then
            ' A request is audited and refused before any action runs when there is no nonce
            ' cookie or its senonce field differs from the cookie. The redirects built elsewhere
            ' append senonce so that they pass this check.
            If bCheckNonce AndAlso (sCookieNonce = "" OrElse nvQuery("senonce") <> sCookieNonce) Then
                log.Add(AuditLog.MessageType.AccessDeniad, sAdministrator, "Request Without The Session Nonce, Action=" & sAction, AuditLog.AlertType.None)
                Senderror("Invalid Request, Please Select The Page From The Menu", False)
                Exit Sub
            End If
            seldap.sCookieNonce = sCookieNonce
            Dispatch()
        End If
        Exit Sub
L1:
        If Err.Number <> 0 Then
            mydebug.message("a", "main.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub

    ''' <summary>Runs the page or AJAX routine the action names.</summary>
    Private Sub Dispatch()
        ' Dispatch does no role check itself; routines such as goWizard test the role flags that
        ' Main set. An action not listed here gets an error page.
        Select Case sAction
            Case "NONE" : goNOACTION()
            Case "LOGOUT" : goLOGOUT()
            Case "DASHBOARD" : goDashboard()
            Case "GETDASHBOARDLOGINSTATSASJSON" : getDashboardLoginStatsAsJSON()
            Case "GETDASHBOARDLOGHTML" : GetDashboardLogHTML(True)
            Case "GETDASHBOARDGATEWAYHTML" : getDashboardGatewayHTML(True)
            Case "GETDASHBOARDSERVICESHTML" : getDashboardServicesHTML(True)
            Case "GETDOMAINSTATUS" : GetDomainStatus(True)
            Case "WIZARD" : goWizard("")
            Case "CONFIG" : goCONFIG()
            Case "UPDATECONF" : goUPDATECONF(bPost)
            Case "ADDIP" : goAddIP()
            Case "TESTEMAIL" : goTestEmail()
            Case "PASSWORD" : goSecurPassword()
            Case "SECURPASSWORDUPDATE" : goSecurPasswordUpdate()
            Case "ICE" : GoSecurICE()
            Case "SECURICEUPDATE" : goSecurICEUpdate()
            Case "MENUALERT" : goALERT()
            Case "ALERTUPDATE" : goALERTUPDATE()
            Case "GATEWAYS" : goGateways()
            Case "GATEWAYUPDATE" : goGatewayUpdate()
            Case "GATEWAYPROXYUPDATE" : goGatewayProxyUpdate()
            Case "GATEWAYREORDER" : goGatewayReorder()
            Case "DELETESELECTEDGATEWAYS" : DeleteSelectedGateways()
            Case "ENABLESELECTEDGATEWAYS" : EnableSelectedGateways()
            Case "DISABLESELECTEDGATEWAYS" : DisableSelectedGateways()
            Case "TESTGATEWAY" : TestGateway()
            Case "TESTGATEWAYPRIORITIES" : TestGatewayPriorities()
            Case "GETGATEWAYSTATUSES" : getGatewayStatuses()
            Case "UPDATECOUNTRYCODE" : UpdateCountryCode()
            Case "RADIUS" : goRADIUS()
            Case "RADIUSGET" : goRADIUSGET(nvQuery("ipaddress"), "")
            Case "RADUPDATE" : goRADUPDATE()
            Case "RADDEL" : goRADDEL()
            Case "RADIUSCOPY" : goRadiusCopy()
            Case "TESTRADIUS" : goTESTRADIUS()
            Case "MENUUSER" : goUSERMENU()
            Case "SEARCH" : goSEARCH()
            Case "USER" : goUSER()
            Case "EDITUSER" : goEDITUSER(True)
            Case "RANDOMPIN" : RandomPIN()
            Case "USERCREATEPIN" : UserCreatePIN()
            Case "USERCREATEMOBILE" : UserCreateMobile()
            Case "GROUPSEARCH" : goGROUPSEARCH()
            Case "GROUPUPDATE" : goGROUPUPDATE()
            Case "GROUPLIST" : goGROUPLIST()
            Case "MENULOG" : goLOG()
            Case "LOGDOWNLOAD" : goLOGDOWNLOAD()
            Case "MENUREPORT" : goMENUREPORT()
            Case "REPORT" : goREPORT()
            Case "REPORTPROGRESS" : goREPORTPROGRESS()
            Case "RECIPIENTS" : goRECIPIENTS()
            Case "RECPSHOW" : goRECPSHOW()
            Case "RECPUPDATE" : goRECPUPDATE()
            Case "SENDERS" : goSENDERS()
            Case "SENDERDEL" : goSENDERDEL()
            Case "NFC" : goNFC()
            Case "NFCADD" : goNFCAdd()
            Case "NFCEDIT" : goNFCEdit()
            Case "NFCEDITCOMPLETE" : goNFCEditComplete()
            Case "NFCREORDER" : goNFCReorder()
            Case "NFCDELETE" : GoNFCDelete()
            Case "NFCTEMPLATEINPUTS" : goNFCTemplateInputs()
            Case "NFCTEMPLATECONFIRM" : goNFCTemplateConfirm()
            Case "NFCTEMPLATECOMPLETE" : goNFCTemplateComplete()
            Case "LOADEXTERNALPAGE" : goLoadExternalPage()
            Case "DOMAINS" : goDomains()
            Case "DOMAINUPDATE" : goDomainUpdate()
            Case "DOMAINDELETE" : goDomainDelete()
            Case "CUSTOMERS" : goCustomers()
            Case "CUSTOMERUPDATE" : goCustomerUpdate()
            Case "CUSTOMERDELETE" : goCustomerDelete()
            Case "TESTLDAP" : goTestLDAP()
            Case "INSTALLADAM" : goInstallADAM()
            Case "SETUPADAM" : goSetupADAM()
            Case "GETDN" : getDN()
            Case "STARTSERVICE" : StartService()
            Case "STOPSERVICE" : StopService()
            Case "RESTARTSERVICE" : RestartService()
            Case Else
                mydebug.message("a", "main.Unknown Action " & sAction, "")
                Senderror("Unknown Action", False)
        End Select
    End Sub

    ''' <summary>
    ''' The initial setup wizard: one step (section) at a time, the step's own settings form inside
    ''' wizard.html. sContent is a step form a page has already built.
    ''' </summary>
    Private Sub goWizard(ByVal sContent As String)
        On Error GoTo ErrorHandler
        ' Only a full administrator, role ADMIN, may run the wizard.
        If Not bFullAdmin Then
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If
        ' The section names the wizard step. An empty one starts at the domain step, and that name
        ' is written back so the template shows "domain".
        Dim sSection As String = LCase(nvQuery("section"))
        If sContent = "" Then
            Select Case sSection
                Case "", "domain"
                    sSection = "domain"
                    ' With the wizard flag set, goDomains and goGateways return their form text
                    ' instead of sending a page.
                    sContent = goDomains(True)
                Case "gateways"
                    sContent = goGateways(Nothing, True)
                Case Else
                    ' goCONFIG gives the bare section; the step's form posts it to updateconf, which moves on
                    nvQuery("section") = UCase(sSection)
                    ' The wrapper form posts the step's fields with action UPDATECONF and
                    ' fromwizard=true. It also carries the senonce field, which Main requires of
                    ' every action except NONE.
                    sContent = "<form method=""post"" action=""""><input type=""hidden"" name=""senonce"" value=""$SENONCE$""><input type=""hidden"" name=""action"" value=""UPDATECONF""><input type=""hidden"" name=""fromwizard"" value=""true"">" & goCONFIG(True) & "<input type=""submit"" value=""Next""></form>"
            End Select
        End If
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "wizard.html", sAdministrator)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECTION$", sSection)
        ' The fill has two levels: the step content goes into wizard.html's $CONTENT$, and that
        ' result goes into the wizard page template's $CONTENT$.
        PageHtml = GetTemplate("wizard", True).Replace("$CONTENT$", PageHtml.Replace("$CONTENT$", sContent))
        send_data(PageHtml)
        Exit Sub
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "goWizard.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Sets a setting from its form field when the field was posted (a blank field only when
    ''' bAllowBlank), converted to the setting's type; bDecode URL-decodes the value first.
    ''' </summary>
    Private Function TryUpdateConfigVariable(ByRef var As Object, ByVal sQueryField As String, ByVal bAllowBlank As Boolean, Optional ByVal bDecode As Boolean = False) As Boolean
        ' A field absent from the request returns False and leaves var as it was. A blank or
        ' whitespace-only field does the same unless bAllowBlank is set.
        Dim sValue As String = nvQuery(sQueryField)
        If sValue Is Nothing OrElse (sValue.Trim = "" AndAlso Not bAllowBlank) Then Return False
        If bDecode Then sValue = seURLDecode(sValue)
        Try
            ' A setting that is Nothing or a String takes the text as is; any other setting is
            ' converted to its current runtime type. For example, an Integer setting and field
            ' "30" give Integer 30, while "abc" throws and returns False with var unchanged.
            var = If(var Is Nothing OrElse TypeOf var Is String, sValue, CTypeDynamic(sValue, var.GetType()))
            Return True
        Catch ex As Exception
            mydebug.message("a", "TryUpdateConfigVariable." & sQueryField & " not set: " & ex.Message, "")
            Return False
        End Try
    End Function

    ''' <summary>As TryUpdateConfigVariable, and writes the new value to the server.ini key.</summary>
    Private Sub TryUpdateConfigVariableAndINI(ByRef var As Object, ByVal sIniKey As String, ByVal sQueryField As String, ByVal bAllowBlank As Boolean, ByVal bDecode As Boolean)
        ' server.ini is written only when TryUpdateConfigVariable accepted the field.
        If TryUpdateConfigVariable(var, sQueryField, bAllowBlank, bDecode) Then
            inifile.update(sIniKey, var, "")
        End If
    End Sub

    ''' <summary>
    ''' WriteAllText replaces the whole file, creating it when it is missing.
    ''' </summary>
    Private Sub WriteOver(ByVal sFile As String, ByVal sText As String)
        File.WriteAllText(sFile, sText)
    End Sub

    ''' <summary>True when the RADIUS client file belongs to the domain (its DOMAIN= line).</summary>
    Private Function HasTrustGroupDomain(ByVal sNasFile As String, ByVal sDomainNumber As String) As Boolean
        Try
            Dim sDomain As String = getdomainname(sDomainNumber)
            ' The client file is decrypted with the configured key and read line by line; only the
            ' first DOMAIN= line is checked.
            For Each sLine As String In Split(oCrypt.Decrypt(File.ReadAllText(sNasFile), AppEnvironment.sKey), vbCrLf)
                If sLine.StartsWith("DOMAIN=") Then
                    Dim sValue As String = Mid(sLine, 8)
                    ' Either the domain's name or its number counts as a match, e.g. DOMAIN=2
                    ' matches domain number "2".
                    Return sValue = sDomain Or sValue = sDomainNumber
                End If
            Next
        Catch ex As Exception
            ' A missing or undecryptable file is logged and gives False.
            mydebug.message("a", "HasTrustGroupDomain." & sNasFile & " " & ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>True when Microsoft's Network Policy Server (service IAS) is running.</summary>
    Private Function CheckForNPS() As Boolean
        Try
            ' On a machine without the IAS service, ServiceController throws; this is logged and
            ' gives False. A stopped or paused service also gives False.
            Using sc As New ServiceProcess.ServiceController("IAS")
                Return sc.Status = ServiceProcess.ServiceControllerStatus.Running
            End Using
        Catch ex As Exception
            mydebug.message("a", "CheckForNPS." & ex.Message, "")
            Return False
        End Try
    End Function
End Module
