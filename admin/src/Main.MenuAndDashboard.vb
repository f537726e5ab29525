' Renders the admin console's navigation and dashboard HTML by filling placeholder tokens in
' templates and sending the result. The menu builders read shared module state: the role flags
' (full, helpdesk and log admin), the cookie nonce added to every link, and environment switches
' that choose which entries appear. The dashboard gathers a login-count window from the query
' string, builds the stats, chart, log, gateway and service fragments and sends the page. The NAS
' helpers list the RADIUS client files on disk and read each one's display name from its decrypted
' contents.
Imports System.DirectoryServices
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Web.Script.Serialization
Imports adminAPI
Imports FENDANIX.SMS.Tools.Utils
Imports HtmlAgilityPack
Imports Microsoft.Win32
Imports lorvilin
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Collections.Specialized

Partial Module Main


#Region "Common Functions"

    ''' <summary>
    ''' Fills $MENU0$ to $MENU5$ in sHTML with tab links; the tab whose key equals sSelected gets
    ''' class "selected". Every link carries the cookie nonce as senonce. Any runtime error is
    ''' logged and execution resumes at the next statement, so the function still returns the HTML
    ''' built so far.
    ''' </summary>
    Private Function menubar(ByVal sHTML As String, ByVal sSelected As String) As String
        On Error GoTo oops

        Dim sConfig As String = ""
        Dim sRadius As String = ""
        Dim sRecipients As String = ""
        Dim sUsers As String = ""
        Dim sReport As String = ""
        Dim sLog As String = ""
        Dim sAlert As String = ""

        Dim sResourceSelect As String = ""
        Dim sMulti As String = ""
        Dim sLogSelect As String = ""
        Dim sAlertSelect As String = ""
        Dim sDomainAdminSelect As String = ""

        mydebug.message("a", "menubar.selected=" & sSelected, "")
        If (sSelected = "config") Then
            sConfig = "<a href=""/secadmin/?action=CONFIG&senonce=" & sCookieNonce & """ class=""selected"" ><span>Config</span></a>"
        Else
            sConfig = "<a href=""/secadmin/?action=CONFIG&senonce=" & sCookieNonce & """><span>Config</span></a>"
        End If
        ' sResourceSelect, sMulti, sLogSelect, sAlertSelect and sDomainAdminSelect are only ever
        ' set to empty strings. Where one fills a slot, that tab renders as nothing.
        sResourceSelect = ""
        If (sSelected = "radius") Then
            sRadius = "<a href=""/secadmin/?action=RADIUS&senonce=" & sCookieNonce & """ class=""selected"" ><span>Radius</span></a>"
        Else
            sRadius = "<a href=""/secadmin/?action=RADIUS&senonce=" & sCookieNonce & """><span>Radius</span></a>"
        End If

        sMulti = ""
        If (sSelected = "securmail") Then
            sRecipients = "<a href=""/secadmin/?action=RECIPIENTS&senonce=" & sCookieNonce & """ class=""selected"" ><span>SecurMail</span></a>"
        Else
            sRecipients = "<a href=""/secadmin/?action=RECIPIENTS&senonce=" & sCookieNonce & """><span>SecurMail</span></a>"
        End If

        sDomainAdminSelect = ""
        If (sSelected = "user") Then
            sUsers = "<a href=""/secadmin/?action=MENUUSER&senonce=" & sCookieNonce & """ class=""selected"" ><span>Users</span></a>"
        Else
            sUsers = "<a href=""/secadmin/?action=MENUUSER&senonce=" & sCookieNonce & """><span>Users</span></a>"
        End If

        sLogSelect = ""
        If (sSelected = "log") Then
            sLog = "<a href=""/secadmin/?action=MENULOG&senonce=" & sCookieNonce & """ class=""selected"" ><span>Log Viewer</span></a>"
        Else
            sLog = "<a href=""/secadmin/?action=MENULOG&senonce=" & sCookieNonce & """><span>Log Viewer</span></a>"
        End If

        If (sSelected = "report") Then
            sReport = "<a href=""/secadmin/?action=MENUREPORT&senonce=" & sCookieNonce & """ class=""selected"" ><span>Reporting</span></a>"
        Else
            sReport = "<a href=""/secadmin/?action=MENUREPORT&senonce=" & sCookieNonce & """><span>Reporting</span></a>"
        End If

        sAlertSelect = ""
        If (sSelected = "alert") Then
            sAlert = "<a href=""/secadmin/?action=MENUALERT&senonce=" & sCookieNonce & """ class=""selected"" ><span>Alerting</span></a>"
        Else
            sAlert = "<a href=""/secadmin/?action=MENUALERT&senonce=" & sCookieNonce & """><span>Alerting</span></a>"
        End If

        sDomainAdminSelect = ""

        'put the menu into the HTML
        If bFullAdmin Then
            mydebug.message("a", "menubar.setting up for full admin", "")
            sHTML = Replace(sHTML, "$MENU0$", sConfig)
            sHTML = Replace(sHTML, "$MENU1$", sRadius)
            sHTML = Replace(sHTML, "$MENU2$", sRecipients)
            sHTML = Replace(sHTML, "$MENU3$", sUsers)
            sHTML = Replace(sHTML, "$MENU4$", sReport)
            sHTML = Replace(sHTML, "$MENU5$", sAlert)
        Else
            If bHelpDeskAdmin Then
                If AppEnvironment.bSAASEnabled AndAlso AppEnvironment.bSAASConFigAllow Then
                    sHTML = Replace(sHTML, "$MENU0$", sConfig)
                    sHTML = Replace(sHTML, "$MENU1$", sRecipients)
                    sHTML = Replace(sHTML, "$MENU2$", sUsers)
                    sHTML = Replace(sHTML, "$MENU3$", sReport)
                    sHTML = Replace(sHTML, "$MENU4$", sDomainAdminSelect)
                Else
                    sHTML = Replace(sHTML, "$MENU0$", sResourceSelect)
                    sHTML = Replace(sHTML, "$MENU1$", sRecipients)
                    sHTML = Replace(sHTML, "$MENU2$", sUsers)
                    sHTML = Replace(sHTML, "$MENU3$", sReport)
                    sHTML = Replace(sHTML, "$MENU4$", sDomainAdminSelect)
                End If
            Else
                If bLogAdmin Then
                    sHTML = Replace(sHTML, "$MENU0$", sResourceSelect)
                    sHTML = Replace(sHTML, "$MENU1$", sRecipients)
                    sHTML = Replace(sHTML, "$MENU2$", sUsers)
                    sHTML = Replace(sHTML, "$MENU3$", sLog)
                    sHTML = Replace(sHTML, "$MENU4$", sAlert)
                Else
                    sHTML = Replace(sHTML, "$MENU0$", sConfig)
                    sHTML = Replace(sHTML, "$MENU1$", sRadius)
                    sHTML = Replace(sHTML, "$MENU2$", sUsers)
                    sHTML = Replace(sHTML, "$MENU3$", sLog)
                    sHTML = Replace(sHTML, "$MENU4$", sAlert)
                End If
            End If
        End If

        Dim sBaseAddress = sRequestURL
        If Not AppEnvironment.bLocalAdminAllowHTTPS Then
            If InStr(sBaseAddress, "https") Then
                sBaseAddress = Replace(sBaseAddress, "https", "http")
            End If
        End If
        sHTML = SECommon.SafeHTMLReplace(sHTML, "$HELPURL$", sBaseAddress)

        menubar = sHTML
        Exit Function
