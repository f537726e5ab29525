' Handles the admin pages for directory domains and customers: saving one domain's settings,
' deleting selected domains, and rendering the customer list. Each routine reads request fields
' from the shared nvQuery collection, does its work through a new domainadmin object, and ends by
' calling send_data. send_data is given either a finished HTML page or an empty body with a
' redirect URL. Pages are built by loading an HTML template and replacing $TOKEN$ placeholders.
' Domain rows come from da.GetDomains, paired with the per-domain LdapType values read from
' inifile. Every routine uses On Error GoTo, so a runtime error is logged and execution resumes at
' the statement after the one that failed.
Partial Module Main
    ''' <summary>
    ''' Validates and saves the posted domain form. If validation or saving fails, it redisplays the
    ''' form with the entered values and the domain list. On success it redirects, either to the
    ''' wizard's email step or back to the domains page. The return value is always an empty string
    ''' on the paths that return explicitly.
    ''' </summary>
    Private Function goDomainUpdate() As String
        On Error GoTo oops
        Dim sDomainNumber As String = ""
        Dim sDomainname As String = ""
        Dim sNetBiosName As String = ""
        Dim sDomainType As String = ""
        Dim bUseConnector As Boolean = False
        Dim sConnectorAuth As String = ""
        Dim sServer1Name As String = ""
        Dim sServer2Name As String = ""
        Dim sAdminUser As String = ""
        Dim sAdminPassword As String = ""
        Dim sAdminPassword2 As String = ""
        Dim sSearchBase As String = ""
        Dim bServer1UseTLS As Boolean = False
        Dim bServer2UseTLS As Boolean = False
        Dim bSaaSLocalUsers As Boolean = False

        Dim bADAM_FirstLDSServer As Boolean = False
        Dim sADAMPort As String = ""
        Dim sADAMServerToReplicateFrom As String = ""
        Dim bLDSPasscodeOnly As Boolean = False

        Dim sLocalAdminUser As String = ""
        Dim sLocalAdminPassword As String = ""
        Dim sLocalAdminPassword2 As String = ""

        Dim bAddDomain As Boolean = False
        Dim bAddSetup As Boolean = False
        Dim bErrors As Boolean = False
        Dim bDomains_SubDirectory As Boolean = False

        ' Any non-blank fromwizard value marks a request from the setup wizard. That changes the
        ' domain number used, the page the form is embedded in, and the redirect target.
        If IsNullOrBlank(nvQuery, "fromwizard") = False Then
            bDomains_SubDirectory = True
        End If

        ' "add_setup" sets both flags and skips all form parsing and saving below, going straight
        ' to the redirect. "add" creates a new domain from the posted fields. Any other value, or
        ' none, edits an existing domain.
        If IsNullOrBlank(nvQuery, "addoredit") = False Then
            If nvQuery.Item("addoredit") = "add_setup" Then
                bAddDomain = True
                bAddSetup = True
            ElseIf nvQuery.Item("addoredit") = "add" Then
                bAddDomain = True
            End If
        End If

        If bAddSetup = False Then
            If IsNullOrBlank(nvQuery, "domainnumber") = False Then
                sDomainNumber = nvQuery.Item("domainnumber")
            End If
            If IsNullOrBlank(nvQuery, "domainname") = False Then
                sDomainname = nvQuery.Item("domainname")
            End If
            If IsNullOrBlank(nvQuery, "netbiosname") = False Then
                sNetBiosName = nvQuery.Item("netbiosname")
            End If
            If IsNullOrBlank(nvQuery, "domaintype") = False Then
                sDomainType = nvQuery.Item("domaintype")
            End If

            ' CBool accepts strings such as "True", "False" or a number, where any non-zero number
            ' gives True.
            If nvQuery.Item("useconnector") Is Nothing = False Then
                If CBool(nvQuery.Item("useconnector")) = True Then
                    bUseConnector = True
                End If
            End If
            If IsNullOrBlank(nvQuery, "ConnectorAuth") = False Then
                sConnectorAuth = nvQuery.Item("ConnectorAuth")
            End If
            If IsNullOrBlank(nvQuery, "server1name") = False Then
                sServer1Name = nvQuery.Item("server1name")
            End If
            If IsNullOrBlank(nvQuery, "server2name") = False Then
                sServer2Name = nvQuery.Item("server2name")
            End If
            If IsNullOrBlank(nvQuery, "adminuser") = False Then
                sAdminUser = nvQuery.Item("adminuser")
            End If
            If IsNullOrBlank(nvQuery, "adminpassword") = False Then
                sAdminPassword = nvQuery.Item("adminpassword")
            End If
            If IsNullOrBlank(nvQuery, "adminpassword2") = False Then
                sAdminPassword2 = nvQuery.Item("adminpassword2")
            End If

            ' A mismatch only records the error; parsing carries on so every entered value can be
            ' put back into the redisplayed form.
            If sAdminPassword <> sAdminPassword2 Then
                sMessage = "Error: Admin passwords must match"
                bErrors = True
            End If

            If IsNullOrBlank(nvQuery, "searchbase") = False Then
                sSearchBase = nvQuery.Item("searchbase")
            End If
            If IsNullOrBlank(nvQuery, "use_ssl1") = False Then
                bServer1UseTLS = CBool(nvQuery.Item("use_ssl1"))
            End If
            If IsNullOrBlank(nvQuery, "use_ssl2") = False Then
                bServer2UseTLS = CBool(nvQuery.Item("use_ssl2"))
            End If

            If IsNullOrBlank(nvQuery, "ldsreplica") = False Then
                bADAM_FirstLDSServer = CBool(nvQuery.Item("ldsreplica"))
            End If
            If IsNullOrBlank(nvQuery, "ldspasscodeonly") = False Then
                bLDSPasscodeOnly = CBool(nvQuery.Item("ldspasscodeonly"))
            End If
            If IsNullOrBlank(nvQuery, "adamport") = False Then
                sADAMPort = nvQuery.Item("adamport")
            End If
            If IsNullOrBlank(nvQuery, "ldsreplicaserver") = False Then
                sADAMServerToReplicateFrom = nvQuery.Item("ldsreplicaserver")
            End If

            If IsNullOrBlank(nvQuery, "localadminuser") = False Then
                sLocalAdminUser = nvQuery.Item("localadminuser")
            End If
            If IsNullOrBlank(nvQuery, "localadminpassword") = False Then
                sLocalAdminPassword = nvQuery.Item("localadminpassword")
            End If
            If IsNullOrBlank(nvQuery, "localadminpassword2") = False Then
                sLocalAdminPassword2 = nvQuery.Item("localadminpassword2")
            End If

            ' The local admin password pair is compared only when adding an ADAM domain. Edits and
            ' other types accept mismatched values.
            If bAddDomain = True And sDomainType.ToLower = "adam" Then
                If sLocalAdminPassword <> sLocalAdminPassword2 Then
                    sMessage = "Error: Password for local user must match"
                    bErrors = True
                End If
            End If

            ' The wizard always works on domain 1, and an edit that posts no number also falls
            ' back to 1. For adds outside the wizard this value is replaced further down by the
            ' next free number.
            If sDomainNumber = "" Or bDomains_SubDirectory = True Then
                sDomainNumber = "1"
            End If

            ' Port 636 is the standard LDAPS port, so the TLS checkbox is stored as a ":636"
            ' suffix on the server name. For example, "dc1" with TLS on becomes "dc1:636", and
            ' "dc1:636" with TLS off becomes "dc1". The check for an existing suffix keeps a
            ' resubmitted form from producing "dc1:636:636".
            If bServer1UseTLS = True Then
                If sServer1Name.Contains(":636") = False Then
                    sServer1Name &= ":636"
                End If
            Else
                sServer1Name = sServer1Name.Replace(":636", "")
            End If
            If bServer2UseTLS = True Then
                If sServer2Name.Contains(":636") = False Then
                    sServer2Name &= ":636"
                End If
            Else
                sServer2Name = sServer2Name.Replace(":636", "")
            End If

            ' The domainadmin object gathers every setting first. Nothing is written until
            ' UpdateDomainSettings is called.
            Dim da As New domainadmin

            If bAddDomain = True Then
                da.bAdd_New_Domain = True
            End If
            ' The type is matched case-insensitively. An unrecognised or empty type matches no
            ' case, so LDAPTYPE keeps whatever value domainadmin starts with.
            Select Case sDomainType.ToLower
                Case "ad"
                    da.LDAPTYPE = domainadmin.eLDAPType.AD
                Case "adam"
                    da.LDAPTYPE = domainadmin.eLDAPType.ADAM
                Case "edirectory"
                    da.LDAPTYPE = domainadmin.eLDAPType.eDirectory
                Case "sun"
                    da.LDAPTYPE = domainadmin.eLDAPType.Sun
                Case "openldap"
                    da.LDAPTYPE = domainadmin.eLDAPType.OpenLdap
            End Select
            da.sNetBiosName = sNetBiosName
            da.sLdapBase = sSearchBase
            da.sAdminUserID = sAdminUser
            da.sAdminPassword = sAdminPassword
            da.sLdapServer1 = sServer1Name
            da.sLdapServer2 = sServer2Name
            da.bServer1UseTLS = bServer1UseTLS
            da.bServer2UseTLS = bServer2UseTLS
            da.bSAASLocalUsers = bSaaSLocalUsers
            da.sCustomerLicense = AppEnvironment.sLicense
            da.sMicrosoftAdminUser = sLocalAdminUser
            da.sMicrosoftAdminPassword = sLocalAdminPassword
            da.bUseConnector = bUseConnector
            da.sConnectorAuth = sConnectorAuth

            da.sDomainName = sDomainname
            ' LDS install settings are passed on only for ADAM domains and only when SaaS mode is
            ' off. In every other case these fields of da are left unset.
            If AppEnvironment.bSAASEnabled = False Then
                If da.LDAPTYPE = domainadmin.eLDAPType.ADAM Then
                    If bADAM_FirstLDSServer Then
                        da.LDSInstallType = domainadmin.eLDSInstallType.Replica
                    Else
                        da.LDSInstallType = domainadmin.eLDSInstallType.FirstServer
                    End If
                    da.sLDSPort = sADAMPort
                    da.sLDSServerToReplicateFrom = sADAMServerToReplicateFrom
                    da.sDomainName = sDomainname
                    da.sAdminPassword = sAdminPassword
                    da.bLDSPasscodeOnly = bLDSPasscodeOnly
                End If
            End If
            ' Asking domainadmin for the next number is what makes an add create a new domain
            ' instead of overwriting the number taken from the form.
            If bAddDomain = True And bDomains_SubDirectory = False Then
                sDomainNumber = da.GetNextAvailableDomainNumber
            End If
            ' OrElse short-circuits, so UpdateDomainSettings is never called once validation has
            ' failed. An error message from domainadmin replaces the validation message only when
            ' it is non-empty.
            If bErrors = True OrElse da.UpdateDomainSettings(sDomainNumber) = False Then
                If da.sErrorMessage <> "" Then
                    sMessage = da.sErrorMessage
                End If
                mydebug.message("a", "goDomainUpdate.---------- WARNING ERROR " & sMessage, "")

                ' Row template for the domain list: one table row whose placeholders are filled
                ' once per domain. The checkbox value carries the domain number, which
                ' goDomainDelete later reads from the delete-domains field.
                Dim sb As New Text.StringBuilder
                Dim sRowClass As String = ""
                sb.Append("<tr class=""$ROWCLASS$"">")
                sb.Append("<td><div class=""checkbox""><label><input type=""checkbox"" name=""delete-domains"" value=""$DOMAINNUMBER$"" /><span></span></label></div></td>")
                sb.Append("<td><span class=""domain-name"">$DOMAIN$</span></td>")
                sb.Append("<td>$DOMAINTYPE$</td>")
                sb.Append("</tr>")

                Dim sMultiDomainList As String = ""
                Dim sDomain As String = ""
                Dim sDomainNumber2 As String = ""
                Dim sDomainType2 As String = ""

                ' The type values are keyed by domain number followed by "LdapType", for example
                ' "2LdapType" for domain 2. The lookup inside the loop builds the same key.
                Dim htLdapType As Hashtable = inifile.GetValuesForAllDomains("LdapType")

                Dim domainlist As SortedDictionary(Of String, String) = da.GetDomains(False)
                Dim sLdapMultiDomainArray As New List(Of String)

                mydebug.message("a", "goDomains.sLdapMultiDomain = " & AppEnvironment.sLdapMultiDomain, "")
                ' Splitting with RemoveEmptyEntries turns "a,,b," into just "a" and "b". The
                ' resulting list is not read later in this routine.
                sLdapMultiDomainArray = AppEnvironment.sLdapMultiDomain.Split(",".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries).ToList
                Dim sDomainList As New List(Of String)

                For Each kvp As KeyValuePair(Of String, String) In domainlist
                    Dim sListDomainName As String = ""
                    Dim sListDomainNumber As String = ""
                    Dim sLdapType As String = ""

                    mydebug.message("a", "goDomains.sDomain = " & kvp.Value, "")
                    sListDomainName = kvp.Value
                    sListDomainNumber = kvp.Key
                    sLdapType = htLdapType(sListDomainNumber & "LdapType")
                    ' ToString produces a fresh copy of the row template for each domain. Each
                    ' value goes through webdisplay before it is substituted, and the filled rows
                    ' are appended in the sorted key order of domainlist.
                    sMultiDomainList &= sb.ToString.Replace("$DOMAIN$", secommon.webdisplay(sListDomainName)).Replace("$DOMAINNUMBER$", secommon.webdisplay(sListDomainNumber)).Replace("$DOMAINTYPE$", secommon.webdisplay(sLdapType)).Replace("$ROWCLASS$", secommon.webdisplay(sRowClass))
                Next
                Dim sTemp As String = ""
                ' In the wizard the page is just the $ADDEDIT$ token, so after the next line it
                ' holds only the settings form. Otherwise the form is embedded inside the full
                ' Domains.html page.
                If bDomains_SubDirectory = True Then
                    sTemp = "$ADDEDIT$"
                Else
                    sTemp = secommon.GetMultiDomainTemplate(sTemplate, "Domains.html", sAdministrator)
                End If
                sTemp = sTemp.Replace("$ADDEDIT$", secommon.GetMultiDomainTemplate(sTemplate, "domain_settings.html", sAdministrator))

                sTemp = secommon.SafeHTMLReplace(sTemp, "$DOMAINNAME$", sDomainname)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$DOMAINNUMBER$", sDomainNumber)
                mydebug.message("a", "goDomains.sDomainType= " & sDomainType, "")
                ' Only the case for the posted type fills its own placeholders, and it does so
                ' before the blanket clearing below. The clearing then removes whatever tokens
                ' that case did not use, so no raw $TOKEN$ text reaches the browser.
                Select Case sDomainType.ToLower
                    Case "ad"
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_AD$", "selected")
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$NETBIOS$", sNetBiosName)
                    Case "edirectory"
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_eDirectory$", "selected")
                    Case "openldap"
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_OpenLDAP$", "selected")
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$SEARCHBASE$", sSearchBase)
                    Case "sun"
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_Sun$", "selected")
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$SEARCHBASE$", sSearchBase)
                    Case "adam"
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_Adam$", "selected")
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMPORT$", sADAMPort)
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINUSER$", sLocalAdminUser)
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINPASSWORD$", sLocalAdminPassword)
                        sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINPASSWORD2$", sLocalAdminPassword2)

                End Select
                sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMPORT$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SEARCHBASE$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_AD$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_eDirectory$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_OpenLDAP$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_Sun$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SELECTED_Adam$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$NETBIOS$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINUSER$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINPASSWORD$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINPASSWORD2$", "")
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SERVER1$", sServer1Name)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$SERVER2$", sServer2Name)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$ADMINUSER$", sAdminUser)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$ADMINPASSWORD$", sAdminPassword)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$ADMINPASSWORD2$", sAdminPassword2)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$USECONNECTOR$", If(bUseConnector, "checked", ""))
                sTemp = secommon.SafeHTMLReplace(sTemp, "$CONNECTORAUTH$", sConnectorAuth)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$CONNECTORDOMAIN$", sDomainNumber)
                sTemp = secommon.SafeHTMLReplace(sTemp, "$LDSPASSCODEONLY$", If(bLDSPasscodeOnly, "checked", ""))
                ' The checkbox state is read back from the normalised server name rather than from
                ' the posted flag. After the normalisation above, both always agree.
                If sServer1Name.Contains(":636") Then
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$USESSL1$", "checked")
                Else
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$USESSL1$", "")
                End If
                If sServer2Name.Contains(":636") Then
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$USESSL2$", "checked")
                Else
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$USESSL2$", "")
                End If
                ' Plain Replace is used here because the list is markup already built from rows
                ' whose values were passed through webdisplay.
                sTemp = sTemp.Replace("$DOMAINLIST$", sMultiDomainList)

                If bAddDomain = True Then
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADDOREDIT$", "add")
                Else
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADDOREDIT$", "edit")
                End If
                ' Sets the two replication radio buttons so that exactly one is checked. The
                ' replica source server is shown only when the "false" option is the selected one.
                If bADAM_FirstLDSServer = True Then
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMREPLICATETRUE$", "checked")
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMREPLICATEFALSE$", "")
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMREPLICATESERVER$", "")
                Else
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMREPLICATETRUE$", "")
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMREPLICATEFALSE$", "checked")
                    sTemp = secommon.SafeHTMLReplace(sTemp, "$ADAMREPLICATESERVER$", sADAMServerToReplicateFrom)
                End If


                ' In the wizard the form is handed to goWizard under the "domain" section, which
                ' sends the response itself. Outside the wizard the content is wrapped in the
                ' domains page template.
                If bDomains_SubDirectory = True Then
                    nvQuery.Item("section") = "domain"
                    goWizard(sTemp)
                    Return ""
                Else
                    sTemp = GetTemplate("domains", True).Replace("$CONTENT$", sTemp)
                End If
                ' GetTemplate signals failure with the literal "ERROR". In that case nothing is
                ' sent.
                If sTemp = "ERROR" Then
                    Return ""
                End If

                send_data(sTemp, "")
                Return ""
            Else
                ' The message is set only on the save-success path. Both the save-success path and
                ' add_setup, which skips saving, fall through to the redirect below.
                sMessage = "OK: Domain settings updated"
            End If

        End If


        If bDomains_SubDirectory = True Then
            ' The wizard continues at its email section. The nonce from the cookie is added to
            ' every redirect URL built here.
            Dim sURL As String = sAdminURL & "?action=wizard&section=email" & "&senonce=" & sCookieNonce
            mydebug.message("a", "goDomainUpdate.sending " & sURL & " as redirect location", "")
            send_data("", sURL)
        Else

            Dim sDomainQuery As String = ""
            Dim sAddDomain As String = ""
            ' The domain name is appended without encoding. AddDomain=true is added only for
            ' add_setup, so the target page can open in add mode.
            If Not String.IsNullOrWhiteSpace(sDomainname) Then
                sDomainQuery = "&DomainName=" & sDomainname
            End If
            If bAddSetup = True Then
                sAddDomain = "&AddDomain=true"
            End If
            Dim sURL As String = sAdminURL & "?action=domains" & sAddDomain & sDomainQuery & "&senonce=" & sCookieNonce
            mydebug.message("a", "goDomainUpdate.sending " & sURL & " as redirect location", "")
            send_data("", sURL)
            Return ""
        End If


