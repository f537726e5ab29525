' Builds the administrator's gateways page. After an access check it loads the gateway
' configuration through gatewayadmin and renders one table row per SMS, voice and push handler.
' The result is wrapped in an outer page template along with three settings sub-templates. If a
' gateway is passed in or named by the "gateway" and "type" query values, its settings fill the
' edit-form placeholders, and a blanket pass then fills whatever placeholders are left with
' defaults. The page then gets proxy settings, option lists for web, SMPP and voice templates and
' for domains, and is either returned to the wizard or sent to the client.
Imports SerialNET
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Web.HttpServerUtility

Partial Module Main

    ''' <summary>
    ''' Returns the finished HTML only when bFromWizard is set; otherwise it sends the page itself
    ''' and returns "". A selectedGateway passed by the caller takes precedence over the query
    ''' lookup, because the list loops only assign a match while it is still Nothing.
    ''' </summary>
    Private Function goGateways(Optional selectedGateway As Handler = Nothing, Optional bFromWizard As Boolean = False) As String

        ' Any runtime error jumps to ErrorHandler, which logs it and resumes at the statement
        ' after the one that failed, so page building carries on past a failing step instead of
        ' aborting.
        On Error GoTo ErrorHandler
        mydebug.message("a", "goGateways.Started", "")

        ' Without full admin rights an error page is sent and Exit Function leaves the String
        ' result at its default Nothing, so nothing below runs.
        If bFullAdmin = False Then
            mydebug.message("a", "goGateways.gateways menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Function
        End If
        Dim sTemplateHTML As String = ""

        ' Loads the inner gateways fragment for the current template set and administrator. Its
        ' $SMSGATEWAYS$, $VOICEGATEWAYS$ and $PUSHGATEWAYS$ placeholders are filled before it is
        ' wrapped in the outer page.
        sTemplateHTML = secommon.GetMultiDomainTemplate(sTemplate, "gateways\gateways.html", sAdministrator)

        ' When the request comes with fromwizard set to true, the query is rewritten so that the
        ' flag is gone and section=gateways is added. Control then passes to goWizard, and this
        ' function returns "" without building anything itself.
        If IsNullOrBlank(nvQuery, "fromwizard") = False Then
            If CBool(nvQuery("fromwizard")) = True Then
                bFromWizard = True
                nvQuery.Remove("fromwizard")
                nvQuery.Add("section", "gateways")
                goWizard("")
                Return ""
            End If
        End If

        ' The logger must be assigned before Services.init runs.
        Services.mydebug = New mydebug
        Services.init()

        Dim sGatewayAdmin As New gatewayadmin
        ' The shared Handler.bConfig flag is switched on before ReadGatewayIni, so the
        ' configuration is read with it set.
        Handler.bConfig = True
        sGatewayAdmin.ReadGatewayIni()

        ' If no gateway.ini exists after the read, one is written from what gatewayadmin now
        ' holds, so the file is present from here on.
        If File.Exists(AppEnvironment.sInstallDirFromEnv & "\gateway.ini") = False Then
            sGatewayAdmin.WriteGatewayIni()
        End If

        Dim sSMSGateways As String = ""
        Dim sVoiceGateways As String = ""
        Dim sPushGateways As String = ""

        Dim sSelectedGatewayId As String = ""
        Dim sSelectedGatewayType As String = ""
        ' The type value is a single letter: "s", "v" or "p". It must match the letter each list
        ' loop below tests for, or no gateway is selected from the query.
        If Not IsNullOrBlank(nvQuery, "gateway") Then sSelectedGatewayId = nvQuery("gateway")
        If Not IsNullOrBlank(nvQuery, "type") Then sSelectedGatewayType = nvQuery("type")

        If selectedGateway Is Nothing = False Then
            mydebug.message("a", "goGateways.Gateway with guid = " & selectedGateway.guid & " passed from goGatewayUpdate", "")
        End If

        ' Each SMS handler becomes one row keyed by its guid. The checkbox value carries an "s-"
        ' prefix so the client can tell which list it came from; for guid g with type WEB, data-id
        ' is g, the value is s-g and the type column shows WEB. A missing or empty domain or
        ' country code is shown as [any].
        For Each temp In sGatewayAdmin.HandlerListSMS

            sSMSGateways &= "<tr class=""gw-s"" data-id=""" & secommon.webdisplay(temp.guid) & """>" _
            & "<td>" & "<div class=""checkbox""><label><input type=""checkbox"" class=""select-gateway"" name=""select-sms-gateway"" value=""s-" & secommon.webdisplay(temp.guid) & """/><span></span></label></div>" & "</td>" _
            & "<td>" & secommon.webdisplay(temp.desc) & "</td><td>" & secommon.webdisplay(temp.type.ToString.ToUpper) & "</td>" _
            & "<td>" & If(temp.domain Is Nothing OrElse temp.domain.Length <= 0, "[any]", secommon.webdisplay(temp.domain)) & "</td>" _
            & "<td>" & If(temp.countrycode Is Nothing OrElse temp.countrycode.Length <= 0, "[any]", secommon.webdisplay(temp.countrycode)) & "</td>" _
            & "<td class=""gateway-status"">"

            ' The status cell text comes from gatewayadmin.GetStatus, converted for display by
            ' GetGatewayStatusForDisplay.
            sSMSGateways &= GetGatewayStatusForDisplay(sGatewayAdmin.GetStatus(temp))

            sSMSGateways &= "</td></tr>"

            ' A gateway is picked from the query only if none was passed in, the id is not blank,
            ' the type letter is "s" and the guid matches. Once selectedGateway is set the
            ' condition fails for every later handler, so the first match wins.
            If selectedGateway Is Nothing AndAlso String.IsNullOrWhiteSpace(sSelectedGatewayId) = False AndAlso sSelectedGatewayType = "s" AndAlso sSelectedGatewayId = temp.guid Then
                mydebug.message("a", "goGateways.Gateway found in SMS list", "")
                selectedGateway = temp
            End If
        Next
        ' String.Replace fills every occurrence of the placeholder with the complete list of rows.
        sTemplateHTML = sTemplateHTML.Replace("$SMSGATEWAYS$", sSMSGateways)

        For Each temp In sGatewayAdmin.HandlerListVoice

            sVoiceGateways &= "<tr class=""gw-v"" data-id=""" & secommon.webdisplay(temp.guid) & """>" _
            & "<td>" & "<div class=""checkbox""><label><input type=""checkbox"" class=""select-gateway"" name=""select-voice-gateway"" value=""v-" & secommon.webdisplay(temp.guid) & """/><span></span></label></div>" & "</td>" _
            & "<td>" & secommon.webdisplay(temp.desc) & "</td><td>" & secommon.webdisplay(temp.type.ToString.ToUpper) & "</td>" _
            & "<td>" & If(temp.domain Is Nothing OrElse temp.domain.Length <= 0, "[any]", secommon.webdisplay(temp.domain)) & "</td>" _
            & "<td>" & If(temp.countrycode Is Nothing OrElse temp.countrycode.Length <= 0, "[any]", secommon.webdisplay(temp.countrycode)) & "</td>" _
            & "<td class=""gateway-status"">"

            sVoiceGateways &= GetGatewayStatusForDisplay(sGatewayAdmin.GetStatus(temp))

            sVoiceGateways &= "</td></tr>"

            ' Same selection rule as for SMS, but it needs type "v".
            If selectedGateway Is Nothing AndAlso String.IsNullOrWhiteSpace(sSelectedGatewayId) = False AndAlso sSelectedGatewayType = "v" AndAlso sSelectedGatewayId = temp.guid Then
                mydebug.message("a", "goGateways.Gateway found in Voice list", "")
                selectedGateway = temp
            End If
        Next
        sTemplateHTML = sTemplateHTML.Replace("$VOICEGATEWAYS$", sVoiceGateways)

        ' Push rows have no checkbox cell, so they carry one column fewer than the SMS and voice
        ' rows.
        For Each temp In sGatewayAdmin.HandlerListPush

            sPushGateways &= "<tr class=""gw-p"" data-id=""" & secommon.webdisplay(temp.guid) & """>" _
            & "<td>" & secommon.webdisplay(temp.desc) & "</td><td>" & secommon.webdisplay(temp.type.ToString.ToUpper) & "</td>" _
            & "<td>" & If(temp.domain Is Nothing OrElse temp.domain.Length <= 0, "[any]", secommon.webdisplay(temp.domain)) & "</td>" _
            & "<td>" & If(temp.countrycode Is Nothing OrElse temp.countrycode.Length <= 0, "[any]", secommon.webdisplay(temp.countrycode)) & "</td>" _
            & "<td class=""gateway-status"">"

            sPushGateways &= GetGatewayStatusForDisplay(sGatewayAdmin.GetStatus(temp))

            sPushGateways &= "</td></tr>"

            ' Same selection rule, but it needs type "p".
            If selectedGateway Is Nothing AndAlso String.IsNullOrWhiteSpace(sSelectedGatewayId) = False AndAlso sSelectedGatewayType = "p" AndAlso sSelectedGatewayId = temp.guid Then
                mydebug.message("a", "goGateways.Gateway found in Push list", "")
                selectedGateway = temp
            End If
        Next
        sTemplateHTML = sTemplateHTML.Replace("$PUSHGATEWAYS$", sPushGateways)

        Dim sLocalTemplate As String = ""
        ' From the wizard the bare "$CONTENT$" is used, so the fragment is returned without the
        ' outer page template around it.
        If bFromWizard Then
            sLocalTemplate = "$CONTENT$"
        Else
            sLocalTemplate = GetTemplate("gateways", True)
        End If
        sTemplateHTML = sLocalTemplate.Replace("$CONTENT$", sTemplateHTML)

        ' The settings sub-templates are inserted after wrapping, so their placeholders ($USERID$,
        ' $SERIALPORT$ and the rest) become part of the text that the replacements below work on.
        sTemplateHTML = sTemplateHTML.Replace("$SMSSETTINGS$", secommon.GetMultiDomainTemplate(sTemplate, "gateways\sms_settings.html", sAdministrator))

        sTemplateHTML = sTemplateHTML.Replace("$VOICESETTINGS$", secommon.GetMultiDomainTemplate(sTemplate, "gateways\voice_settings.html", sAdministrator))

        sTemplateHTML = sTemplateHTML.Replace("$PUSHSETTINGS$", secommon.GetMultiDomainTemplate(sTemplate, "gateways\push_settings.html", sAdministrator))

        Dim sTemplateFile As String = ""
        Dim sSMPPTemplateFile As String = ""
        Dim sVoiceTemplateFile As String = ""

        ' Runs before the three option lists further down are built from WebTemplates,
        ' SmppTemplates and VoiceTemplates.
        sGatewayAdmin.ScanWebSmsTemplates()

        'Select Gateway
        If selectedGateway Is Nothing = False Then

            mydebug.message("a", "goGateways.Populating controls for gateway", "")
            mydebug.message("a", "goGateways.sType = " & sSelectedGatewayType, "")

            ' The branch depends on the query's type letter, not on the gateway object. A gateway
            ' passed in without a "type" query value matches no case, so only the common fields
            ' after the Select are filled.
            Select Case sSelectedGatewayType
                Case "s"
                    Dim webSMSGateway As Handler_Web = Nothing
                    Dim modemSMSGateway As Handler_Modem = Nothing
                    Dim mailSMSGateway As Handler_Email = Nothing

                    mydebug.message("a", "goGateways.Gateway type = " & selectedGateway.type, "")
                    ' Each handler type fills only its own placeholders and marks its option
                    ' "selected". The options that were not chosen are cleared after the If chain.
                    If selectedGateway.type = Handler.HandlerType.WEB Then

                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$WEBSMSSELECTED$", "selected")

                        webSMSGateway = CType(selectedGateway, Handler_Web)
                        If webSMSGateway IsNot Nothing Then

                            ' Fills the web-form fields from the gateway's stored settings.
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$USERID$", webSMSGateway.sGatewayUserId)
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PASSWORD$", webSMSGateway.sGatewayPassword)
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$ADDITIONALAUTH$", webSMSGateway.sGatewayAdditionalAuth)
                            ' The checkbox gets "checked" only when useproxy is True; otherwise it
                            ' is left empty.
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$USEPROXY$", If(webSMSGateway.useproxy = False, "", "checked"))

                            ' Remembered so that the matching entry in the web template option
                            ' list is marked selected.
                            sTemplateFile = webSMSGateway.sTemplateFile
                        End If

                    ElseIf selectedGateway.type = Handler.HandlerType.MODEM Then

                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MODEMSELECTED$", "selected")

                        modemSMSGateway = CType(selectedGateway, Handler_Modem)
                        ' A MODEM handler is the serial/USB variant: the serial option is selected
                        ' and the TCP/IP one cleared.
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SERIALUSBSELECTED$", "selected")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$TCPIPSELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SERIALPORT$", modemSMSGateway.sCommport)


                        ' Marks one baud option, then clears the rest. For "19200",
                        ' $19200SELECTED$ becomes "selected" and the other four become "". A value
                        ' outside these five leaves no option selected. Clearing them here also
                        ' stops the later defaults from marking 115200 as well.
                        Select Case modemSMSGateway.sBaudrate
                            Case "9600"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$9600SELECTED$", "selected")
                            Case "19200"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$19200SELECTED$", "selected")
                            Case "38400"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$38400SELECTED$", "selected")
                            Case "57600"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$57600SELECTED$", "selected")
                            Case "115200"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$115200SELECTED$", "selected")
                        End Select

                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$9600SELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$19200SELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$38400SELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$57600SELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$115200SELECTED$", "")

                        ' The value is lowercased first, so "RTS" matches "rts". The flow-control
                        ' options are cleared right after, before the defaults that would
                        ' otherwise select NONE.
                        Select Case modemSMSGateway.sFlowControl.ToLower
                            Case "none"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$NONESELECTED$", "selected")
                            Case "rts"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$RTSSELECTED$", "selected")
                            Case "dtr"
                                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$DTRSELECTED$", "selected")
                        End Select

                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$NONESELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$RTSSELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$DTRSELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SIMPIN$", modemSMSGateway.sPIN)
                        ' The send-simple checkbox is the inverse of bPDU: PDU mode leaves it
                        ' unchecked, and text mode checks it.
                        If modemSMSGateway.bPDU = True Then
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SENDSIMPLE$", "")
                        Else
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SENDSIMPLE$", "checked")
                        End If

                    ElseIf selectedGateway.type = Handler.HandlerType.MODEMIP Then '############# GatewayIP support.

                        ' The TCP/IP modem uses the same Handler_Modem class and the same
                        ' $MODEMSELECTED$ option. It differs in selecting the TCP/IP option and in
                        ' filling host and port instead of serial settings.
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MODEMSELECTED$", "selected")

                        modemSMSGateway = CType(selectedGateway, Handler_Modem)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SERIALUSBSELECTED$", "")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$TCPIPSELECTED$", "selected")
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MODEMHOSTNAME$", modemSMSGateway.sModemHost)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MODEMPORT$", modemSMSGateway.iModemPort)

                        If modemSMSGateway.bPDU = True Then
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SENDSIMPLE$", "")
                        Else
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SENDSIMPLE$", "checked")
                        End If

                    ElseIf selectedGateway.type = Handler.HandlerType.MAILSMS Then

                        ' Mail-to-SMS gateways fill the address, subject and body format fields
                        ' from the handler's templates.
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MAILSMSSELECTED$", "selected")

                        mailSMSGateway = CType(selectedGateway, Handler_Email)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$ADDRESSFORMAT$", mailSMSGateway.sAddressTemplate)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SUBJECTFORMAT$", mailSMSGateway.sSubjectTemplate)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$BODYFORMAT$", mailSMSGateway.sBodyTemplate)
                    ElseIf selectedGateway.type = Handler.HandlerType.SMPP Then
                        ' SMPP reuses Handler_Web but writes to separate $SMPP...$ placeholders.
                        ' It keeps its template file in sSMPPTemplateFile so the SMPP option list
                        ' can mark it.
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SMPPSELECTED$", "selected")

                        webSMSGateway = CType(selectedGateway, Handler_Web)
                        If webSMSGateway IsNot Nothing Then

                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SMPPUSERID$", webSMSGateway.sGatewayUserId)
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SMPPPASSWORD$", webSMSGateway.sGatewayPassword)
                            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SMPPUSEPROXY$", If(webSMSGateway.useproxy = False, "", "checked"))

                            sSMPPTemplateFile = webSMSGateway.sTemplateFile
                        End If

                    End If

                    ' Clears the SMS type options that were not marked above, so at most one of
                    ' them stays selected.
                    sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$WEBSMSSELECTED$", "")
                    sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MODEMSELECTED$", "")
                    sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MAILSMSSELECTED$", "")
                    sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SMPPSELECTED$", "")

                Case "v"
                    ' Voice gateways are Handler_Web objects. Their countries field is filled from
                    ' countrycode, and their template file is kept for the voice option list.
                    Dim voiceGateway As Handler_Web = CType(selectedGateway, Handler_Web)
                    If voiceGateway IsNot Nothing Then
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEUSERID$", voiceGateway.sGatewayUserId)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEPASSWORD$", voiceGateway.sGatewayPassword)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEADDITIONALAUTH$", voiceGateway.sGatewayAdditionalAuth)
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEUSEPROXY$", If(voiceGateway.useproxy = False, "", "checked"))

                        sVoiceTemplateFile = voiceGateway.sTemplateFile
                        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICECOUNTRIES$", voiceGateway.countrycode)
                    End If

                ' Push gateways have no type-specific fields, so only the common values below
                ' apply.
                Case "p"

            End Select

            ' A selected gateway with a blank guid is treated as new: $GATEWAY$ is emptied and
            ' $ADDGATEWAY$ becomes "true". An existing guid is written into $GATEWAY$ with
            ' $ADDGATEWAY$ "false".
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$COUNTRIES$", selectedGateway.countrycode)
            If Not String.IsNullOrWhiteSpace(selectedGateway.guid) Then
                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$GATEWAY$", selectedGateway.guid)
                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$ADDGATEWAY$", "false")
            Else
                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$GATEWAY$", "")
                sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$ADDGATEWAY$", "true")
            End If
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$TYPE$", sSelectedGatewayType)

        Else
            ' With no gateway selected, the form carries no id and no type, and it is not in add
            ' mode.
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$GATEWAY$", "")
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$TYPE$", "")
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$ADDGATEWAY$", "false")
        End If

        ' Fills every placeholder still left with defaults: empty fields, proxy checkboxes
        ' checked, serial/USB selected, port "1", 115200 baud and no flow control. The selected
        ' gateway's own placeholders were already consumed above, so these defaults only reach the
        ' forms that don't belong to it.
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$USERID$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PASSWORD$", "")

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SMPPUSERID$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SMPPPASSWORD$", "")

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$ADDITIONALAUTH$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$USEPROXY$", "checked")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SERIALUSBSELECTED$", "selected")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$TCPIPSELECTED$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SERIALPORT$", "1")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$9600SELECTED$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$19200SELECTED$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$38400SELECTED$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$57600SELECTED$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$115200SELECTED$", "selected")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$NONESELECTED$", "selected")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$RTSSELECTED$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$DTRSELECTED$", "")

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MODEMHOSTNAME$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$MODEMPORT$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SIMPIN$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PREFIXPLUS$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SENDSIMPLE$", "")

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$ADDRESSFORMAT$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$SUBJECTFORMAT$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$BODYFORMAT$", "")

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEUSERID$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEPASSWORD$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEADDITIONALAUTH$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICEUSEPROXY$", "checked")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$VOICECOUNTRIES$", "")

        'Now replace configured proxy servers in page
        If sGatewayAdmin.Proxy1 <> "" Then
            ' Host and port are split out of the stored proxy value. An empty proxy skips this
            ' block and is blanked by the clears that follow.
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYADDRESS1$", secommon.GetHostFromURLandPort(sGatewayAdmin.Proxy1))
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYPORT1$", secommon.GetPortFromURL(sGatewayAdmin.Proxy1))
        End If
        If sGatewayAdmin.Proxy2 <> "" Then
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYADDRESS2$", secommon.GetHostFromURLandPort(sGatewayAdmin.Proxy2))
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYPORT2$", secommon.GetPortFromURL(sGatewayAdmin.Proxy2))
        End If

        'This will wipe any proxy info is the interface did not specify
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYADDRESS1$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYADDRESS2$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYPORT1$", "")
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYPORT2$", "")

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYUSERID$", sGatewayAdmin.proxyUserID)
        ' The stored proxy password is decrypted with Handler.decrypt before it is put into the
        ' form.
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$PROXYPASSWORD$", Handler.decrypt(sGatewayAdmin.proxyPassword, Nothing))

        Dim sTemplateOptionsHTML As String = ""

        ' One option per web SMS template. Its data attributes carry overwrite support,
        ' URL-encoded enrol info, an init URL built as protocol, "://", server1 and the
        ' URL-encoded init URI, and the additional-auth prompt. data-trial is "true" only when
        ' bTrial is set and GatewayConfig.trial_available holds for that template file. The option
        ' is selected when its file equals the one kept from the selected web gateway.
        For Each temp As String In sGatewayAdmin.WebTemplates.Keys
            Dim value As Handler_Web.GatewayClass = sGatewayAdmin.WebTemplates.Item(temp)

            sTemplateOptionsHTML &= "<option value=""" & secommon.webdisplay(value.sTemplateFile)
            sTemplateOptionsHTML &= """ data-overwrite=""" & secommon.webdisplay(value.bSupportsOverwrite)
            sTemplateOptionsHTML &= """ data-enrolurl=""" & secommon.webdisplay(seURLEncode(value.sEnrolInfo))
            sTemplateOptionsHTML &= """ & data-initurl=""" & secommon.webdisplay(value.sProtocol & "://" & value.sServer1 & seURLEncode(value.sInitURI))
            sTemplateOptionsHTML &= """ & data-additionalauth=""" & secommon.webdisplay(value.sAdditionalAuthPrompt)
            sTemplateOptionsHTML &= """ & data-trial=""" & If(bTrial = True AndAlso GatewayConfig.trial_available(value.sTemplateFile), "true", "false")
            sTemplateOptionsHTML &= """" & If(sTemplateFile = value.sTemplateFile, "selected", "")
            sTemplateOptionsHTML &= ">" & secommon.webdisplay(value.sName)
            sTemplateOptionsHTML &= "</option>"
        Next
        sTemplateHTML = sTemplateHTML.Replace("$SMSGATEWAYOPTIONS$", sTemplateOptionsHTML)

        '############# SMS over SMPP Gateways.
        sTemplateOptionsHTML = ""
        mydebug.message("a", "goGateways.getting SMPP Templates", "")
        ' Built like the web list but with no trial attribute. The selection compares against the
        ' template file kept from the selected SMPP gateway.
        For Each temp As String In sGatewayAdmin.SmppTemplates.Keys
            Dim value As Handler_Web.GatewayClass = sGatewayAdmin.SmppTemplates.Item(temp)

            sTemplateOptionsHTML &= "<option value=""" & secommon.webdisplay(value.sTemplateFile)
            sTemplateOptionsHTML &= """ data-overwrite=""" & secommon.webdisplay(value.bSupportsOverwrite)
            sTemplateOptionsHTML &= """ data-enrolurl=""" & secommon.webdisplay(seURLEncode(value.sEnrolInfo))
            sTemplateOptionsHTML &= """ & data-initurl=""" & secommon.webdisplay(value.sProtocol & "://" & value.sServer1 & seURLEncode(value.sInitURI))
            sTemplateOptionsHTML &= """ & data-additionalauth=""" & secommon.webdisplay(value.sAdditionalAuthPrompt)
            sTemplateOptionsHTML &= """" & If(sSMPPTemplateFile = value.sTemplateFile, "selected", "")
            sTemplateOptionsHTML &= ">" & value.sName
            sTemplateOptionsHTML &= "</option>"
        Next
        sTemplateHTML = sTemplateHTML.Replace("$SMPPGATEWAYOPTIONS$", sTemplateOptionsHTML)
        '############# SMS over SMPP Gateways.

        sTemplateOptionsHTML = ""
        mydebug.message("a", "goGateways.getting Voice Templates", "")
        ' In the voice list, enrol info goes in without URL encoding, and the init URL is appended
        ' in two pieces. The selection uses the voice gateway's template file.
        For Each temp As String In sGatewayAdmin.VoiceTemplates.Keys
            Dim value As Handler_Web.GatewayClass = sGatewayAdmin.VoiceTemplates.Item(temp)

            sTemplateOptionsHTML &= "<option value=""" & secommon.webdisplay(value.sTemplateFile)
            sTemplateOptionsHTML &= """ data-overwrite=""" & secommon.webdisplay(value.bSupportsOverwrite)
            sTemplateOptionsHTML &= """ data-enrolurl=""" & secommon.webdisplay(value.sEnrolInfo)
            sTemplateOptionsHTML &= """ & data-initurl=""" & secommon.webdisplay(value.sProtocol)
            sTemplateOptionsHTML &= "://" & secommon.webdisplay(value.sServer1 & seURLEncode(value.sInitURI))
            sTemplateOptionsHTML &= """ & data-additionalauth=""" & secommon.webdisplay(value.sAdditionalAuthPrompt)
            sTemplateOptionsHTML &= """" & If(sVoiceTemplateFile = value.sTemplateFile, "selected", "")
            sTemplateOptionsHTML &= ">" & value.sName
            sTemplateOptionsHTML &= "</option>"
        Next
        sTemplateHTML = sTemplateHTML.Replace("$VOICEGATEWAYOPTIONS$", sTemplateOptionsHTML)

        ' Clears $COUNTRIES$ when no selected gateway filled it earlier.
        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$COUNTRIES$", "")

        ' The domain list comes from domainadmin.GetDomains(False). An option is selected when its
        ' value equals the selected gateway's domain.
        Dim sDomainAdmin As New domainadmin
        Dim dDomains As New SortedDictionary(Of String, String)
        dDomains = sDomainAdmin.GetDomains(False)

        Dim sDomainOptionsHTML As String = ""

        For Each temp In dDomains

            sDomainOptionsHTML &= "<option " & If(selectedGateway Is Nothing OrElse temp.Value <> selectedGateway.domain, "", "selected") & ">" & temp.Value & "</option>"

        Next
        ' $DOMAINSNOANY$ gets the plain list. $DOMAINS$ gets the same list with an empty-valued
        ' [any] option in front; that option is never marked, so a gateway with no domain selects
        ' nothing, and the browser shows the first option, [any].
        sTemplateHTML = sTemplateHTML.Replace("$DOMAINSNOANY$", sDomainOptionsHTML)
        sDomainOptionsHTML = "<option value="""">[any]</option>" & sDomainOptionsHTML
        sTemplateHTML = sTemplateHTML.Replace("$DOMAINS$", sDomainOptionsHTML)

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$COUNTRYCODE$", AppEnvironment.sCountryCode)

        ' If the page text is exactly "ERROR" by this point, an empty result is returned and
        ' nothing is sent.
        If sTemplateHTML = "ERROR" Then
            Return ""
        End If

        sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$HELPSECTION$", "index13d")
        ' From the wizard the HTML is returned for the caller to use; otherwise send_data writes
        ' it out and the function returns "".
        If bFromWizard = True Then
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$FROMWIZARD$", "true")
            Return sTemplateHTML
        Else
            sTemplateHTML = secommon.SafeHTMLReplace(sTemplateHTML, "$FROMWIZARD$", "false")
        End If

        send_data(sTemplateHTML, "")

        Return ""

ErrorHandler:
        ' Reached only through the On Error jump, because the normal paths return earlier. Resume
        ' Next continues with the statement after the one that raised the error.
        If Err.Number <> 0 Then
            mydebug.message("a", "goGateways.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
End Module
