Imports System
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Text
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Xml.Serialization
Imports System.DirectoryServices
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.Web
Imports System.Diagnostics.EventLog
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports System.Linq
Imports System.DirectoryServices.ActiveDirectory
Imports dratavan.enums
Imports System.Web.Script.Serialization

Partial Module Main

''' <summary>
''' Sets the enabled flag on the matching SMS and voice gateways, saves the gateway configuration,
''' then redirects. Any error is logged and execution resumes at the next statement.
''' </summary>
Private Sub EnableSelectedGateways()
    On Error GoTo errjmp

    mydebug.message("a", "EnableSelectedGateways.Started", "")

    Dim enableGateways As New List(Of String)()
    ' selectedgateways is a comma list of ids, each a gateway guid prefixed with "s-" for SMS or
    ' "v-" for voice, e.g. "s-1a2b,v-3c4d". With none selected nothing changes, but the redirect
    ' still happens.
    If Not IsNullOrBlank(nvQuery, "selectedgateways") Then
        enableGateways = nvQuery("selectedgateways").Split(","c).ToList()
    End If

    Dim fromWizard As Boolean = False
    If Not IsNullOrBlank(nvQuery, "fromwizard") Then
        ' CBool accepts text such as "true" or "True". A value of "false" keeps the normal
        ' gateways page as the target.
        If CBool(nvQuery("fromwizard")) Then
            fromWizard = True
        End If
    End If

    If enableGateways.Count > 0 Then
        ' The services layer is initialised before the gateway configuration is read, as in every
        ' gateway routine in this module.
        Services.mydebug = New mydebug()
        Services.init()

        Dim gatewayadmin As New gatewayadmin()
        Handler.bConfig = True
        ' ReadGatewayIni loads the SMS and voice handler lists that the loops below change in
        ' place.
        gatewayadmin.ReadGatewayIni()

        Dim bFoundSMS As Boolean = False
        Dim bFoundVoice As Boolean = False

        ' The scan notes whether SMS and voice ids are both present and stops as soon as both have
        ' been seen.
        For Each key As String In enableGateways
            If key.Contains("s-") Then
                bFoundSMS = True
            ElseIf key.Contains("v-") Then
                bFoundVoice = True
            End If

            If (bFoundSMS And bFoundVoice) Then
                Exit For
            End If
        Next

        ' A gateway is enabled only when its own prefixed guid is in the list, so an SMS id never
        ' enables a voice gateway with the same guid. Ids that match no gateway are ignored.
        For Each gateway As Handler In gatewayadmin.HandlerListSMS
            If (enableGateways.Contains("s-" & gateway.guid)) Then
                gateway.enabled = True
            End If
        Next

        For Each gateway As Handler In gatewayadmin.HandlerListVoice
            If (enableGateways.Contains("v-" & gateway.guid)) Then
                gateway.enabled = True
            End If
        Next

        ' Both lists are written back together, including the gateways that were not selected.
        gatewayadmin.WriteGatewayIni()
    End If


    If fromWizard Then
        ' The redirect carries the session nonce as senonce, because Main refuses any action other
        ' than NONE without it. When started from the wizard, it returns to the wizard's gateways
        ' step.
        Dim redirctURL As String = sAdminURL & "?action=wizard&section=gateways&senonce=" & sCookieNonce
        mydebug.message("a", "EnableSelectedGateways.sending " & redirctURL & " as redirect location", "")
        send_data("", redirctURL)
    Else
        Dim redirectURL As String = sAdminURL & "?action=gateways&senonce=" & sCookieNonce
        mydebug.message("a", "EnableSelectedGateways.sending " & redirectURL & " as redirect location", "")
        send_data("", redirectURL)
    End If


    Exit Sub

