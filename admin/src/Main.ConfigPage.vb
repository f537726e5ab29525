' Renders the administration configuration page for one domain and one section. It reads optional
' query values, works out which domain is being configured, checks the administrator's rights and
' calls getconfig for that domain. It then picks a section sub-template and fills a long series of
' $TOKEN$ placeholders from module-level settings before sending the page. Steps hand results to
' each other through shared module state such as sSelectedDomain, sCurrentConfig,
' sGroupDeployGroupName and the setting variables read after getconfig. A posted group-deployment
' form also updates deployment settings while the page is built, and the wizard path returns only
' the section fragment.
Imports System.Net
Imports System.IO

Partial Module Main
    ''' <summary>
    ''' Returns the filled section fragment only when bFromWizard is True. On every other path the
    ''' page is delivered through send_data and the function returns Nothing. Rights and
    ''' multi-domain failures report through Senderror and exit early. Runtime errors after the On
    ''' Error line are logged and skipped, so a failing step leaves its placeholders unfilled
    ''' instead of aborting the page.
    ''' </summary>
    Private Function goCONFIG(Optional bFromWizard As Boolean = False) As String
        mydebug.message("a", "start of goCONFIG", "")
        ' Three prompt/attribute input rows that are the alternative to secret questions. They are
        ' inserted at $ATTRIBUTEHTML$ only when secret questions are off, and their $PROMPTn$ and
        ' $ATTRIBUTEn$ tokens are filled straight after insertion.
        Const stemplate_email As String = "<tr><td align=""right"" height=""30"">Prompt&nbsp;&nbsp;<input id=""prompt1"" type=""text"" size=""20"" name=""prompt1"" value=""$PROMPT1$"" class=""blackback""/></td>" _
                                        & "<td align=""center"" height=""30"">Attribute&nbsp;&nbsp;<input id=""attribute1"" type=""text"" size=""20"" name=""Attribute1"" value=""$ATTRIBUTE1$"" class=""blackback""/></td></tr>" _
                                        & "<tr><td align=""right"" height=""30"">Prompt&nbsp;&nbsp;<input id=""prompt2"" type=""text"" size=""20"" name=""prompt2"" value=""$PROMPT2$"" class=""blackback""/></td>" _
                                        & "<td align=""center"" height=""30"">Attribute&nbsp;&nbsp;<input id=""attribute2"" type=""text"" size=""20"" name=""Attribute2"" value=""$ATTRIBUTE2$"" class=""blackback""/></td></tr>" _
                                        & "<tr><td align=""right"" height=""30"">Prompt&nbsp;&nbsp;<input id=""prompt3"" type=""text"" size=""20"" name=""prompt3"" value=""$PROMPT3$"" class=""blackback""/></td>" _
                                        & "<td align=""center"" height=""30"">Attribute&nbsp;&nbsp;<input id=""attribute3"" type=""text"" size=""20"" name=""Attribute3"" value=""$ATTRIBUTE3$"" class=""blackback""/></td></tr>"
        ' Heading used when the section has no domain selector. Its $HEADING$ token is filled
        ' later from sHTMLTAB, which only works because $HEADER$ is replaced before $HEADING$.
        Const HtmlFull As String = "<div class=""col-sm-12"">" _
                                 & "<h1>Configuration - $HEADING$</h1></div>"

        ' Heading plus domain dropdown, used when bReturnTwoRows is set. Its $DOMAINOPTIONS$,
        ' $DOMAINDISABLED$ and $DOMAINREPLACEMENT$ tokens are filled from ConstructDomainOptions
        ' after this fragment has been placed into the base template.
        Const HtmlHeader As String = "<div class=""col-sm-8"">" _
                                   & "<h1>Configuration - $HEADING$</h1></div>" _
                                   & "<div class=""col-sm-4""><div class=""styled-select pull-right"">" _
                                   & "<label for=""DOMAIN"">Domain</label>" _
                                   & "<select name=""DOMAIN"" class=""form-control"" onchange=""dropChange(this);"" $DOMAINDISABLED$>" _
                                   & "$DOMAINOPTIONS$" _
                                   & "</select>" _
                                   & "$DOMAINREPLACEMENT$" _
                                   & "</div></div>"
        ' Decides which heading fragment replaces $HEADER$. Sections that leave it False get the
        ' full-width heading without a domain dropdown: LOGGING, RESTAPI, URL, EMAIL and any
        ' unrecognised section name.
        Dim bReturnTwoRows As Boolean = False
        ' One table row per deploy group. The delete image button is named DELETEGROUP followed by
        ' the domain number. Rows are appended and filled one at a time further down.
        Const sTemplateGroup As String = "<TR><TD style=""height: 30px; width: 490px;"">&nbsp; $GROUP$</TD>" _
                                       & "<td style=""height: 30px; width: 103px;"">&nbsp;<input type=""image"" src=""images/buttons/delete.png"" name=""DELETEGROUP$DOMAINNUMBER$""></td></tr>"

        ' Confirmation text shown when a group was picked through groupcheck. Its $GROUP$ and
        ' $USERSTODEPLOY$ tokens are filled only after it is inserted into the page.
        Const sStatusConstant As String = "<span>Group <strong>$GROUP$</strong> Selected, This Will Deploy $USERSTODEPLOY$ Users $UNMANAGEUSERS$<br/>&nbsp;&nbsp;Press Update To Confirm</span>"

        Dim stemplate_LIC As String = "<li><a href=""/secadmin/admin.exe?action=CONFIG&SECTION=LICENCE&DOMAINNAME=$CURRENTDOMAIN$&senonce=" & sCookieNonce & """>License Upgrade</a></li>"
        Dim stemplate_GUI As String = "<li><a href=""/secadmin/admin.exe?action=CONFIG&SECTION=GUI&DOMAINNAME=$CURRENTDOMAIN$&senonce=" & sCookieNonce & """>GUI Settings</a></li>"
        Dim stemplate_SECURMAIL As String = "<li><a href=""/secadmin/admin.exe?action=CONFIG&SECTION=SECURMAIL&DOMAINNAME=$CURRENTDOMAIN$&senonce=" & sCookieNonce & """>SecurMail</a></li>"
        Dim stemplate_LOGGING As String = "<li><a href=""/secadmin/admin.exe?action=CONFIG&SECTION=LOGGING&DOMAINNAME=$CURRENTDOMAIN$&senonce=" & sCookieNonce & """>Logging</a></li>"

        mydebug.message("a", "after html", "")
        ' From here on, any runtime error jumps to goconfig_error, which logs it and resumes at
        ' the following statement, so later steps still run.
        On Error GoTo goconfig_error
        Dim sHTMLTAB As String = ""
        Dim sBuffer As String = ""
        Dim sAdminConfigSection As String = "LICENCE"
        Dim sGroupCheck As String = ""
        Dim sDomainCheck As String = ""
        ' Defaults to the primary LDAP domain when the query names no domain.
        Dim sDomainName As String = AppEnvironment.sLdapPrimaryDomain
        Dim bUpdateUsersPressed As Boolean = False

        'get optional query string parameters:
        If IsNullOrBlank(nvQuery, "section") = False Then
            ' Each optional query value replaces its default only when IsNullOrBlank reports it
            ' present and non-blank. The section defaults to LICENCE.
            sAdminConfigSection = nvQuery.Item("section")
        End If
        If IsNullOrBlank(nvQuery, "groupcheck") = False Then
            sGroupCheck = nvQuery.Item("groupcheck")
        End If
        If IsNullOrBlank(nvQuery, "domaincheck") = False Then
            sDomainCheck = nvQuery.Item("domaincheck")
        End If
        If IsNullOrBlank(nvQuery, "domainname") = False Then
            sDomainName = nvQuery.Item("domainname")
        End If
        ' Only the presence of forceusercount matters; its value is never read.
        If IsNullOrBlank(nvQuery, "forceusercount") = False Then
            bUpdateUsersPressed = True
        End If

        dolicense("", True, "1")
        'to confirm license level of primary domain domain has been set (required even though setting just written back by the form action)
        'and re-read on the info page

        If sDomainCheck = "" = False Then
            sDomainName = getdomainname(sDomainCheck)
        ElseIf (bHelpDeskAdmin And AppEnvironment.bSAASEnabled) Then
            'if no domain name was supplied in the query string and we are running in saas mode
            'make a best guess as to which domain we should use based on the main mini admin
            sDomainName = Mid(sAdministrator, InStr(sAdministrator, "@") + 1)
            'redirect to tokentypes as licence is not allowed:
            If sAdminConfigSection.ToLower = "licence" Then sAdminConfigSection = "TOKENTYPES"
        End If

        mydebug.message("a", "goCONFIG.Section=" & sAdminConfigSection, "")
        mydebug.message("a", "goCONFIG.GroupCheck=" & sGroupCheck, "")
        mydebug.message("a", "goCONFIG.DomainCheck=" & sDomainCheck, "")
        mydebug.message("a", "goCONFIG.DomainName=" & sDomainName, "")
        mydebug.message("a", "goCONFIG.UpdateUsersPressed=" & bUpdateUsersPressed, "")

        ' Publishes the resolved domain, its number and the section into module-level state shared
        ' with the rest of Main, before any rights check runs.
        sSelectedDomain = sDomainName
        sSelectedDomainNumber = domainnumber(sSelectedDomain)
        sCurrentConfig = sAdminConfigSection
        Dim sDomainNumber As String = domainnumber(sDomainName)

        ' Full and config admins may open the menu. For them, when a primary domain is configured,
        ' seldap.remoteldap(1) must return True or the page stops with an error. Help desk admins
        ' get in only when CSP and SaaS config are both enabled, and then remoteldap is called for
        ' the selected domain with its result ignored. Everyone else gets an access error.
        If bFullAdmin Or bConfigAdmin Then
            'if you have fulladmin rights go to the primary domain
            mydebug.message("a", "goCONFIG.config menu is allowed", "")

            mydebug.message("a", "goCONFIG.setting up for primary domain (1)", "")

            If Not String.IsNullOrWhiteSpace(AppEnvironment.sLdapPrimaryDomain) AndAlso Not seldap.remoteldap(1) Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Exit Function
            End If

        ElseIf bHelpDeskAdmin AndAlso AppEnvironment.bCSPEnabled AndAlso AppEnvironment.bSAASConFigAllow Then
            seldap.remoteldap(sDomainNumber)
        Else
            mydebug.message("a", "goCONFIG.config menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Function
        End If

        ' The deploy group name is cleared before getconfig(sDomainNumber) runs. All the setting
        ' variables used for the placeholders below are read after that call.
        sGroupDeployGroupName = ""
        getconfig(sDomainNumber)

        ' Default update button image. Only the ICE section swaps it, and the chosen file goes
        ' into $UPDATEBUTTON$ later.
        Dim sUpdateButtonFile = "images/buttons/update.png"

        ' Base page that receives the heading fragment and the section fragment. Like every HTML
        ' template here, it is fetched through GetMultiDomainTemplate with sAdministrator.
        Dim stemplate_BASE As String = secommon.GetMultiDomainTemplate(sTemplate, "config\config.html", sAdministrator)

        ' Section names are compared upper-cased, so 'pin' and 'PIN' pick the same case. An
        ' unknown section leaves sBuffer and the heading empty, but the rest of the page is still
        ' built and sent.
        Select Case sAdminConfigSection.ToUpper
            Case "LICENCE"
                bReturnTwoRows = True
                sHTMLTAB = "Licence"

                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\licence.html", sAdministrator)

                ' A forceusercount request appends '1' to the UPDATE file in the control folder's
                ' UPDATEUSERCOUNT directory, and StreamWriter creates the file if needed. If that
                ' directory does not exist, the writer throws and the error handler resumes after
                ' it.
                If bUpdateUsersPressed Then
                    Dim sFileUpdateUSERCOUNT = sDirControl & "UPDATEUSERCOUNT\" & "UPDATE"
                    Dim fs As New StreamWriter(sFileUpdateUSERCOUNT, True)
                    fs.Write("1")
                    fs.Close()
                    If fs IsNot Nothing Then
                        sMessage = "OK recount user started, logout after 5 minutes to update"
                    Else
                        sMessage = "ERROR, recount user could not be started, check the control folder"
                    End If
                End If


            ' TOKENTYPES is also where a SaaS help desk admin lands when asking for the licence
            ' section, because of the redirect above.
            Case "TOKENTYPES"
                bReturnTwoRows = True
                sHTMLTAB = "Authentication Types"
                ' The authentication-types page is assembled from five sub-templates, each
                ' replacing its own token in authtype.html.
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "\config\authtype.html", sAdministrator)
                sBuffer = sBuffer.Replace("$SMS$", secommon.GetMultiDomainTemplate(sTemplate, "\config\authtype_sms.html", sAdministrator))
                sBuffer = sBuffer.Replace("$APPS$", secommon.GetMultiDomainTemplate(sTemplate, "\config\authtype_apps.html", sAdministrator))
                sBuffer = sBuffer.Replace("$EMAIL$", secommon.GetMultiDomainTemplate(sTemplate, "\config\authtype_email.html", sAdministrator))
                sBuffer = sBuffer.Replace("$VOICE$", secommon.GetMultiDomainTemplate(sTemplate, "\config\authtype_voice.html", sAdministrator))
                sBuffer = sBuffer.Replace("$TOKENS$", secommon.GetMultiDomainTemplate(sTemplate, "\config\authtype_tokens.html", sAdministrator))

            Case "PIN"
                bReturnTwoRows = True
                sHTMLTAB = "Pin Management"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\pin.html", sAdministrator)
            Case "MOBILE"
                bReturnTwoRows = True
                sHTMLTAB = "Mobile Number Settings"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\mobile.html", sAdministrator)
            Case "INTEGRATED"
                bReturnTwoRows = True
                sHTMLTAB = "Integrated Desktop <br /> Ldap Password = PIN & Day Code"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\integrated.html", sAdministrator)
            Case "TMPCODE"
                bReturnTwoRows = True
                sHTMLTAB = "Tmp Static Code"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\tmpcode.html", sAdministrator)

            Case "LOCKOUT"
                bReturnTwoRows = True
                sHTMLTAB = "Account Lockout Settings"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\lockout.html", sAdministrator)
            Case "MULTIPASSCODE"
                bReturnTwoRows = True
                sHTMLTAB = "Passcodes In Each SMS Message"
                ' MULTIPASSCODE, SECURPASSWORD and ICE use top-level .htm templates rather than
                ' files in the config folder.
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config_multipasscode.htm", sAdministrator)

            Case "GUI"
                bReturnTwoRows = True
                sHTMLTAB = "Misc GUI Settings"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\gui.html", sAdministrator)

            Case "HELPDESK"
                bReturnTwoRows = True
                sHTMLTAB = "Emergency Helpdesk (Lost Device)"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\helpdesk.html", sAdministrator)

            Case "SECURPASSWORD"
                bReturnTwoRows = True
                sHTMLTAB = "SecurPassword - Microsoft and Other LDAP Self Help Password Management"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config_securpassword.htm", sAdministrator)

            Case "SECURMAIL"
                bReturnTwoRows = True
                sHTMLTAB = "SecurMail"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\securmail.html", sAdministrator)

            Case "MIGRATE"
                bReturnTwoRows = True
                sHTMLTAB = "Migration (Unmanaged User Proxy Authentication)"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\migrate.html", sAdministrator)
            Case "DEPLOY"
                bReturnTwoRows = True
                sHTMLTAB = "Automatic Group Deployment"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\deploy.html", sAdministrator)

            Case "LOGGING"
                sHTMLTAB = "Logging"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\logging.html", sAdministrator)

            Case "ICE"
                bReturnTwoRows = True
                sHTMLTAB = "In Case Of Emergency (ICE)"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config_ice.htm", sAdministrator)
                sUpdateButtonFile = "images/buttons/update_ice.png"

            ' The REST API section builds its IP table here, inside the section fragment, before
            ' that fragment is merged into the page.
            Case "RESTAPI"
                mydebug.message("a", "ALEX: REST API section called", "")
                sHTMLTAB = "REST API"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\restapi.html", sAdministrator)
                Dim sListIPs As String = ""
                ' REST_LIST is created empty on the first visit, which leaves the IP table with no
                ' rows.
                If Not My.Computer.FileSystem.FileExists(AppEnvironment.sDirData & "\CONTROL\REST_LIST") Then
                    File.Create(AppEnvironment.sDirData & "\CONTROL\REST_LIST").Close()
                Else
                    Dim sFileBuffer = getfile(AppEnvironment.sDirData & "\CONTROL\REST_LIST")
                    mydebug.message("a", "REST: ListIP: Opening file buffer to: " & AppEnvironment.sDirData & "\CONTROL\REST_LIST", "")
                    ' The list is stored encrypted with AppEnvironment.sKey and is decrypted
                    ' before parsing.
                    sFileBuffer = _aesCipher.DecryptStrStr(sFileBuffer, AppEnvironment.sKey, True)
                    mydebug.message("a", "REST: ListIP: File buffer is: " & sFileBuffer, "")
                    ' Splitting on CR and LF as separate characters with RemoveEmptyEntries drops
                    ' the empty piece between each CR and LF, leaving one entry per non-blank
                    ' line.
                    Dim fileLines As List(Of String) = sFileBuffer.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToList
                    For Each sLine As String In fileLines
                        Dim addressHold = sLine.Split("=").First
                        Dim labelHold = sLine.Split("=").Last
                        ' Each row gets a checkbox named iplist whose value is the address, so the
                        ' posted form returns the ticked addresses.
                        sListIPs &= "<tr><td><div class=""checkbox""><label><input name=""iplist"" type=""checkbox"" value=""" & addressHold & """/><span></span></label></div></td><td>" & addressHold & "</td><td>" & labelHold & "</td></tr>"
                        mydebug.message("a", "REST: ListIP: IP address found in file: " & addressHold, "")
                    Next
                End If
                ' The rows go in with plain Replace. sListIPs is then reused to hold the checked
                ' state for $ALLOWREST$.
                sBuffer = sBuffer.Replace("$IPOPTIONS$", sListIPs)
                If AppEnvironment.bRESTEnabled Then
                    sListIPs = "checked"
                Else
                    sListIPs = ""
                End If
                sBuffer = secommon.SafeHTMLReplace(sBuffer, "$ALLOWREST$", sListIPs)

            Case "URL"
                sHTMLTAB = "External URLs"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\url.html", sAdministrator)
                ' In wizard mode, blank URLs are replaced by defaults built from this machine's
                ' host name.
                If bFromWizard Then
                    'Carry out Default replacements for SecCtrl Wizard
                    Dim sHostName As String = Dns.GetHostName
                    Dim sHttpPrefix As String = "http://"
                    ' The three URLs are concatenated, so this is true only when all of them are
                    ' blank. In that case AppEnvironment.bAllowhttp itself is switched on, not
                    ' just the page display.
                    If String.IsNullOrWhiteSpace(AppEnvironment.sURLSecCtrl & AppEnvironment.sURLSetpin & AppEnvironment.sURL) Then
                        AppEnvironment.bAllowhttp = True
                    End If
                    If AppEnvironment.bAllowhttp = False Then
                        sHttpPrefix = "https://"
                    End If

                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$SUPPORTSHTTPS$", If(AppEnvironment.bAllowhttp = False, "checked", ""))
                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$AGENTURL$", If(String.IsNullOrWhiteSpace(AppEnvironment.sURLSecCtrl), sHttpPrefix & sHostName & "/secserver", AppEnvironment.sURLSecCtrl))
                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$ENROLURL$", If(String.IsNullOrWhiteSpace(AppEnvironment.sURLSetpin), sHttpPrefix & sHostName & "/secenrol", AppEnvironment.sURLSetpin))
                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$SECURMAILURL$", If(String.IsNullOrWhiteSpace(AppEnvironment.sURL), sHttpPrefix & sHostName & "/secmail", AppEnvironment.sURL))
                Else  'As config menu
                    ' Outside the wizard, the stored URLs are shown exactly as stored, blank
                    ' included.
                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$SUPPORTSHTTPS$", If(AppEnvironment.bAllowhttp = False, "checked", ""))
                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$AGENTURL$", AppEnvironment.sURLSecCtrl)
                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$ENROLURL$", AppEnvironment.sURLSetpin)
                    sBuffer = secommon.SafeHTMLReplace(sBuffer, "$SECURMAILURL$", AppEnvironment.sURL)
                End If
            Case "EMAIL"
                sHTMLTAB = "Email Gateway"
                sBuffer = secommon.GetMultiDomainTemplate(sTemplate, "config\email.html", sAdministrator)
                sBuffer = secommon.SafeHTMLReplace(sBuffer, "$EMAILSERVER$", AppEnvironment.sMailHost)
                sBuffer = secommon.SafeHTMLReplace(sBuffer, "$ADMINEMAIL$", AppEnvironment.sMailAdmin)
                ' SMTP authentication shows as enabled whenever a mail user ID is stored.
                sBuffer = secommon.SafeHTMLReplace(sBuffer, "$EMAILAUTH$", If(String.IsNullOrWhiteSpace(AppEnvironment.sMailUserID), "", "checked"))
                sBuffer = secommon.SafeHTMLReplace(sBuffer, "$USERID$", AppEnvironment.sMailUserID)
                ' The stored mail password is decrypted with AppEnvironment.sKey so the form field
                ' shows it in clear.
                sBuffer = secommon.SafeHTMLReplace(sBuffer, "$PASSWORD$", _aesCipher.DecryptStrStr(AppEnvironment.sMailPasswordEnc, AppEnvironment.sKey, True))
                sBuffer = secommon.SafeHTMLReplace(sBuffer, "$EMAILTLS$", If(CBool(AppEnvironment.bMailUseSSL) = False, "", "checked"))
        End Select

        ' Wizard callers get only the section fragment, without the base page, the domain dropdown
        ' or any of the setting tokens filled below.
        If bFromWizard Then Return sBuffer
        If bReturnTwoRows Then
            ' The heading fragment must go in before the $HEADING$ and domain tokens it contains
            ' are replaced further down.
            stemplate_BASE = stemplate_BASE.Replace("$HEADER$", HtmlHeader)
        Else
            stemplate_BASE = stemplate_BASE.Replace("$HEADER$", HtmlFull)
        End If

        ' Builds the domain dropdown for the chosen domain. The option strings are joined with no
        ' separator.
        Dim objDomain As DomainOptions = ConstructDomainOptions(sDomainName, False, False, "all")

        stemplate_BASE = stemplate_BASE.Replace("$DOMAINOPTIONS$", String.Join("", objDomain.Options))
        stemplate_BASE = stemplate_BASE.Replace("$DOMAINDISABLED$", objDomain.DisabledString)
        stemplate_BASE = stemplate_BASE.Replace("$DOMAINREPLACEMENT$", objDomain.DisabledReplacement)

        ' The section fragment is inserted at $CONFIGCONTENT$ before the long run of setting
        ' replacements. That way, the code below reaches tokens in whichever section template is
        ' shown, without branching on the section.
        PageHtml = stemplate_BASE
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CURRENTDOMAIN$", sDomainName)
        PageHtml = Replace(PageHtml, "$UPDATEBUTTON$", sUpdateButtonFile)
        PageHtml = Replace(PageHtml, "$HEADING$", sHTMLTAB)
        PageHtml = Replace(PageHtml, "$CONFIGCONTENT$", sBuffer)

        ' Any pin source other than WINDOWS selects the second radio button.
        If sPinSource = "WINDOWS" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINSOURCE1$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINSOURCE2$", "")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINSOURCE1$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINSOURCE2$", "checked")
        End If

        ' At most one of $PIN4$ to $PIN8$ gets 'selected'. For example, iPinLength 6 marks $PIN6$,
        ' while a length outside 4 to 8 leaves every token blank.
        For j As Integer = 4 To 8
            If iPinLength = j Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PIN" & j & "$", "selected")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PIN" & j & "$", "")
            End If
        Next
        mydebug.message("a", "goCONFIG.iPinUpper=" & iPinUpper, "")
        ' Same pattern for the upper-case requirement dropdown, with options 0 to 2. The
        ' lower-case loop below works the same way.
        For j As Integer = 0 To 2
            If iPinUpper = j Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$UPPER" & j & "$", "selected")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$UPPER" & j & "$", "")
            End If
        Next
        For j As Integer = 0 To 2
            If iPinLower = j Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LOWER" & j & "$", "selected")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LOWER" & j & "$", "")
            End If
        Next

        If bPinDigitsOnly Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINDIGITSONLY$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINDIGITSONLY$", "")
        End If

        ' The start hour is put into a DateTime of Unspecified kind, which ToLocalTime treats as
        ' UTC. As a result $LOCALTIME$ shows that hour in server local time, so iStartTime 7 on a
        ' UTC+2 server shows 9. An iStartTime outside 0 to 23 throws here, and the handler skips
        ' this step.
        Dim dateServer As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, iStartTime, Now.Minute, Now.Second)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LOCALTIME$", "" & dateServer.ToLocalTime.Hour)

        ' Start-hour tokens use two digits, so hour 7 maps to $DAY07$ and hour 23 to $DAY23$.
        For j As Integer = 0 To 23
            If iStartTime = j Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DAY" & j.ToString("D2") & "$", "selected")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DAY" & j.ToString("D2") & "$", "")
            End If
        Next

        If bDayCodeAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWDAYCODE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWDAYCODE$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DAYPERIOD$", sDays)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DAYCODEMAX$", sDayCodeMax)

        If bOneTimePreLoadAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWPRELOAD$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWPRELOAD$", "")
        End If

        If bRealTimeCodes Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWREALTIME$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWREALTIME$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSCODEPROMPT$", sRealTimeChallenge)

        If bRealTimeDefault Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIMEDEFAULT$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIMEDEFAULT$", "")
        End If

        If bSoftTokenAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWSOFTTOKEN$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWSOFTTOKEN$", "")
        End If

        If bOneSwipeAllowOnLine Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ONESWIPEALLOWONLINE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ONESWIPEALLOWONLINE$", "")
        End If

        If bOneSwipeAllowNFC Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ONESWIPENFC$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ONESWIPENFC$", "")
        End If


        If bOneSwipeAllowOffLine Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ONESWIPEALLOWOFFLINE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ONESWIPEALLOWOFFLINE$", "")
        End If

        If bSofttokenSimPin Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SOFTTOKENSIMPIN$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SOFTTOKENSIMPIN$", "")
        End If
        If bSofttoken60Seconds Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SOFTTOKEN60SECONDS$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SOFTTOKEN60SECONDS$", "")
        End If

        If bSoftTokenGoogle Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWGOOGLE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWGOOGLE$", "")
        End If

        If bSoftTokenAllowLaptop Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWLAPTOP$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWLAPTOP$", "")
        End If

        If bSofttokenIncludeDomain Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SOFTTOKENINCLUDEDOMAIN$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SOFTTOKENINCLUDEDOMAIN$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SOFTTOKENDISPLAYNAME$", sSoftTokenDisplayName)

        ' Numeric settings such as this Integer are converted to text by VB's implicit conversion
        ' when passed as the replacement.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ONESWIPEONLINETIMEOUT$", iOneSwipeOnlineTimeout)

        If bAllowAutoEnrol Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLAUTOCOMPLETE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLAUTOCOMPLETE$", "")
        End If

        If bVoiceCallAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWVOICECALL$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWVOICECALL$", "")
        End If

        If bAllowYubikey Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWYUBIKEY$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWYUBIKEY$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPCODEMAXDAYS$", iTmpCodeMaxDays)

        If bTmpCodeAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPCODEALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPCODEALLOW$", "")
        End If

        If bStaticCodeAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICCODEALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICCODEALLOW$", "")
        End If

        If bEnrolPreload Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLPRELOAD$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLPRELOAD$", "")
        End If

        If bEnrolRealTime Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLREALTIME$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLREALTIME$", "")
        End If

        If bEnrolDayCode Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLDAYCODE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLDAYCODE$", "")
        End If

        If bEnrolSoftToken Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLSOFTTOKEN$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLSOFTTOKEN$", "")
        End If
        If bEnrolVoiceCall Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLVOICECALL$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLVOICECALL$", "")
        End If

        If bEnrolEmail Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLEMAIL$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLEMAIL$", "")
        End If

        If bEnrolSMS Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLSMS$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLSMS$", "")
        End If

        If bEnrolEmail Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLEMAIL$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLEMAIL$", "")
        End If

        If bEnrolThreeCodes Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLTHREECODES$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLTHREECODES$", "")
        End If

        If bEnrolYubikey Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLYUBIKEY$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLYUBIKEY$", "")
        End If

        ' Mobile-number rules are shown as stored, and the numeric ones are converted implicitly
        ' to text.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MOBILEMIN$", iMobileNumberMinLength)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberDefault$", sMobileNumberDefault)
        If bEnrolMobilePrivate Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLMOBILEPRIVATE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENROLMOBILEPRIVATE$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberRemoveBetween2$", sMobileNumberRemoveBetween2)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberRemoveBetween1$", sMobileNumberRemoveBetween1)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberRemoveChar$", sMobileNumberRemoveChar)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberRemoveLeadingNumbers$", sMobileNumberRemoveLeadingNumbers)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberReplaceLeadingNumber$", sMobileNumberReplaceLeadingNumber)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberTooShortCountryCode1$", sMobileNumberTooShortCountryCode1)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MobileNumberTooShortCCLength1$", iMobileNumberTooShortCCLength1)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$COUNTRYCODE$", AppEnvironment.sCountryCode)


        If bMSPasswordUpdate Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSAUTOWINDOWS$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSAUTOWINDOWS$", "")
        End If

        If AppEnvironment.bSophosSafeguardUpdate Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSAUTOSOPHOSENABLE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSAUTOSOPHOSENABLE$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSAUTOSOPHOSUSERID$", AppEnvironment.sSophosAdminUser)
        ' This password-update admin password is stored encrypted and is decrypted with
        ' AppEnvironment.sKey before being placed in the form. The debug line records only that
        ' decryption happened, not the value.
        Dim sDecryptedSophosAdminPassword = _aesCipher.DecryptStrStr(AppEnvironment.sSophosAdminPassword, AppEnvironment.sKey, True)
        mydebug.message("a", "goCONFIG.decrypted Sophos Admin User (Secuity Officer) Password", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSAUTOSOPHOSPASSWORD$", sDecryptedSophosAdminPassword)

        ' ONETIME selects the first temporary-code return radio; any other value selects the
        ' second.
        If sTMPCode_Return = "ONETIME" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPCODERETURN1$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPCODERETURN2$", "")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPCODERETURN1$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPCODERETURN2$", "checked")
        End If


        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MaxFailedLogin$", iMaxFailedLogin)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MaxFailedLogin$", iMaxFailedLogin)
        If bDisableInactiveAllow Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEINACTIVEALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEINACTIVEALLOW$", "")
        End If

        If bDisableEnrolAllow Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEENROLALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEENROLALLOW$", "")
        End If

        If AppEnvironment.bNotifyUserAdminDisabled Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$NOTIFYUSERADMINDISABLED$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$NOTIFYUSERADMINDISABLED$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEINACTIVEDAYS$", iDisableInactiveDays)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEENROLDAYS$", iDisableEnrolDays)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEINACTIVEPREWARNDAYS$", iDisableInactivePrewarnDays)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISABLEENROLPREWARNDAYS$", iDisableEnrolPrewarnDays)

        ' b3OneTimeCodes True selects the second multi-passcode radio, and False selects the
        ' first.
        If AppEnvironment.b3OneTimeCodes Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MULTIPASSCODES1$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MULTIPASSCODES2$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MULTIPASSCODES1$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MULTIPASSCODES2$", "")
        End If

        If bOnlySendNextDayCodeIfUsed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OnlySendNextDayCodeIfUsed$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OnlySendNextDayCodeIfUsed$", "")
        End If

        ' The zero-footprint box reflects either delivery route: it is checked if passcodes may go
        ' by email or by SMS.
        If bAllowPasscodeviaEmail Or bAllowPasscodeviaSMS Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ZEROFOOTPRINTALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ZEROFOOTPRINTALLOW$", "")
        End If

        If bAllowPasscodeviaSMS Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SMSALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SMSALLOW$", "")
        End If

        If bOneTimeThreeCodesAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWTHREECODES$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWTHREECODES$", "")
        End If

        If bAllowPasscodeviaEmail Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAILALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAILALLOW$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EMAILSMTP$", AppEnvironment.sMailHost)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EMAILADMIN$", AppEnvironment.sMailAdmin)

        ' A file named white in the relative images folder acts as the white-background switch.
        ' The relative path resolves against the process's current directory.
        If File.Exists("images\white") Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIWHITEBACKGROUND$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIWHITEBACKGROUND$", "")
        End If

        If AppEnvironment.bRecipientAdminGUI Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIREP$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIREP$", "")
        End If

        ' This one is inverted: the private-mobile box is checked when bPrivateMobileGUI is False.
        If bPrivateMobileGUI Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIPRIVATEMOBILE$", "")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIPRIVATEMOBILE$", "checked")
        End If

        If AppEnvironment.bRadiusAttribGUI Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIRADIUSATTRIBUTES$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIRADIUSATTRIBUTES$", "")
        End If

        If bOffLineAdminGUI Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIOFFLine$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIOFFLine$", "")
        End If

        ' $GUIONETIME$ follows the same bOneTimePreLoadAllowed flag that drives $ALLOWPRELOAD$.
        If bOneTimePreLoadAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIONETIME$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GUIONETIME$", "")
        End If

        If bHelpdesk_Enabled Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPDESKALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPDESKALLOW$", "")
        End If

        If bHelpdesk_Allow_Mobile Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPDESKMOBILEALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPDESKMOBILEALLOW$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAXTMPDAYS$", iHelpdesk_Tmpcode_Max)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DAYSBETWEENLOGON$", iHelpdesk_Days_Between_logon)


        'on posting of any deploy forms, reset Group Deploy settings so as to alter only what is changed in the post:
        Dim bFromGroupUpdate As Boolean
        ' The flag arrives as text and is converted with VB's implicit String-to-Boolean rules.
        ' Text that cannot convert raises an error, the handler resumes at the next statement, and
        ' the flag stays False.
        If nvQuery.Item("fromgroupupdate") IsNot Nothing Then
            bFromGroupUpdate = nvQuery.Item("fromgroupupdate")
        Else
            bFromGroupUpdate = False
        End If


        ' Deploy checkboxes are reset to False first because a browser leaves unchecked boxes out
        ' of the post, so a missing key has to mean off.
        If bFromGroupUpdate Then
            bGroupDeployDefaultICE = False
            bGroupDeployEnable = False
            Dim bUseRealTime As Boolean = False
            Dim bUseThreeCodes As Boolean = False
            bGroupDeployDefaultIncludeWeeKEnds = False
            bGroupDeploySentAtEnrol = False
            bGroupDeployNested = False

            If IsNullOrBlank(nvQuery, "UseRealTime") = False Then
                bUseRealTime = nvQuery.Item("UseRealTime")
            End If
            If IsNullOrBlank(nvQuery, "UseThreeCodes") = False Then
                bUseThreeCodes = nvQuery.Item("UseThreeCodes")
            End If
            If IsNullOrBlank(nvQuery, "DeployInterval") = False Then
                ' The interval is stored even when it is below 5. For example, 3 is kept and only
                ' produces the warning message.
                AppEnvironment.iGroupDeployInterval = nvQuery.Item("DeployInterval")
                If AppEnvironment.iGroupDeployInterval < 5 Then
                    sMessage = "Warning, ""Check For Changes"" is not recommended below 5 minutes"
                End If
            End If

            If IsNullOrBlank(nvQuery, "DeployCheck") = False Then
                ' DeployCheck carries the domain@group value from the hidden field written further
                ' down. The text after the first '@' is the group, so 'corp.local@Sales' gives
                ' Sales. That name is written to the ini file and replaces the whole group list.
                Dim sGroupCheck1 As String = nvQuery.Item("DeployCheck")
                Dim sGroupCheck2 As String = Mid(sGroupCheck1, InStr(sGroupCheck1, "@") + 1)
                mydebug.message("a", "goUPDATECONF.Adding group=" & sGroupCheck2, "")
                inifile.update("GroupDeployGroupName", sGroupCheck2, "")
                sGroupDeployGroupName = sGroupCheck2
            End If

            ' Each call pairs a deploy setting variable with the query key of its form field.
            TryUpdateConfigVariable(iGroupDeployDefaultDays, "DeployDays", False)
            TryUpdateConfigVariable(bGroupDeployEnable, "DeployAllow", False)
            TryUpdateConfigVariable(bGroupDeployNested, "groupdeploynest", False)
            TryUpdateConfigVariable(bGroupDeployDefaultIncludeWeeKEnds, "IncludeWeekEnds", False)
            TryUpdateConfigVariable(bGroupDeploySentAtEnrol, "DeploySendAtEnrol", False)
            TryUpdateConfigVariable(bGroupDeployDefaultICE, "ICEAllow", False)
            TryUpdateConfigVariable(sGroupDeployDefaultSendTo, "GroupDeploySendTo", False)
            TryUpdateConfigVariable(sGroupDeployDefaultMode, "GroupDeployMode", False)

            Dim bDeployError As Boolean
            bDeployError = False
            If bGroupDeployEnable Then
                ' These checks run only when deployment is switched on in the post. A blank mail
                ' host sets an error message here.
                If AppEnvironment.sMailHost = "" Then
                    sMessage = "ERROR, eMail server host needs adding in Config"
                    bDeployError = True
                End If

                If sGroupDeployGroupName = "" AndAlso nvQuery.Item("fromgroupupdate") Is Nothing Then
                    sMessage = "ERROR, you must set a group by pressing the ""Change Group"" button"
                    bDeployError = True
                End If

                If bUseRealTime And bUseThreeCodes Then
                    sMessage = "ERROR, you can not select both Three Codes and Use Real Time"
                End If

                ' The extra options promote a one-time mode: UseRealTime turns ONETIME into
                ' REALTIME, otherwise UseThreeCodes turns it into THREECODES. When both are sent,
                ' REALTIME wins because the second test no longer sees ONETIME.
                If bUseRealTime And sGroupDeployDefaultMode = "ONETIME" Then
                    sGroupDeployDefaultMode = "REALTIME"
                End If
                If bUseThreeCodes And sGroupDeployDefaultMode = "ONETIME" Then
                    sGroupDeployDefaultMode = "THREECODES"
                End If

            End If
        End If

        If bGroupDeployEnable Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DEPLOYALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DEPLOYALLOW$", "")
        End If

        If bGroupDeploySentAtEnrol Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DEPLOYSENDATENROL$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DEPLOYSENDATENROL$", "")
        End If

        If bGroupDeployDefaultICE Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ICEALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ICEALLOW$", "")
        End If

        ' REALTIME and THREECODES are shown below as the one-time radio plus their own ticked box.
        If sGroupDeployDefaultMode = "REALTIME" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "")
        End If

        If sGroupDeployDefaultMode = "THREECODES" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$usethreecodes$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$usethreecodes$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DEPLOYDAYS$", iGroupDeployDefaultDays)

        If bGroupDeployDefaultIncludeWeeKEnds Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$INCLUDEWEEKENDS$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$INCLUDEWEEKENDS$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DEPLOYINTERVAL$", AppEnvironment.iGroupDeployInterval)

        ' Any send-to value other than EMAIL selects the mobile radio.
        If sGroupDeployDefaultSendTo = "EMAIL" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYSENTTOMOBILE$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYSENTTOEMAIL$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYSENTTOMOBILE$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYSENTTOEMAIL$", "")
        End If

        ' Exactly one mode radio is checked. Any mode not listed here, including blank, falls to
        ' the day-code radio.
        If sGroupDeployDefaultMode = "ONETIME" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEONETIME$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USETHREECODES$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEDAY$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODESOFTTOKEN$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEVOICECALL$", "")
        ElseIf sGroupDeployDefaultMode = "REALTIME" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEONETIME$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEDAY$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODESOFTTOKEN$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEVOICECALL$", "")
        ElseIf sGroupDeployDefaultMode = "THREECODES" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEONETIME$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USETHREECODES$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEDAY$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODESOFTTOKEN$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEVOICECALL$", "")
        ElseIf sGroupDeployDefaultMode = "SOFTTOKEN" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEONETIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USETHREECODES$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEDAY$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODESOFTTOKEN$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEVOICECALL$", "")
        ElseIf sGroupDeployDefaultMode = "VOICECALL" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEONETIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USETHREECODES$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEDAY$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODESOFTTOKEN$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEVOICECALL$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEONETIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEREALTIME$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USETHREECODES$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEDAY$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODESOFTTOKEN$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYMODEVOICECALL$", "")
        End If

        If bGroupDeployNested Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYNEST$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPDEPLOYNEST$", "")
        End If

        Dim sGroupList As String = sGroupDeployGroupName

        mydebug.message("a", "goCONFIG.Group list=" & sGroupDeployGroupName, "")

        ' The stored list is comma-separated and empty items are skipped, so 'Sales,,IT' yields
        ' two rows.
        Dim aGroupsD2() As String = Split(sGroupDeployGroupName, ",")
        Dim sGroupd2 As String = ""
        Dim sGroupd3 As String = ""
        For Each sGroupd2 In aGroupsD2
            If sGroupd2 = "" = False Then
                ' Each new row is filled right after it is appended. Earlier rows no longer hold
                ' tokens, so only the new row's $DOMAINNUMBER$ and $GROUP$ are replaced.
                sGroupd3 += sTemplateGroup

                sGroupd3 = secommon.SafeHTMLReplace(sGroupd3, "$DOMAINNUMBER$", sDomainNumber)
                sGroupd3 = secommon.SafeHTMLReplace(sGroupd3, "$GROUP$", sGroupd2)

            End If
        Next

        ' Without groupcheck, the current group list is shown. With groupcheck, the page instead
        ' asks for confirmation of that group and shows its user count.
        If sGroupCheck = "" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATUS$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DEPLOYCHECK$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LABEL1$", "Ldap Group To Monitor")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPLIST$", sGroupd3)
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LABEL1$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUPLIST$", "")

            Dim iUserCount As Integer = 0
            ' Counts come from GetUserCountForGroup for the domain and group named in the query.
            Dim objUserCount = GetUserCountForGroup(sDomainCheck, sGroupCheck)
            iUserCount = objUserCount.Count

            If objUserCount.UnmanagedCount > 0 Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$UNMANAGEUSERS$", " and Unmanage " & objUserCount.UnmanagedCount & " Users")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$UNMANAGEUSERS$", "")
            End If

            ' The status fragment is inserted first so that its $GROUP$ and $USERSTODEPLOY$ tokens
            ' exist for the next two replacements. For example, group Sales with 12 users reads
            ' 'Group Sales Selected, This Will Deploy 12 Users'.
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATUS$", sStatusConstant)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$GROUP$", sGroupCheck)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USERSTODEPLOY$", iUserCount)
            ' The hidden DeployCheck field holds domain@group, which the deploy branch above
            ' splits at the first '@' when the form is posted back. Both halves pass through
            ' secommon.webdisplay first.
            PageHtml = Replace(PageHtml, "$DEPLOYCHECK$", "<input id=""DeployCheck"" type=""hidden"" name=""DeployCheck"" value=""" & secommon.webdisplay(sDomainCheck) & "@" & secommon.webdisplay(sGroupCheck) & """/>")
        End If
        ' Clears any $UNMANAGEUSERS$ token still left, on either branch.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$UNMANAGEUSERS$", "")

        If bPassword_Enabled Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDALLOW$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDALLOW$", "")
        End If

        If bPassword_Expiry_Warning Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDWARNING$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDWARNING$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SERURPASSWORDDAYS$", iPassword_Expiry_Notice)


        ' With secret questions on, the attribute table is left out. Otherwise the three rows are
        ' inserted first and their prompt and attribute tokens are filled after.
        If bUse_Secret_Questions Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECRETQUESTIONALLOW$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ATTRIBUTEHTML$", "")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECRETQUESTIONALLOW$", "")
            PageHtml = Replace(PageHtml, "$ATTRIBUTEHTML$", stemplate_email)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ATTRIBUTE1$", sPassword_Attribute)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPT1$", sPassword_Attribute_Prompt)

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ATTRIBUTE2$", sPassword_Attribute2)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPT2$", sPassword_Attribute2_Prompt)

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ATTRIBUTE3$", sPassword_Attribute3)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PROMPT3$", sPassword_Attribute3_Prompt)

        End If

        If bPassword_Complexity_Lower Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDLOWER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDLOWER$", "")
        End If

        If bPassword_Complexity_Upper Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDUPPER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDUPPER$", "")
        End If

        If bPassword_Complexity_Number Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDNUMBER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDNUMBER$", "")
        End If

        If bPassword_Complexity_Other Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDOTHER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURPASSWORDOTHER$", "")
        End If


        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SERURPASSWORDMINLENGTH$", iPassword_MinLength)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SERURPASSWORDAGE$", iPassword_Age)

        ' LDAP takes precedence over RADIUS when both flags are set. With neither flag set, the
        ' None radio is checked.
        If bAuthUnmanagedUsersLDAP Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSNONE$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSLDAP$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSRADIUS$", "")
        ElseIf bAuthUnmanagedUsersRadius Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSNONE$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSLDAP$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSRADIUS$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSNONE$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSLDAP$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTHUNMANAGEDUSERSRADIUS$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSSERVER1$", sThirdPartyRadiusServer1)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSSERVER2$", sThirdPartyRadiusServer2)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSPORT1$", iThirdPartyRadiusPort1)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSPORT2$", iThirdPartyRadiusPort2)
        ' Both third-party RADIUS secrets are decrypted with AppEnvironment.sKey for display in
        ' the form.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSSECRET1$", _aesCipher.DecryptStrStr(sThirdPartyRadiusSecret1, AppEnvironment.sKey, True))
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSSECRET2$", _aesCipher.DecryptStrStr(sThirdPartyRadiusSecret2, AppEnvironment.sKey, True))
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSTIMEOUT1$", iThirdPartyRadiusTimeout1)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RADIUSTIMEOUT2$", iThirdPartyRadiusTimeout2)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPURL$", sHelpURL)

        If bSecMail_OneTimeAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILONETIMEALLOWED$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILONETIMEALLOWED$", "")
        End If

        If bSecMail_StoreAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILSTOREALLOWED$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILSTOREALLOWED$", "")
        End If

        If bSecMail_RecordedAllowed Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILRECORDEDALLOWED$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILRECORDEDALLOWED$", "")
        End If

        If bSecMail_RecordedAlways Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILRECORDEDALWAYS$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILRECORDEDALWAYS$", "")
        End If

        If bSecMail_PromptPassword Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILPROMPTPASSWORD$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILPROMPTPASSWORD$", "")
        End If

        If bSecMail_PromptMobile Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILPROMPTMOBILE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILPROMPTMOBILE$", "")
        End If

        If AppEnvironment.bSecMail_AuthSenderPasscode Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILAUTHSENDERPASSCODE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILAUTHSENDERPASSCODE$", "")
        End If

        ' $SECURMAILLOWER$ and $SECMAILCOMPLEXITYLOWER$ both follow bSecMail_Complexity_Lower, so
        ' either token name in a template shows the same state.
        If bSecMail_Complexity_Lower Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURMAILLOWER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECURMAILLOWER$", "")
        End If

        If bSecMail_Complexity_Upper Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYUPPER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYUPPER$", "")
        End If

        If bSecMail_Complexity_Lower Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYLOWER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYLOWER$", "")
        End If

        If bSecMail_Complexity_Number Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYNUMBER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYNUMBER$", "")
        End If

        If bSecMail_Complexity_Other Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYOTHER$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILCOMPLEXITYOTHER$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SECMAILMINLENGTH$", iSecMail_MinLength)
        ' Mail time-to-live values come from AppEnvironment rather than from the domain settings
        ' read after getconfig.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAILTIMETOLIVE$", AppEnvironment.iMailTimeToLive)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAILSTOREDTIMETOLIVE$", AppEnvironment.iMailStoredTimeToLive)

        If AppEnvironment.bUseEventlog Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEEVENTLOG$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USEEVENTLOG$", "")
        End If

        If AppEnvironment.bUseSyslog Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USESYSLOG$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USESYSLOG$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SYSLOGSERVERADDRESS$", AppEnvironment.sSyslogServerAddress)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SYSLOGSERVERPORT$", AppEnvironment.sSyslogServerPort)

        ' seldap.remoteldap is called again for this page's domain just before local admin 0 is
        ' read for the ICE flag.
        seldap.remoteldap(sDomainNumber)

        Dim aLocaladmin0 = seldap.GetLocalAdmin0()
        If aLocaladmin0.bIceEnabled Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ICE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ICE$", "")
        End If


        Dim sText As String = "", sTextDisable As String = ""


        ' The ICE enable and disable texts come from the SMS template set rather than the HTML
        ' one.
        sText = secommon.GetMultiDomainTemplate(sSMSTemplate, "smsice.txt", sAdministrator)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ICEENABLEMESSAGETEXT$", sText)

        sTextDisable = secommon.GetMultiDomainTemplate(sSMSTemplate, "smsicedisable.txt", sAdministrator)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ICEDISABLEMESSAGETEXT$", sTextDisable)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LICENSE$", sEnteredLicense)

        If AppEnvironment.bQuotaEnabled Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$QUOTAENABLED$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$QUOTAENABLED$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$QUOTAMAX$", sQuotaMax)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$QUOTAICEMAX$", sQuotaICEMax)

        mydebug.message("a", "goCONFIG.bRESTEnabled = " & AppEnvironment.bRESTEnabled, "")
        ' Covers $ALLOWREST$ in templates other than the REST API section, which filled its own
        ' copy earlier.
        If AppEnvironment.bRESTEnabled Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWREST$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ALLOWREST$", "")
        End If

        ' The filled page becomes $CONTENT$ of the outer config template. $SENONCE$ and
        ' $HELPSECTION$ are replaced after wrapping, so tokens in the outer template are covered
        ' too.
        PageHtml = GetTemplate("config", True).Replace("$CONTENT$", PageHtml)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SENONCE$", sCookieNonce)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPSECTION$", "config")

        ' A page equal to ERROR is not sent; the function simply exits.
        If PageHtml = "ERROR" Then
            Exit Function
        End If

        send_data(PageHtml, "")

        Exit Function

goconfig_error:
        ' Any nonzero error is logged with its description, and execution resumes after the
        ' failing statement. One bad value therefore leaves its tokens unfilled while the rest of
        ' the page is still built and sent.
        If Err.Number Then
            mydebug.message("a", "goCONFIG.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
End Module