' Normal paths return or fall through to this label with Err.Number at 0, which does nothing.
' After an error, Resume Next continues at the statement following the one that failed, so the
' routine keeps going after logging.
oops:
        If Err.Number Then
            mydebug.message("a", "goDomainUpdate.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Deletes every domain number posted in delete-domains, then redirects back to the domains
    ''' page whether or not anything was deleted.
    ''' </summary>
    Private Sub goDomainDelete()
        On Error GoTo ouch
        Dim sDomainNumbers As String = ""
        Dim sNumbers As New List(Of String)
        If IsNullOrBlank(nvQuery, "delete-domains") = False Then
            ' The field is URL-decoded before splitting. Checked boxes that share a name arrive as
            ' one comma-joined value, for example "2,3", which leads to DeleteDomain("2") and then
            ' DeleteDomain("3").
            sDomainNumbers = seURLDecode(nvQuery.Item("delete-domains"))
        End If
        ' A missing or blank field leaves the list empty, so the loop does nothing and only the
        ' redirect is sent.
        If Not String.IsNullOrWhiteSpace(sDomainNumbers) Then
            sNumbers = sDomainNumbers.Split(",").ToList
        End If
        Dim da As New domainadmin
        For Each sNumber As String In sNumbers
            da.DeleteDomain(sNumber)
        Next
        Dim sURL As String = sAdminURL & "?action=domains" & "&senonce=" & sCookieNonce
        mydebug.message("a", "goDomainUpdate.sending " & sURL & " as redirect location", "")
        send_data("", sURL)
        Exit Sub


' An error thrown by one DeleteDomain call is logged and Resume Next moves on to the following
' statement. The remaining numbers are still processed and the redirect is still sent.
ouch:
        If Err.Number Then
            mydebug.message("a", "goDomainDelete.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Renders the customer page: a table of every configured domain together with a form in add or
    ''' edit mode. Optional domainname and AddDomain query values shape that form.
    ''' </summary>
    Private Sub goCustomers()
        On Error GoTo ouch
        mydebug.message("a", "goCustomers.Called", "")
        Dim sDomainname As String = ""
        If IsNullOrBlank(nvQuery, "domainname") = False Then
            sDomainname = seURLDecode(nvQuery.Item("domainname"))
        End If
        Dim sMultiDomainList As String = ""
        Dim bAdd As Boolean = False

        ' Any non-blank AddDomain value switches the form to add mode. This is the parameter
        ' goDomainUpdate adds to its redirect after add_setup.
        If IsNullOrBlank(nvQuery, "AddDomain") = False Then
            bAdd = True
        End If

        If AppEnvironment.bSAASEnabled = True Then
        End If

        ' Same row template as in goDomainUpdate, with an extra column that also shows the domain
        ' number. The $DOMAINNUMBER$ token fills both the checkbox value and that column.
        Dim sb As New Text.StringBuilder
        Dim sRowClass As String = ""
        sb.Append("<tr class=""$ROWCLASS$"">")
        sb.Append("<td><div class=""checkbox""><label><input type=""checkbox"" name=""delete-domains"" value=""$DOMAINNUMBER$"" /><span></span></label></div></td>")
        sb.Append("<td><span class=""domain-name"">$DOMAINNUMBER$</span></td>")
        sb.Append("<td><span class=""domain-name"">$DOMAIN$</span></td>")
        sb.Append("<td>$DOMAINTYPE$</td>")
        sb.Append("</tr>")

        Dim sDomain As String = ""
        Dim sDomainNumber As String = ""
        Dim sDomainType As String = ""

        Dim da As New domainadmin
        Dim htLdapType As Hashtable = inifile.GetValuesForAllDomains("LdapType")
        Dim domainlist As SortedDictionary(Of String, String) = da.GetDomains(False)
        Dim sLdapMultiDomainArray As New List(Of String)

        mydebug.message("a", "goCustomers.sLdapMultiDomain = " & AppEnvironment.sLdapMultiDomain, "")
        sLdapMultiDomainArray = AppEnvironment.sLdapMultiDomain.Split(",".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries).ToList
        Dim sDomainList As New List(Of String)

        For Each kvp As KeyValuePair(Of String, String) In domainlist

            mydebug.message("a", "goCustomers.sDomain = " & kvp.Value, "")
            sDomain = kvp.Value
            sDomainNumber = kvp.Key
            ' The type comes from the same "<number>LdapType" key pattern. A domain with no stored
            ' type displays whatever webdisplay makes of the missing value.
            sDomainType = htLdapType(sDomainNumber & "LdapType")
            sMultiDomainList &= sb.ToString.Replace("$DOMAIN$", secommon.webdisplay(sDomain)).Replace("$DOMAINNUMBER$", secommon.webdisplay(sDomainNumber)).Replace("$DOMAINTYPE$", secommon.webdisplay(sDomainType)).Replace("$ROWCLASS$", secommon.webdisplay(sRowClass))
        Next

        Dim sTemp As String = ""
        sTemp = secommon.GetMultiDomainTemplate(sTemplate, "Customers.html", sAdministrator)

        ' A supplied domain name pre-fills the form. The licence key is always blanked. The local
        ' admin placeholders are cleared only when no domain name is given.
        If sDomainname <> "" Then
            sTemp = secommon.SafeHTMLReplace(sTemp, "$DOMAINNAME$", sDomainname)
            sTemp = secommon.SafeHTMLReplace(sTemp, "$LICENCEKEY$", "")
        Else
            sTemp = secommon.SafeHTMLReplace(sTemp, "$DOMAINNAME$", "")
            sTemp = secommon.SafeHTMLReplace(sTemp, "$LICENCEKEY$", "")
            sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINUSER$", "")
            sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINPASSWORD$", "")
            sTemp = secommon.SafeHTMLReplace(sTemp, "$LOCALADMINPASSWORD2$", "")
        End If
        ' The list markup is inserted with plain Replace because its values were already passed
        ' through webdisplay row by row.
        sTemp = sTemp.Replace("$DOMAINLIST$", sMultiDomainList)
        If bAdd = True Then
            sTemp = secommon.SafeHTMLReplace(sTemp, "$ADDOREDIT$", "add")
        Else
            sTemp = secommon.SafeHTMLReplace(sTemp, "$ADDOREDIT$", "edit")
        End If

        ' The customer content is wrapped in the "customers" page template. As in goDomainUpdate,
        ' a result of "ERROR" means nothing is sent.
        sTemp = GetTemplate("customers", True).Replace("$CONTENT$", sTemp)

        If sTemp = "ERROR" Then
            Exit Sub
        End If
        send_data(sTemp, "")
        Exit Sub

' Errors are logged and Resume Next continues at the following statement, so a failure partway
' through can still produce a page with some placeholders unfilled.
ouch:
        If Err.Number Then
            mydebug.message("a", "goCustomers.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
End Module