oops:
        mydebug.message("a", "menubar.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End Function

    ''' <summary>
    ''' Builds the sidebar from the nav_item and nav_subitem templates, one entry per menu item the
    ''' current role may see. All entries are joined into $MENUITEMS$. Errors are logged and skipped
    ''' like in menubar, so a failed step leaves its part out without stopping the page.
    ''' </summary>
    Private Function ConstructMenu(ByVal sHTML As String, ByVal sSelected As String) As String
        On Error GoTo oops

        Dim sMenuItem As String = SECommon.GetMultiDomainTemplate(sTemplate, "shared\nav_item.html", sAdministrator)
        Dim sMenuSubItem As String = SECommon.GetMultiDomainTemplate(sTemplate, "shared\nav_subitem.html", sAdministrator)
        Dim sMenuItems As String = ""
        mydebug.message("a", "ConstructMenu.bSecurMailAllowed = " & CStr(bSecurMailAllowed), "")
        mydebug.message("a", "ConstructMenu.bSecurPasswordAllowed = " & CStr(bSecurPasswordAllowed), "")
        mydebug.message("a", "ConstructMenu.bSecurICEAllowed = " & CStr(bSecurICEAllowed), "")

        'build up as we'll use the menu for a few things
        Dim lMenuItems As New List(Of SEMenuItem) From {
            New SEMenuItem() With {.Text = "Dashboard", .InternalName = "dashboard", .ActionName = "DASHBOARD", .Icon = "se-home", .HelpdeskWithConfig = True, .Helpdesk = True, .Log = False, .Config = False},
            New SEMenuItem() With {.Text = If(AppEnvironment.bSAASEnabled, "Customers", "Domains"), .InternalName = If(AppEnvironment.bSAASEnabled, "customers", "domains"), .ActionName = If(AppEnvironment.bSAASEnabled, "CUSTOMERS", "DOMAINS"), .Icon = "se-database"},
            New SEMenuItem() With {
                .Text = "Config",
                .InternalName = "config",
                .ActionName = "CONFIG",
                .Icon = "se-config",
                .SubItems = New List(Of SEMenuSubItem) From {
                    New SEMenuSubItem() With {.Text = "Licence", .ParentAction = "CONFIG", .SectionName = "LICENCE"},
                    New SEMenuSubItem() With {.Text = "Authentication Types", .ParentAction = "CONFIG", .SectionName = "TOKENTYPES", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Temp and Static Code", .ParentAction = "CONFIG", .SectionName = "TMPCODE", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "PIN Management", .ParentAction = "CONFIG", .SectionName = "PIN", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Mobile Number", .ParentAction = "CONFIG", .SectionName = "MOBILE", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Direct Password Control", .ParentAction = "CONFIG", .SectionName = "INTEGRATED", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Account Lockout", .ParentAction = "CONFIG", .SectionName = "LOCKOUT", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Emergency Helpdesk", .ParentAction = "CONFIG", .SectionName = "HELPDESK", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "SecurMail", .ParentAction = "CONFIG", .SectionName = "SECURMAIL"},
                    New SEMenuSubItem() With {.Text = "Migration", .ParentAction = "CONFIG", .SectionName = "MIGRATE", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Group Deployment", .ParentAction = "CONFIG", .SectionName = "DEPLOY", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Logging", .ParentAction = "CONFIG", .SectionName = "LOGGING"},
                    New SEMenuSubItem() With {.Text = "Rest API", .ParentAction = "CONFIG", .SectionName = "RESTAPI"},
                    New SEMenuSubItem() With {.Text = "Misc GUI Settings", .ParentAction = "CONFIG", .SectionName = "GUI", .MultiDomain = True},
                    New SEMenuSubItem() With {.Text = "Email Settings", .ParentAction = "CONFIG", .SectionName = "EMAIL"},
                    New SEMenuSubItem() With {.Text = "External URLs", .ParentAction = "CONFIG", .SectionName = "URL"}
                },
                .HelpdeskWithConfig = True,
                .Config = True
            },
            New SEMenuItem() With {.Text = "Gateways", .InternalName = "gateways", .ActionName = "gateways", .Icon = "se-gate", .HelpdeskWithConfig = False, .Config = True},
            New SEMenuItem() With {.Text = "Radius", .InternalName = "radius", .ActionName = "RADIUS", .Icon = "se-radius", .Config = True},
            New SEMenuItem() With {.Text = "Users", .InternalName = "users", .ActionName = "MENUUSER", .Icon = "se-users", .HelpdeskWithConfig = True, .Helpdesk = True},
            New SEMenuItem() With {.Text = "NFC", .InternalName = "nfc", .ActionName = "nfc", .Icon = "se-nfc", .HelpdeskWithConfig = False, .Config = True},
            New SEMenuItem() With {.Text = "Log Viewer", .InternalName = "log", .ActionName = "MENULOG", .Icon = "se-log", .HelpdeskWithConfig = True, .Helpdesk = True, .Log = True, .Config = True},
            New SEMenuItem() With {.Text = "Reporting", .InternalName = "report", .ActionName = "MENUREPORT", .Icon = "se-reporting", .HelpdeskWithConfig = True, .Helpdesk = True},
            New SEMenuItem() With {.Text = "Alerting", .InternalName = "alert", .ActionName = "MENUALERT", .Icon = "se-alerting", .Config = True},
            New SEMenuItem() With {.Text = "SecurMail", .InternalName = "securmail", .ActionName = "RECIPIENTS", .Icon = "se-securmail", .Helpdesk = True, .Disabled = Not bSecurMailAllowed},
            New SEMenuItem() With {.Text = "SecurPassword", .InternalName = "password", .ActionName = "PASSWORD", .Icon = "se-password", .Helpdesk = True, .HelpdeskWithConfig = True, .Config = True, .Disabled = Not bSecurPasswordAllowed},
            New SEMenuItem() With {.Text = "SecurICE", .InternalName = "ice", .ActionName = "ICE", .Icon = "se-ice", .HelpdeskWithConfig = False, .Config = True, .Disabled = Not bSecurICEAllowed}
        }
        ' The wizard entry goes first, at index 0, and none of the role flags are set on it here.
        If bRunWizard Then
            lMenuItems.Insert(0, New SEMenuItem() With {.Text = "Initial Setup Wizard", .InternalName = "wizard", .ActionName = "WIZARD", .Icon = "wizard"})
        End If

        ' Role filtering picks one flag per role. Full admins see every item. Helpdesk admins need
        ' HelpdeskWithConfig when CSP and SaaS config are both enabled, and Helpdesk otherwise.
        ' Log admins need Log, and of the items listed, only Log Viewer sets it to True. All other
        ' admins need Config.
        For Each mi As SEMenuItem In lMenuItems
            If bFullAdmin Then
                'do nothing, they can see everything
            ElseIf bHelpDeskAdmin Then
                If AppEnvironment.bCSPEnabled AndAlso AppEnvironment.bSAASConFigAllow Then
                    If mi.HelpdeskWithConfig = False Then
                        Continue For
                    End If
                Else
                    If mi.Helpdesk = False Then
                        Continue For
                    End If
                End If
            ElseIf bLogAdmin Then
                If mi.Log = False Then
                    Continue For
                End If
            Else
                If mi.Config = False Then
                    Continue For
                End If
            End If


            ' This match is case-sensitive, so sSelected must be given in lowercase, like the
            ' InternalName values such as "users" or "log".
            If mi.InternalName = sSelected Then
                mi.Selected = True
            End If

            Dim subMenu As String = ""
            ' Sub-items are emitted as a nested list only when the item has at least one. Of the
            ' items listed, only Config has any.
            If Not mi.SubItems Is Nothing AndAlso mi.SubItems.Count > 0 Then
                subMenu = "<ul class=""sub-menu"">"
                For Each msm As SEMenuSubItem In mi.SubItems
                    ' Under the same CSP plus SaaS-config condition used for helpdesk filtering
                    ' above, helpdesk admins see only the sub-items marked MultiDomain. Licence,
                    ' SecurMail, Logging, Rest API, Email Settings and External URLs are therefore
                    ' dropped.
                    If bHelpDeskAdmin AndAlso AppEnvironment.bCSPEnabled AndAlso AppEnvironment.bSAASConFigAllow Then
                        If Not msm.MultiDomain Then
                            Continue For
                        End If
                    End If
                    Dim sSelectedItem = ""
                    ' A sub-item is marked active only while the Config page is shown and
                    ' sCurrentConfig names its section, compared without regard to case. For
                    ' example, sSelected "config" with sCurrentConfig "pin" activates PIN
                    ' Management.
                    If sSelected.ToLower = "config" AndAlso sCurrentConfig.ToLower = msm.SectionName.ToLower Then
                        sSelectedItem = "active"
                    End If

                    subMenu &= sMenuSubItem.Replace("$$TEXT$$", msm.Text).Replace("$$LINK$$", msm.Link).Replace("$SELECTED$", sSelectedItem)
                Next
                subMenu &= "</ul>"
            End If


            ' Substitutes link, text, icon, CSS class and sub-menu into the item template. A
            ' template with no $$SUBMENU$$ token simply ignores the sub-menu.
            sMenuItems &= sMenuItem.Replace("$$LINK$$", mi.Link).Replace("$$TEXT$$", mi.Text).Replace("$$ICON$$", mi.Icon).Replace("$$CLASS$$", mi.CssClass).Replace("$$SUBMENU$$", subMenu)

        Next

        mydebug.message("a", "ConstructMenu.selected=" & sSelected, "")
        sHTML = sHTML.Replace("$MENUITEMS$", sMenuItems)

        ConstructMenu = sHTML
        Exit Function
oops:
        mydebug.message("a", "ConstructMenu.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End Function

    ''' <summary>
    ''' Each file in the RADIUS\NAS data folder stands for one client, and its file name is the
    ''' client's IP address. The loop emits one table row per file with a checkbox, the stored name,
    ''' the IP and a Copy button. The row whose IP equals sSelectedNAS gets class "selected".
    ''' </summary>
    Private Function naslist(ByVal sHTML As String, Optional sSelectedNAS As String = "") As String
        On Error GoTo oops

        Dim sNAS As String = ""
        Dim sNASList As String = ""
        Dim aFiles() As String
        aFiles = Directory.GetFiles(AppEnvironment.sDirData & "\RADIUS\NAS\")
        Dim sFile As String
        Dim sIPAddress As String
        Dim sSelected As String

        For Each sFile In aFiles
            sSelected = ""
            ' GetFileName strips the folder, leaving only the file name, which is the value used
            ' as the IP throughout the row.
            sIPAddress = Path.GetFileName(sFile)
            mydebug.message("a", "naslist.NAS Found " & sIPAddress, "")
            If sIPAddress = sSelectedNAS Then
                sSelected = "selected"
            End If
            sNASList &= "<tr class=""" & sSelected & """><td><div class=""checkbox""><label><input type=""checkbox"" name=""selected-nas"" value=""" & sIPAddress & """/><span></span></label></div></td><td>" & getnasname(sIPAddress) & "</td><td><span class=""ip-address"">" & sIPAddress & "</span></td><td><input type=""button"" class=""btn btn-primary btn-xs btnRadiusCopy"" value=""Copy""/></td></tr>"
        Next

        sHTML = Replace(sHTML, "$NASLIST$", sNASList)

        naslist = sHTML
        Exit Function
oops:
        mydebug.message("a", "naslist.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End Function

    ''' <summary>
    ''' Reads the client file, decrypts it with the application key and splits it into CRLF lines.
    ''' It returns the value after the first "=" on a NASNAME line, or "" when no such line is
    ''' scanned.
    ''' </summary>
    Private Function getnasname(ByRef sIPAddress As String) As String
        Dim sNas As String
        Dim sPath As String
        Dim aLines() As String
        Dim i As Integer
        Dim sBuffer As String

        sPath = AppEnvironment.sDirData & "\RADIUS\NAS\" & sIPAddress
        sBuffer = getfile(sPath)

        sNas = oCrypt.Decrypt(sBuffer, AppEnvironment.sKey)
        mydebug.message("a", "getnasname.read client file for " & sIPAddress, "")

        aLines = Split(sNas, vbCrLf)


        getnasname = ""
        ' Only indexes 2 to UBound-1 are scanned, so the first two lines and the last line are
        ' never read as settings. If several NASNAME lines appear, the last one wins.
        For i = 2 To UBound(aLines) - 1
            If Not String.IsNullOrWhiteSpace(aLines(i)) Then
                ' The key is the text before the first "=". For "NASNAME=Core VPN" the key is
                ' "NASNAME" and the returned value is "Core VPN".
                If Left(aLines(i), InStr(aLines(i), "=") - 1) = "NASNAME" Then
                    getnasname = Mid(aLines(i), InStr(aLines(i), "=") + 1)
                End If
            End If
        Next

    End Function

#End Region

#Region "Dashboard"
    ''' <summary>
    ''' Renders the full dashboard page. Access is limited to full and helpdesk admins; everyone
    ''' else gets an error page and nothing else is built.
    ''' </summary>
    Private Sub goDashboard()
        On Error GoTo oops

        Dim sContent As String
        Dim arrStats As ArrayList
        Dim iDays As Integer
        Dim lstats As LoginStats
        mydebug.message("a", "goDashboard.Called", "")

        If bFullAdmin Or bHelpDeskAdmin Then
            mydebug.message("a", "goDashboard.dashboard is allowed", "")
        Else
            mydebug.message("a", "goDashboard.dashboard is blocked sending error", "")
            Senderror("You do not have access to this page", False)
            Exit Sub
        End If


        ' The chart window defaults to 7 days. A chart-days query value is converted to Integer
        ' and capped at 1000, and no lower limit is applied.
        iDays = 7
        If Not IsNullOrBlank(nvQuery, "chart-days") Then
            iDays = nvQuery.Item("chart-days")
        End If
        If iDays > 1000 Then iDays = 1000


        sContent = SECommon.GetMultiDomainTemplate(sTemplate, "dashboard\dashboard.html", sAdministrator)
        sContent = sContent.Replace("$LOG$", GetDashboardLogHTML(False))
        lstats = getLoginStats(iDays)
        arrStats = getDashboardLoginStatsHTML(lstats)
        ' getDashboardLoginStatsHTML returns the stats fragment at index 0 and the chart fragment
        ' at index 1, so these two lines depend on that order.
        sContent = sContent.Replace("$LOGINSTATS$", arrStats.Item(0))
        sContent = sContent.Replace("$LOGINCHART$", arrStats.Item(1))
        sContent = sContent.Replace("$GATEWAYSTATUS$", getDashboardGatewayHTML(False))
        sContent = sContent.Replace("$SERVICESTATUS$", getDashboardServicesHTML(False, ""))

        ' $DAYS$ is replaced after all fragments are inserted, so the token also resolves inside
        ' the chart and stats fragments.
        sContent = SECommon.SafeHTMLReplace(sContent, "$DAYS$", iDays)

        ' The dashboard content is wrapped in the shared page template through its $CONTENT$ token
        ' before it is sent.
        PageHtml = GetTemplate("dashboard", True)
        PageHtml = PageHtml.Replace("$CONTENT$", sContent)

        send_data(PageHtml, "")

        Exit Sub

oops:
        mydebug.message("a", "goDashboard.---------- WARNING ERROR " & Err.Description, "")
        Resume Next

    End Sub

    ''' <summary>
    ''' The AJAX counterpart of the dashboard stats: it recomputes the stats and chart for the
    ''' requested window and returns both as a JSON object with "stats" and "chart" fields. The
    ''' chart-days handling matches goDashboard: default 7, capped at 1000.
    ''' </summary>
    Private Sub getDashboardLoginStatsAsJSON()
        Dim sJson As String = ""
        Dim arrStats As ArrayList
        Dim lstats As LoginStats
        Dim iDays As Integer

        iDays = 7
        If Not IsNullOrBlank(nvQuery, "chart-days") Then
            iDays = nvQuery.Item("chart-days")
        End If
        If iDays > 1000 Then iDays = 1000

        lstats = getLoginStats(iDays)
        arrStats = getDashboardLoginStatsHTML(lstats)
        ' Only the chart fragment gets $DAYS$ here, because the page-level replace that
        ' goDashboard relies on does not happen on this path.
        arrStats(1) = SECommon.SafeHTMLReplace(arrStats(1), "$DAYS$", iDays)

        ' Both fragments are URL-encoded so that their quotes and line breaks cannot break the
        ' hand-built JSON string. The client has to decode them.
        sJson = "{""stats"":""" & seURLEncode(arrStats(0)) & """, ""chart"": """ & seURLEncode(arrStats(1)) & """}"

        Call send_ajax_data(sJson)
    End Sub

    ''' <summary>
    ''' Builds the recent-log panel from the log template. It passes 10 and the UserID and Message
    ''' columns to GetLogHTML and fills the nonce for the panel's links. With bAjax it also sends
    ''' the HTML as an AJAX reply, and it returns the HTML either way.
    ''' </summary>
    Private Function GetDashboardLogHTML(Optional ByVal bAjax As Boolean = False) As String

        Dim sHtml As String

        sHtml = SECommon.GetMultiDomainTemplate(sTemplate, "dashboard\log.html", sAdministrator)

        sHtml = sHtml.Replace("$LOGTABLE$", GetLogHTML(10, "", {"UserID", "Message"}))

        sHtml = sHtml.Replace("$SENONCE$", sCookieNonce)

        If bAjax Then
            send_ajax_data(sHtml)
        End If

        Return sHtml

    End Function

    ''' <summary>
    ''' Returns a two-element list: the stats panel HTML at index 0 and the chart HTML at index 1.
    ''' The stats panel holds success and failure totals plus a table of logins per authentication
    ''' method. The chart gets the day labels and the daily success and failure series from stats.
    ''' </summary>
    Private Function getDashboardLoginStatsHTML(ByRef stats As LoginStats) As ArrayList

        Dim arrRet As New ArrayList
        Dim sStatsHtml, sChartHtml, sTmp As String

        sStatsHtml = SECommon.GetMultiDomainTemplate(sTemplate, "dashboard\stats.html", sAdministrator)

        sStatsHtml = sStatsHtml.Replace("$TOTALSUCCESSFUL$", stats.TotalSuccessful)
        sStatsHtml = sStatsHtml.Replace("$TOTALFAILED$", stats.TotalFailed)

        sTmp = "<table class=""table""><thead><tr><th>One Time Code</th><th>Soft Token Code</th><th>Voice Call</th><th>Yubikey</th>"
        ' The Day, Temp and Static Code columns are optional. Each header and its cell are guarded
        ' by the same flag, so the header and data rows always have the same number of columns.
        ' With day codes and static codes on and temp codes off, the table has 6 columns.
        If envm.bEnrolDayCode Then sTmp &= "<th>Day Code</th>"
        If envm.bTmpCodeAllowed Then sTmp &= "<th>Temp Code</th>"
        If envm.bStaticCodeAllowed Then sTmp &= "<th>Static Code</th>"
        sTmp &= ("</tr></thead><tbody><tr><td>" & stats.OneTimeLogins & "</td><td>" & stats.SoftTokenLogins & "</td><td>" & stats.VoiceLogins & "</td><td>" & stats.YubikeyLogins & "</td>")
        If envm.bEnrolDayCode = True Then sTmp &= "<td>" & stats.DayLogins & "</td>"
        If envm.bTmpCodeAllowed = True Then sTmp &= "<td>" & stats.TempLogins & "</td>"
        If envm.bStaticCodeAllowed = True Then sTmp &= "<td>" & stats.StaticLogins & "</td>"
        sTmp &= "</tr></tbody></table>"

        sStatsHtml = sStatsHtml.Replace("$AUTHTABLE$", sTmp)
        arrRet.Add(sStatsHtml)

        sChartHtml = SECommon.GetMultiDomainTemplate(sTemplate, "dashboard\chart.html", sAdministrator)

        sChartHtml = SECommon.SafeHTMLReplace(sChartHtml, "$SERVERNAME$", sServerName)

        'feed the data into the charts
        sChartHtml = Replace(sChartHtml, "$LOGINDAYS$", stats.DayString)
        ' The series strings are inserted as they are, with no HTML-safe replace, so their format
        ' must already be what the chart template's script expects.
        sChartHtml = Replace(sChartHtml, "$LOGINSUCCESSFUL$", stats.SuccessfulByDay)
        sChartHtml = Replace(sChartHtml, "$LOGINFAILED$", stats.FailedByDay)

        arrRet.Add(sChartHtml)

        Return arrRet

    End Function

#End Region

End Module
