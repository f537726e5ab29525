' Builds the admin dashboard's HTML status fragments for messaging gateways, background services
' and LDAP domain connections. Each builder fills a template file or a row pattern by replacing
' $NAME$-style placeholders and passes the result to send_ajax_data when an AJAX reply is wanted.
' The gateway and service builders give Services a new mydebug and call Services.init before
' asking any gateway or service for its status, so that setup must stay ahead of the status calls.
' AddIconToStatus turns gateway status text into indicator markup, and GetServiceStatusDetails
' maps service states to icon classes. The domain builder tests up to two LDAP servers per domain
' and flags the active one.
Imports System.Reflection
Imports System.Net.Mail
Imports System.Web
Imports FENDANIX.SMS.SmppClient
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.VisualBasic.CallType
Imports SerialNET
Imports System.Management
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports HtmlAgilityPack
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.ServiceProcess

Partial Module Main

#Region "html stuff"
    ''' <summary>
    ''' Loads the gateways template, reads the gateway ini, then adds one table row per handler: SMS
    ''' first, then Voice, then Push. The shared Handler.bConfig flag is set before ReadGatewayIni
    ''' runs and is not reset here. The filled template is both returned and, when bAjax is set,
    ''' sent.
    ''' </summary>
    Private Function getDashboardGatewayHTML(Optional bAjax As Boolean = False) As String
        getDashboardGatewayHTML = secommon.GetMultiDomainTemplate(sTemplate, "dashboard\gateways.html", sAdministrator)

        Services.mydebug = New mydebug
        Services.init()
        Dim cGateway As New gatewayadmin()
        Handler.bConfig = True
        cGateway.ReadGatewayIni()
        Dim sTableHtml As String = ""

        For Each ph As Handler In cGateway.HandlerListSMS

            ' Only SMS rows get " SMS" added after the handler description.
            sTableHtml &= "<tr><td>SMS</td><td>" & ph.desc & " SMS</td><td>"
            sTableHtml &= AddIconToStatus(GetGatewayStatusForDisplay(cGateway.GetStatus(ph)))
            sTableHtml &= "</td></tr>"
        Next

        For Each ph As Handler In cGateway.HandlerListVoice

            sTableHtml &= "<tr><td>Voice</td><td>" & ph.desc & "</td><td>"
            sTableHtml &= AddIconToStatus(GetGatewayStatusForDisplay(cGateway.GetStatus(ph)))
            sTableHtml &= "</td></tr>"
        Next

        For Each ph As Handler In cGateway.HandlerListPush

            sTableHtml &= "<tr><td>Push</td><td>" & ph.desc & "</td><td>"
            sTableHtml &= AddIconToStatus(GetGatewayStatusForDisplay(cGateway.GetStatus(ph)))
            sTableHtml &= "</td></tr>"
        Next

        ' Plain Replace is used here so the row markup goes in as-is. $SENONCE$ receives the
        ' cookie nonce.
        getDashboardGatewayHTML = getDashboardGatewayHTML.Replace("$GATEWAYS$", sTableHtml)
        getDashboardGatewayHTML = getDashboardGatewayHTML.Replace("$SENONCE$", sCookieNonce)

        If bAjax Then
            send_ajax_data(getDashboardGatewayHTML)
        End If

    End Function

    ''' <summary>
    ''' Matching ignores case and outer whitespace, but the original text is what gets wrapped. For
    ''' example " Ready " gets the success checkmark around " Ready ". Any status not listed comes
    ''' back unchanged with no icon.
    ''' </summary>
    Public Function AddIconToStatus(ByVal status As String) As String

        Select Case status.ToLower().Trim()
            Case "initialising...", "please wait..." : status = "<div class=""col-fluid""><span class=""se-indicator warning icon-clock""></span></div> <div class=""col-fluid"">" + status + "</div>"
            Case "not ready", "unknown", "service not running" : status = "<div class=""col-fluid""><span class=""se-indicator failed icon-cross""></span></div> <div class=""col-fluid"">" + status + "</div>"
            Case "ready" : status = "<div class=""col-fluid""><span class=""se-indicator success icon-checkmark""></span></div> <div class=""col-fluid"">" + status + "</div>"
            Case "disabled" : status = "<div class=""col-fluid""><span class=""se-indicator default icon-cross""></span></div> <div class=""col-fluid"">" + status + "</div>"
        End Select

        Return status

    End Function

    ''' <summary>
    ''' Only full admins get the services panel. Anyone else gets an empty string, and with bAjax an
    ''' empty AJAX reply, so the caller still receives a response.
    ''' </summary>
    Private Function getDashboardServicesHTML(Optional ByVal bAjax As Boolean = False, Optional ByVal sMessage As String = "") As String

        If bFullAdmin = True Then
            getDashboardServicesHTML = secommon.GetMultiDomainTemplate(sTemplate, "dashboard\services.html", sAdministrator)

            Services.mydebug = New mydebug
            Services.init()

            Dim statDetailsBatch As New StatusDetails
            Dim statDetailsRadius As New StatusDetails
            Dim statDetailsWebSMS As New StatusDetails

            'BATCH SERVICE 
            statDetailsBatch = GetServiceStatusDetails(Services.batch.GetStatus())
            ' Each service fills a text placeholder and an icon placeholder. For example "Running"
            ' puts "Running" and "success icon-checkmark" into the template.
            getDashboardServicesHTML = secommon.SafeHTMLReplace(getDashboardServicesHTML, "$BATCHSERVICETEXT$", statDetailsBatch.sDisplayName)
            getDashboardServicesHTML = secommon.SafeHTMLReplace(getDashboardServicesHTML, "$BATCHSERVICEICON$", statDetailsBatch.sIconClass)

            'RADIUS SERVICE 
            statDetailsRadius = GetServiceStatusDetails(Services.radius.GetStatus())
            getDashboardServicesHTML = secommon.SafeHTMLReplace(getDashboardServicesHTML, "$RADIUSSERVICETEXT$", statDetailsRadius.sDisplayName)
            getDashboardServicesHTML = secommon.SafeHTMLReplace(getDashboardServicesHTML, "$RADIUSSERVICEICON$", statDetailsRadius.sIconClass)

            'WEBSMS SERVICE 
            statDetailsWebSMS = GetServiceStatusDetails(Services.websms.GetStatus())
            getDashboardServicesHTML = secommon.SafeHTMLReplace(getDashboardServicesHTML, "$WEBSMSSERVICETEXT$", statDetailsWebSMS.sDisplayName)
            getDashboardServicesHTML = secommon.SafeHTMLReplace(getDashboardServicesHTML, "$WEBSMSSERVICEICON$", statDetailsWebSMS.sIconClass)

            ' With the default empty sMessage, the $MESSAGE$ placeholder is cleared.
            getDashboardServicesHTML = secommon.SafeHTMLReplace(getDashboardServicesHTML, "$MESSAGE$", sMessage)

            If bAjax Then
                send_ajax_data(getDashboardServicesHTML)
            End If

        Else
            If bAjax Then
                Dim sline As String = ""
                send_ajax_data(sline)
            End If

            Return ""
        End If

    End Function

    ''' <summary>
    ''' Builds one table row per domain with a pass or fail line for each configured LDAP server.
    ''' The rows are always sent as AJAX data, whatever bAjax is.
    ''' </summary>
    Private Sub GetDomainStatus(Optional bAjax As Boolean = False)
        Dim cadmin As New domainadmin()

        'get all the domains
        Dim sortedDomains As SortedDictionary(Of String, String) = cadmin.GetDomains(False)
        Dim LdapTypes As Hashtable = inifile.GetValuesForAllDomains("LdapType")
        Dim basedomain As String = "<tr><td><p>$NAME$</p></td><td><p>$TYPE$</p></td><td>$STATUS$</td></tr>"
        Dim maindomain As String = ""

        For Each kvp As KeyValuePair(Of String, String) In sortedDomains

            Dim domainHtml As String = ""
            Dim sDomainNumber As String = ""
            Dim sLdapServer As String = ""
            Dim sActive As String = ""
            Dim sAdminStatus As String = ""
            Dim sDomainType As String = ""
            Dim sStatus As String = ""

            ' A limited admin sees only their own domain. Helpdesk domain number "1" is compared
            ' with the empty key and any other number with the key itself. Every non-matching
            ' domain is skipped and logged.
            If Not bFullAdmin Then

                'limited admin, so only show the relevant domain
                sDomainNumber = ""
                If sHelpdeskAdmin_DomainNumber = "1" Then
                    sDomainNumber = ""
                Else
                    sDomainNumber = sHelpdeskAdmin_DomainNumber
                End If

                If Not sDomainNumber = kvp.Key Then
                    mydebug.message("a", "GetDomainStatus.sHelpdeskAdmin_DomainNumber " & sDomainNumber & " != " & kvp.Key, "")
                    Continue For
                End If
            End If

            ' Ini values are keyed by domain key plus "LdapType". For example key "2" looks up
            ' "2LdapType", and the empty key looks up "LdapType".
            Dim sLdapType As String = LdapTypes(kvp.Key & "LdapType")

            ' remoteldap loads this domain's settings into seldap's shared fields, which the lines
            ' below read, so it must run first for each domain.
            seldap.remoteldap(kvp.Key)
            Dim sCurrentServer As String = seldap.sLdapServer1
            Dim sActiveServer As String = seldap.sLdapActiveServer

            mydebug.message("a", "GetDomainStatus.Domain Number = " & kvp.Key, "")
            mydebug.message("a", "GetDomainStatus.Domain Name = " & kvp.Value, "")
            mydebug.message("a", "GetDomainStatus.sActiveServer = " & sActiveServer, "")

            ' Runs at most twice. The first pass tests sLdapServer1. A second pass tests
            ' sLdapServer2 only if it is set and not "none"; otherwise the loop ends after one
            ' pass.
            For counter As Integer = 1 To 2

                mydebug.message("a", "GetDomainStatus.sCurrentServer = " & sCurrentServer, "")
                mydebug.message("a", "GetDomainStatus.sDomainType = " & sLdapType, "")

                Select Case sLdapType.ToLower
                    Case "adam"
                        mydebug.message("a", "GetDomainStatus.sLdapAdminPassword = ********", "")
                        ' For this type the bind DN and base are built from the domain name, e.g.
                        ' "corp" gives "cn=lorvilin,ou=users,o=corp" and base "ou=users,o=corp".
                        sStatus = cadmin.TestLDAP(sCurrentServer, "cn=lorvilin,ou=users,o=" & kvp.Value, seldap.sLdapAdminPassword, "ou=users,o=" & kvp.Value, seldap.bLdapUseConnector, seldap.sLdapServerHostAuth, kvp.Key)
                    Case Else
                        sStatus = cadmin.TestLDAP(sCurrentServer, seldap.sLdapAdminUser, seldap.sLdapAdminPassword, seldap.sLdapBase, seldap.bLdapUseConnector, seldap.sLdapServerHostAuth, kvp.Key)
                End Select

                mydebug.message("a", "GetDomainStatus.sStatus = " & sStatus, "")

                ' A test counts as passed only if TestLDAP's result starts with "OK",
                ' case-sensitive. Any other result shows the failed cross.
                If sStatus.StartsWith("OK") Then
                    sAdminStatus = sAdminStatus & "<p><span class=""se-indicator success icon-checkmark""></span> " & secommon.webdisplay(sCurrentServer) & " $ACTIVE$</p>"
                Else
                    sAdminStatus = sAdminStatus & "<p><span class=""se-indicator failed icon-cross""></span> " & secommon.webdisplay(sCurrentServer) & " $ACTIVE$</p>"
                End If

                ' The replace runs over the whole accumulated string, which works because each new
                ' line's $ACTIVE$ is filled at once, leaving the newest line as the only one still
                ' holding it.
                If sActiveServer = sCurrentServer Then
                    sAdminStatus = secommon.SafeHTMLReplace(sAdminStatus, "$ACTIVE$", " (Active)")
                Else
                    sAdminStatus = secommon.SafeHTMLReplace(sAdminStatus, "$ACTIVE$", "")
                End If

                ' After the second pass this test runs again, but the loop ends there anyway.
                If Not seldap.sLdapServer2 = "none" AndAlso Not String.IsNullOrWhiteSpace(seldap.sLdapServer2) Then
                    'load the next server
                    sCurrentServer = seldap.sLdapServer2
                Else
                    'or quit if there are no more servers left
                    Exit For
                End If
            Next

            domainHtml = ""
            ' Name and type go through SafeHTMLReplace, while the status lines use plain Replace
            ' because they already contain markup.
            domainHtml = secommon.SafeHTMLReplace(basedomain, "$NAME$", kvp.Value)
            domainHtml = secommon.SafeHTMLReplace(domainHtml, "$TYPE$", sLdapType)
            domainHtml = domainHtml.Replace("$STATUS$", sAdminStatus)

            maindomain = maindomain & domainHtml

        Next

        send_ajax_data(maindomain)

    End Sub

    ''' <summary>
    ''' Matches the raw service state exactly and case-sensitively. sStatus always keeps the raw
    ''' value. An unlisted state leaves sDisplayName and sIconClass at their defaults, which then
    ''' fill the template placeholders.
    ''' </summary>
    Private Function GetServiceStatusDetails(ByVal Status As String) As StatusDetails
        Dim statusDetails As New StatusDetails()
        statusDetails.sStatus = Status
        Select Case Status
            Case "Running"
                statusDetails.sDisplayName = "Running"
                statusDetails.sIconClass = "success icon-checkmark"
            Case "Stopped"
                statusDetails.sDisplayName = "Stopped"
                statusDetails.sIconClass = "failed icon-cross"
            Case "Paused"
                statusDetails.sDisplayName = "Paused"
                statusDetails.sIconClass = "warning icon-paused"
            Case "Not Installed"
                statusDetails.sDisplayName = "Not Installed"
                statusDetails.sIconClass = "default icon-cross"
        End Select

        Return statusDetails
    End Function

#End Region

End Module