errjmp:
    If Err.Number Then
        mydebug.message("a", "EnableSelectedGateways.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End If
End Sub

''' <summary>
''' Mirrors EnableSelectedGateways with the flag cleared: the same id format and the same wizard or
''' gateways redirect.
''' </summary>
Private Sub DisableSelectedGateways()

    On Error GoTo errjmp

    Dim bFromWizard As Boolean = False

    mydebug.message("a", "DisableSelectedGateways.Started", "")

    Dim disableGateways As New List(Of String)()
    If Not IsNullOrBlank(nvQuery, "selectedgateways") Then
        disableGateways = nvQuery("selectedgateways").Split(","c).ToList()
    End If

    If Not IsNullOrBlank(nvQuery, "fromwizard") Then
        If CBool(nvQuery("fromwizard")) Then
            bFromWizard = True
        End If
    End If

    If disableGateways.Count > 0 Then
        Services.mydebug = New mydebug()
        Services.init()

        Dim gatewayadmin As New gatewayadmin()
        Handler.bConfig = True
        gatewayadmin.ReadGatewayIni()

        Dim bFoundSMS As Boolean = False
        Dim bFoundVoice As Boolean = False

        For Each key As String In disableGateways
            If key.Contains("s-") Then
                bFoundSMS = True
            ElseIf key.Contains("v-") Then
                bFoundVoice = True
            End If

            If (bFoundSMS And bFoundVoice) Then
                Exit For
            End If
        Next

        ' Each selected SMS handler is matched by its s- prefixed guid; voice handlers below are
        ' matched by v-.
        For Each gateway As Handler In gatewayadmin.HandlerListSMS
            If (disableGateways.Contains("s-" & gateway.guid)) Then
                gateway.enabled = False
            End If
        Next

        For Each gateway As Handler In gatewayadmin.HandlerListVoice
            If (disableGateways.Contains("v-" & gateway.guid)) Then
                gateway.enabled = False
            End If
        Next

        ' The configuration is saved only when at least one id was given.
        gatewayadmin.WriteGatewayIni()
    End If


    If bFromWizard Then
        Dim redirctURL As String = sAdminURL & "?action=wizard&section=gateways&senonce=" & sCookieNonce
        mydebug.message("a", "DisableSelectedGateways.sending " & redirctURL & " as redirect location", "")
        send_data("", redirctURL)
    Else
        Dim redirectURL As String = sAdminURL & "?action=gateways&senonce=" & sCookieNonce
        mydebug.message("a", "DisableSelectedGateways.sending " & redirectURL & " as redirect location", "")
        send_data("", redirectURL)
    End If

    Exit Sub

errjmp:
    If Err.Number Then
        mydebug.message("a", "DisableSelectedGateways.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End If
End Sub


''' <summary>
''' Answers an AJAX request with JSON that sorts the SMS or voice gateways by whether their test
''' accepts a sample request for a domain and country code.
''' </summary>
Private Sub TestGatewayPriorities()
    On Error GoTo errjmp

    mydebug.message("a", "TestGatewayPriorities.Started", "")

    Dim hasError As Boolean = False
    Dim sRequestType As String = ""
    Dim sDomain As String = ""
    Dim sCountryCode As String = ""
    Dim serviceToTest As New List(Of String)()

    Dim gatewayTypeNotAvailable As New List(Of String)()

    ' All three fields are checked before any reply is built. sMessage keeps the last failure, so
    ' with both domain and country code missing the reply says "No Country Code specified".
    If Not IsNullOrBlank(nvQuery, "requesttype") Then
        sRequestType = nvQuery("requesttype")
    Else
        hasError = True
        sMessage = "Error: No Request Type specified"
    End If

    If Not IsNullOrBlank(nvQuery, "domain") Then
        sDomain = nvQuery("domain")
    Else
        hasError = True
        sMessage = "Error: No Domain specified"
    End If

    If Not IsNullOrBlank(nvQuery, "countrycode") Then
        sCountryCode = nvQuery("countrycode")
    Else
        hasError = True
        sMessage = "Error: No Country Code specified"
    End If

    If Not hasError Then
        Dim request As New GatewayConfig.Request()
        ' The country code fills the destination, and the user id is test@ followed by the domain,
        ' e.g. test@corp for domain corp.
        request.sDestination = sCountryCode
        request.sUserID = "test@" & sDomain
        request.bEmail = False
        ' Any request type other than "sms", in any letter case, is treated as a voice request.
        If sRequestType.ToLower = "sms" Then
            request.bVoiceCall = False
        Else
            request.bVoiceCall = True
        End If
        request.sMessageID = "TEST"
        request.sSender = "TEST"
        request.bReplaceExistingSMS = False
        request.bRealTimeCodes = False
        request.bSimple = False

        Services.mydebug = New mydebug()
        Services.init()

        Dim gatewayadmin As New gatewayadmin()
        Handler.bConfig = True
        gatewayadmin.ReadGatewayIni()

        ' The list matching the request type is walked in its stored order, so Tried keeps that
        ' order.
        Dim gatewayList As gatewayadmin.HandlerList
        If sRequestType.ToLower = "sms" Then
            gatewayList = gatewayadmin.HandlerListSMS
        Else
            gatewayList = gatewayadmin.HandlerListVoice
        End If


        For Each gateway As Handler In gatewayList
            Handler.bConfig = True
            ' Each gateway's test decides where it goes: a pass puts its description in Tried, a
            ' failure in NotTried.
            If gateway.test(request) Then
                serviceToTest.Add(gateway.desc)
            Else
                gatewayTypeNotAvailable.Add(gateway.desc)
            End If
        Next

        ' An empty Tried list gets one explanatory entry, so a successful reply always has
        ' something to show.
        If serviceToTest.Count = 0 Then
            serviceToTest.Add("No gateways for this request")
        End If
    End If


    ' On error only Status and Message are filled; on success Status is "success" and the two
    ' lists are attached.
    Dim returnMessage As New TestPrioritiesReturn()

    If hasError Then
        returnMessage.Status = "error"
        returnMessage.Message = sMessage
    Else
        returnMessage.Status = "success"
        returnMessage.Tried = serviceToTest
        returnMessage.NotTried = gatewayTypeNotAvailable
    End If

    Dim statusJSON As String = ""
    Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()
    ' JavaScriptSerializer turns the reply object into the JSON text that send_ajax_data returns.
    statusJSON = javaScriptSerializer.Serialize(returnMessage)

    send_ajax_data(statusJSON)

    Exit Sub

errjmp:
    If Err.Number Then
        mydebug.message("a", "TestGatewayPriorities.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End If
End Sub

''' <summary>
''' Returns a JSON object that maps each gateway id to a display status. The state of the service
''' takes precedence over a gateway's own status.
''' </summary>
Private Sub getGatewayStatuses()

    On Error GoTo errjmp

    mydebug.message("a", "getGatewayStatuses.Started", "")

    Dim gatewayadmin As gatewayadmin

    Services.mydebug = New mydebug()
    Services.init()

    gatewayadmin = New gatewayadmin()
    Handler.bConfig = True
    gatewayadmin.ReadGatewayIni()

    Dim sStatusJSON As String = ""
    Dim gatewayStatuses As New Dictionary(Of String, String)()

    ' GetStatuses gives the status text keyed by gateway id.
    gatewayStatuses = gatewayadmin.GetStatuses(Nothing)
    ' The keys are copied into a list first, because assigning dictionary values while enumerating
    ' its Keys would throw.
    For Each gatewayId As String In gatewayStatuses.Keys.ToList()
        gatewayStatuses(gatewayId) = GetGatewayStatusForDisplay(gatewayStatuses(gatewayId))
    Next


    Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()
    sStatusJSON = javaScriptSerializer.Serialize(gatewayStatuses)
    send_ajax_data(sStatusJSON)

    Exit Sub

errjmp:
    If Err.Number Then
        mydebug.message("a", "getGatewayStatuses.---------- WARNING ERROR " & Err.Description, "")
        Resume Next
    End If
End Sub

    ''' <summary>
    ''' The service check comes before the gateway's status, and "not installed" wins over "not
    ''' running". Only when the service is installed and started does the given status pass through
    ''' unchanged.
    ''' </summary>
    Private Function GetGatewayStatusForDisplay(status As String) As String
        If Not Services.websms.IsInstalled() Then
            status = "Service not installed"
        ElseIf Not Services.websms.IsStarted() Then
            status = "Service not running"
        End If

        Return status
    End Function

''' <summary>
''' Builds the domain management page: one table row per configured directory domain, plus a
''' settings form. The form is filled from server.ini for the domain being edited, or with blank
''' defaults for a new one. From the wizard it returns the form alone; otherwise it sends the page
''' and returns "".
''' </summary>
Private Function goDomains(Optional bFromWizard As Boolean = False) As String

        On Error GoTo errjmp

        mydebug.message("a", "goDomains.Started", "")

        Dim sEditDomain As String = ""

        ' The domain to edit arrives URL-encoded in domainname. Without it the form is the blank
        ' new-domain form.
        If Not IsNullOrBlank(nvQuery, "domainname") Then
            sEditDomain = seURLDecode(nvQuery("domainname"))
        End If

        Dim sDomains As String = ""
        Dim bAddDomain As Boolean = False

        ' Only the presence of AddDomain matters, not its value.
        If Not IsNullOrBlank(nvQuery, "AddDomain") Then
            bAddDomain = True
        End If

        ' With SaaS enabled, goCustomers runs before this page is built.
        If AppEnvironment.bSAASEnabled Then
            goCustomers()
        End If

        ' A single row template is filled per domain by plain string replacement, with every value
        ' passed through webdisplay first.
        Dim sRow As New StringBuilder
        sRow.Append("<tr class=""" & "$ROWCLASS$" & """>")
        sRow.Append("<td><div class=""checkbox""><label><input type=""checkbox"" name=""delete-domains"" value=""$DOMAINNUMBER$"" /><span></span></label></div></td>")
        sRow.Append("<td><span class=""domain-name"">" & "$DOMAIN$" & "</span></td>")
        sRow.Append("<td>" & "$DOMAINNUMBER$" & "</td>")
        sRow.Append("<td>" & "$DOMAINTYPE$" & "</td>")
        sRow.Append("</tr>")

        Dim sDomainName As String = ""
        Dim sDomainNumber As String = ""
        Dim sDomainType As String = ""


        Dim da As New domainadmin

        ' LdapType values are keyed by domain number plus "LdapType", e.g. "2LdapType". The
        ' primary domain has an empty number, so its key is just "LdapType".
        Dim dctLdapType As Hashtable = inifile.GetValuesForAllDomains("LdapType")
        Dim domains As SortedDictionary(Of String, String)
        domains = da.GetDomains(False)

        Dim domainNumbers As New List(Of String)
        mydebug.message("a", "goDomains.sLdapMultiDomain = " & AppEnvironment.sLdapMultiDomain, "")
        domainNumbers = AppEnvironment.sLdapMultiDomain.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToList

        Dim sChoices As New List(Of String)

        For Each keyvalue As KeyValuePair(Of String, String) In domains
            Dim sSelected As String = ""
            mydebug.message("a", "goDomains.sDomain = " & keyvalue.Value, "")
            sDomainName = keyvalue.Value
            sDomainNumber = keyvalue.Key
            sDomainType = CStr(dctLdapType(sDomainNumber & "LdapType"))
            If sSelectedDomain = sDomainName Then
                sSelected = "selected"
            End If
            ' An empty domain number, the primary domain, is shown as 1. The row whose name equals
            ' sSelectedDomain gets the class "selected".
            sDomains &= sRow.ToString.Replace("$DOMAIN$", dratavan.secommon.webdisplay(sDomainName)).Replace("$DOMAINNUMBER$", If(sDomainNumber = "", "1", dratavan.secommon.webdisplay(sDomainNumber))).Replace("$DOMAINTYPE$", dratavan.secommon.webdisplay(sDomainType)).Replace("$ROWCLASS$", dratavan.secommon.webdisplay(sSelected))
        Next

        Dim sDomainAdmin As String = ""

        ' In the wizard the page template is skipped: starting from "$ADDEDIT$" alone leaves only
        ' the settings form.
        If Not bFromWizard Then
            sDomainAdmin = secommon.GetMultiDomainTemplate(sTemplate, "Domains.html", sAdministrator)
        Else
            sDomainAdmin = "$ADDEDIT$"
        End If
        sDomainAdmin = sDomainAdmin.Replace("$ADDEDIT$", secommon.GetMultiDomainTemplate(sTemplate, "domain_settings.html", sAdministrator))

        If sEditDomain <> "" Then

            Dim sServer1 As String = ""
            Dim sServer2 As String = ""
            Dim sAdminUser As String = ""
            Dim sNetBios As String = ""
            Dim sSearchBase As String = ""
            Dim sLdapDomainNumber As String = ""
            Dim bUseSSL1 As Boolean = False
            Dim bUseSSL2 As Boolean = False
            Dim sAdamPort As String = ""


            Dim bUseConnector As Boolean = False
            Dim sConnectorAuth As String = ""

            Dim sTmp As String = ""

            Dim sConfigs As String = AppEnvironment.sConfigs

            ' A configuration text without "Version=" is treated as unreadable. The error message
            ' is set, but the form is still filled from whatever lines exist.
            If Not sConfigs.Contains("Version=") Then
                mydebug.message("a", "goDomains. ---------- Error Reading server.ini, no Version= string found", "")
                sMessage = "Error: Could not read server.ini file"
            End If

            ' Settings of the primary domain have no number prefix (LdapServer1); those of other
            ' domains carry the domain number (2LdapServer1).
            If (sEditDomain = AppEnvironment.sLdapPrimaryDomain) Then
                sLdapDomainNumber = ""
            Else
                sLdapDomainNumber = domainnumber(sEditDomain)
            End If

            Dim saLines() As String = Split(sConfigs, vbCrLf)
            Dim dctConfigs As New Hashtable

            For Each line As String In saLines
                ' Only the edited domain's Ldap lines and the LdapMultiDomain line are kept.
                ' Because "2Ldap" does not match "20LdapServer1", domain 2 never picks up domain
                ' 20's settings.
                If line.StartsWith(sLdapDomainNumber & "Ldap") OrElse line.StartsWith("LdapMultiDomain") Then
                    line.Trim()
                    mydebug.message("a", "goDomains.Adding line: " & line, "")
                    ' Each kept line is split at its first "=", so a value containing "=" stays
                    ' whole; e.g. LdapBase=dc=corp,dc=local gives key LdapBase.
                    dctConfigs.Add(Left(line, InStr(line, "=") - 1), Mid(line, InStr(line, "=") + 1))
                End If
            Next

            If (sEditDomain = AppEnvironment.sLdapPrimaryDomain) Then
                sDomainName = AppEnvironment.sLdapPrimaryDomain
                sNetBios = CStr(dctConfigs("LdapNetBios"))
            Else
                sDomainName = getdomainname(sLdapDomainNumber)

                ' LdapMultiDomain is a comma list of number=value entries in which a domain number
                ' can appear more than once. The second entry for the edited number is taken as
                ' its NetBIOS name; e.g. in "2=corp.local,2=CORP", domain 2 gets CORP.
                Dim domainSplit() As String = dctConfigs("LdapMultiDomain").ToString().Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                Dim firstRun As Boolean = True
                For Each domain As String In domainSplit
                    Dim domainNumber As String = Left(domain, InStr(domain, "=") - 1)
                    If domainNumber = sLdapDomainNumber Then
                        If (firstRun) Then
                            firstRun = False
                        Else
                            sNetBios = Mid(domain, InStr(domain, "=") + 1)
                            Exit For
                        End If
                    End If
                Next
            End If

            sDomainType = CStr(dctConfigs(sLdapDomainNumber & "LdapType"))
            sServer1 = CStr(dctConfigs(sLdapDomainNumber & "LdapServer1"))
            sServer2 = CStr(dctConfigs(sLdapDomainNumber & "LdapServer2"))
            ' The word none in LdapServer2 means there is no second server, and it shows as an
            ' empty field.
            If sServer2 = "none" Then
                sServer2 = ""
            End If
            sSearchBase = CStr(dctConfigs(sLdapDomainNumber & "LdapBase"))
            sAdminUser = CStr(dctConfigs(sLdapDomainNumber & "LdapAdminUser"))
            ' A missing LdapUseConnector key converts to False.
            bUseConnector = CBool(dctConfigs(sLdapDomainNumber & "LdapUseConnector"))
            sConnectorAuth = CStr(dctConfigs(sLdapDomainNumber & "LdapServerHostAuth"))

            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$USECONNECTOR$", If(bUseConnector, "checked", ""))
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$CONNECTORAUTH$", sConnectorAuth)

            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$DOMAINNAME$", sDomainName)
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$DOMAINNUMBER$", sLdapDomainNumber)
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$CONNECTORDOMAIN$", sLdapDomainNumber)
            mydebug.message("a", "goDomains.sDomainType= " & sDomainType, "")
            ' The domain type, in any letter case, picks which option is marked selected and which
            ' type-specific fields are filled. AD gets NetBIOS, OpenLDAP and Sun get the search
            ' base, and adam gets the port and the passcode-only flag.
            Select Case sDomainType.ToLower
                Case "ad"
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_AD$", "selected")
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$NETBIOS$", sNetBios)
                Case "edirectory"
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_eDirectory$", "selected")
                Case "openldap"
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_OpenLDAP$", "selected")
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SEARCHBASE$", sSearchBase)
                Case "sun"
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_Sun$", "selected")
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SEARCHBASE$", sSearchBase)
                Case "adam"
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_Adam$", "selected")
                    ' The port is the text after the first colon of the first server, e.g.
                    ' "ldsserver:52020" gives 52020. With no colon, InStr gives 0 and the whole
                    ' server text is used.
                    sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADAMPORT$", Mid(sServer1, InStr(sServer1, ":") + 1))

                    ' Passcode-only is ticked only for the exact string "True".
                    If dctConfigs(sLdapDomainNumber & "LdapPasscodeOnly") = "True" Then
                        sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LDSPASSCODEONLY$", "checked")
                    Else
                        sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LDSPASSCODEONLY$", "")
                    End If

            End Select

            ' These replacements must follow the Select: they clear whatever placeholders the
            ' chosen type did not fill, so none reach the browser as literal text.
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$NETBIOS$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADAMPORT$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SEARCHBASE$", "")

            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_AD$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_eDirectory$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_OpenLDAP$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_Sun$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_Adam$", "")


            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SERVER1$", sServer1)
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SERVER2$", sServer2)
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADMINUSER$", sAdminUser)
            ' The stored password is not sent to the browser: left blank, the update keeps it
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADMINPASSWORD$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADMINPASSWORD2$", "")

            'Let ssl get checked automatically for ldap(s) servers on port 636
            If sServer1.Contains(":636") Then
                sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$USESSL1$", "checked")
            Else
                sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$USESSL1$", "")
            End If
            If sServer2.Contains(":636") Then
                sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$USESSL2$", "checked")
            Else
                sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$USESSL2$", "")
            End If
            ' An existing domain has no AD LDS set-up values: those fields start empty, as for a new one
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADAMREPLICATESERVER$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LOCALADMINUSER$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LOCALADMINPASSWORD$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LOCALADMINPASSWORD2$", "")


        Else
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$DOMAINNAME$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$DOMAINNUMBER$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$CONNECTORDOMAIN$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$NETBIOS$", "")

            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_AD$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_eDirectory$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_OpenLDAP$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_Sun$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SELECTED_Adam$", "")

            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$USECONNECTOR$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$CONNECTORAUTH$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$CONNECTORDOMAIN$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SERVER1$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SERVER2$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADMINUSER$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADMINPASSWORD$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADMINPASSWORD2$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADAMREPLICATETRUE$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADAMREPLICATEFALSE$", "checked")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADAMREPLICATESERVER$", "")
            ' A new domain's suggested port is 52000 plus ten times the next free domain number;
            ' e.g. next number 3 gives 52030.
            Dim iDomainNumber As Integer = (da.GetNextAvailableDomainNumber() * 10)
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADAMPORT$", CStr(52000 + iDomainNumber))
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LOCALADMINUSER$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LOCALADMINPASSWORD$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$LOCALADMINPASSWORD2$", "")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$SEARCHBASE$", "")
        End If

        ' The list is already HTML with every value passed through webdisplay, so it is inserted
        ' with a plain Replace instead of SafeHTMLReplace.
        sDomainAdmin = Replace(sDomainAdmin, "$DOMAINLIST$", sDomains)

        ' $ADDOREDIT$ tells the form whether it adds a new domain or edits an existing one.
        If bAddDomain Then
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADDOREDIT$", "add")
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$DOMAINNUMBER$", "")
        Else
            sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$ADDOREDIT$", "edit")
        End If

        ' The wizard uses the filled form as its step content; nothing is sent here.
        If bFromWizard Then
            Return sDomainAdmin
        End If


        Dim template As String = GetTemplate("domains", True)
        sDomainAdmin = template.Replace("$CONTENT$", sDomainAdmin)
        sDomainAdmin = secommon.SafeHTMLReplace(sDomainAdmin, "$HELPSECTION$", "domains")

        'if we were unable to get the template then end here
        If sDomainAdmin = "ERROR" Then
            Return ""
        End If

        ' Outside the wizard the page is sent here, and the return value is always empty.
        send_data(sDomainAdmin, "")

        Return ""

errjmp:
        If Err.Number Then
            mydebug.message("a", "goDomains.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function


End Module
