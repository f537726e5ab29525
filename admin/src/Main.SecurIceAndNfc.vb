Imports System.IO
Imports adminAPI.adminfunctions


Partial Module Main

#Region "SecurICE Code"

    ''' <summary>
    ''' Renders the SecurICE settings page for one domain. It resolves the domain and applies the
    ''' license, then switches the directory connection according to the caller's role. It then
    ''' fills the ICE template with the current enabled state, both SMS message texts and the domain
    ''' selector before sending it.
    ''' </summary>
    Private Sub GoSecurICE()
        ' Any runtime error jumps to eh, is logged, and execution resumes at the statement after
        ' the failing one, so a failed step leaves its variable as it was instead of stopping the
        ' page.
        On Error GoTo eh


        mydebug.message("a", "goSecurICE.Started", "")
        Dim sDomain As String
        ' The domain starts as the primary domain and is replaced by the domainname query value.
        ' For a help desk admin under SaaS it is replaced again by the text after the first "@" of
        ' the administrator name. With no "@", InStr returns 0 and Mid starts at 1, giving the
        ' whole name.
        sDomain = AppEnvironment.sLdapPrimaryDomain
        If Not IsNullOrBlank(nvQuery, "domainname") Then
            sDomain = nvQuery("domainname")
        End If
        If bHelpDeskAdmin And AppEnvironment.bSAASEnabled Then
            sDomain = Mid(sAdministrator, InStr(sAdministrator, "@") + 1)
        End If


        ' Both selected-domain globals are set here so that later shared calls such as
        ' ConstructDomainOptions work on the same domain as this page.
        sSelectedDomain = sDomain
        sSelectedDomainNumber = domainnumber(sSelectedDomain)

        mydebug.message("a", "goSecurICE.DomainName=" & sDomain, "")
        Dim i As String
        ' Held as a String but passed both to CBool and to remoteldap; under SaaS, CBool turns a
        ' nonzero domain number into True for dolicense.
        i = domainnumber(sDomain)


        If AppEnvironment.bSAASEnabled Then
            dolicense("", CBool(i), "1")
        Else
            dolicense("", True, "1")
        End If

        ' Full and config admins must first bind to domain 1, and a failure there ends the request
        ' with an error. A help desk admin with CSP binds straight to the selected domain and the
        ' result is not checked. Every other role is refused.
        If bFullAdmin Or bConfigAdmin Then
            mydebug.message("a", "goSecurICE.config menu is allowed", "")
            mydebug.message("a", "goSecurICE.setting up for primary domain (1)", "")
            If Not seldap.remoteldap(1) Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Exit Sub
            End If
        Else
            If bHelpDeskAdmin AndAlso AppEnvironment.bCSPEnabled Then
                seldap.remoteldap((i))
            Else
                mydebug.message("a", "goSecurICE.config menu is blocked sending error", "")
                Senderror("You do not have access to this menu", False)
                Exit Sub
            End If
        End If

        ' The group deploy name is cleared before getconfig loads the selected domain's
        ' configuration.
        envm.sGroupDeployGroupName = ""
        envm.getconfig(i)

        Dim sICEext As String
        sICEext = ""
        ' Make sure we are in the right domain before doing ldap
        Dim theadmin As seldap.LocalAdmin0
        ' The page template is picked per administrator through GetMultiDomainTemplate; its
        ' placeholders are replaced below.
        sICEext = secommon.GetMultiDomainTemplate(sTemplate, "SecurICE.html", sAdministrator)


        ' Rebinds to the selected domain because the role check above may have left the connection
        ' on domain 1, and GetLocalAdmin0 reads from whichever domain is bound.
        seldap.remoteldap((i))
        theadmin = seldap.GetLocalAdmin0
        ' Exactly one of the two radio placeholders receives "checked", matching the stored
        ' bIceEnabled flag.
        If theadmin.bIceEnabled Then
            sICEext = secommon.SafeHTMLReplace(sICEext, "$ICETRUE$", "checked")
            sICEext = secommon.SafeHTMLReplace(sICEext, "$ICEFALSE$", "")
        Else
            sICEext = secommon.SafeHTMLReplace(sICEext, "$ICETRUE$", "")
            sICEext = secommon.SafeHTMLReplace(sICEext, "$ICEFALSE$", "checked")
        End If
        '
        ' Setting values of Text Area For  SMS ICE token
        '
        Dim sICEenabletext As String
        ' The SMS texts come from the same smsice.txt and smsicedisable.txt files that
        ' goSecurICEUpdate writes, so the text areas show what was last saved.
        sICEenabletext = secommon.GetMultiDomainTemplate(sSMSTemplate, "smsice.txt", sAdministrator)

        Dim sICEdisabletext As String
        sICEdisabletext = secommon.GetMultiDomainTemplate(sSMSTemplate, "smsicedisable.txt", sAdministrator)

        sICEext = secommon.SafeHTMLReplace(sICEext, "$ICEENABLEMESSAGETEXT$", sICEenabletext)
        sICEext = secommon.SafeHTMLReplace(sICEext, "$ICEDISABLEMESSAGETEXT$", sICEdisabletext)

        ' The options are joined with no separator, and the disabled string and replacement are
        ' substituted into the template alongside them.
        Dim dOptions As DomainOptions = ConstructDomainOptions(sDomain, False, False, "all")
        sICEext = sICEext.Replace("$DOMAINOPTIONS$", String.Join("", dOptions.Options))
        sICEext = sICEext.Replace("$DOMAINDISABLED$", dOptions.DisabledString)
        sICEext = sICEext.Replace("$DOMAINREPLACEMENT$", dOptions.DisabledReplacement)

        Dim sICE As String
        sICE = GetTemplate("ice", True)
        ' The ERROR check runs after wrapping, so it only matches when the whole resulting page is
        ' that word.
        sICEext = sICE.Replace("$CONTENT$", sICEext)

        If (sICEext = "ERROR") Then Exit Sub
        send_data(sICEext, "")
        Exit Sub
eh:
        If (Err.Number <> 0) Then
            mydebug.message("a", "goSECURICE.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Saves SecurICE settings from the posted form. It validates and writes the two SMS templates
    ''' and updates the encoded admin record in the directory when ICE is being switched on. It then
    ''' stores the flag in the local admin entry and a per-domain control file, and redirects back
    ''' to the ICE page.
    ''' </summary>
    Private Sub goSecurICEUpdate()
        Dim sNewAdminData As String = Nothing
        ' Errors are logged, sMessage becomes "Error, " plus the description, and execution
        ' continues with the next statement.
        On Error GoTo eh


        If AppEnvironment.bSyncServerINI Then
            sMessage = "OK"
        Else
            sMessage = "OK, you need to copy server.ini to all replica servers"
        End If

        ' The same roles are allowed as on the view page, but they are checked together here and
        ' no rebind happens at this point.
        If bFullAdmin Or bConfigAdmin Or (bHelpDeskAdmin AndAlso AppEnvironment.bCSPEnabled) Then
            mydebug.message("a", "goSecurICEUpdate.config menu is allowed", "")
        Else
            mydebug.message("a", "goSecurICEUpdate.config menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If
        Dim sDomain As String
        ' Domain resolution repeats GoSecurICE's order of precedence so that the update targets
        ' the domain the page showed.
        sDomain = AppEnvironment.sLdapPrimaryDomain
        If Not IsNullOrBlank(nvQuery, "domainname") Then
            sDomain = nvQuery("domainname")
        End If
        If bHelpDeskAdmin And AppEnvironment.bSAASEnabled Then
            sDomain = Mid(sAdministrator, InStr(sAdministrator, "@") + 1)
        End If
        mydebug.message("a", "goSecurICEUpdate.Domain=" & sDomain, "")
        Dim idomainNumber As Integer
        idomainNumber = domainnumber(sDomain)
        ' inifile and envm are pointed at this domain before beginMultiUpdate, so the batched
        ' settings belong to it.
        inifile.iDomainNumber = idomainNumber
        envm.getconfig(idomainNumber)


        If AppEnvironment.bSAASEnabled Then
            dolicense("", CBool(idomainNumber.ToString), "1")
        Else
            dolicense("", True, "1")
        End If

        Dim bICEenabled As Boolean
        bICEenabled = False
        ' The GoTo jumps to nice below skip the rest of the update, but still reach endMultiUpdate
        ' and the redirect.
        inifile.beginMultiUpdate()

        If Not IsNullOrBlank(nvQuery, "ICEenabled") Then
            ' A missing ICEenabled value leaves bICEenabled False, which is treated as a disable.
            bICEenabled = CBool(nvQuery("ICEenabled"))
        End If

        If Not IsNullOrBlank(nvQuery, "ICEMESSAGE1") Then
            Dim smsMessage As String
            smsMessage = nvQuery("ICEMESSAGE1") ' SMS ICE enable message
            smsMessage = seURLDecode(smsMessage)

            mydebug.message("a", "goSecurICEUpdate.ice enable message=" & smsMessage, "")


            ' After URL decoding, the enable message must contain $PASSCODE$ and be at most 160
            ' characters. Failing either rule only sets sMessage and leaves the file unchanged;
            ' for example, a 170-character message gives "...must be less than 160 not 170".
            If Not smsMessage.Contains("$PASSCODE$") Then
                sMessage = "Error, Enable message must contain $PASSCODE$"
            Else
                If (smsMessage.Length > 160) Then
                    sMessage = "Error, Enable message is too long, must be less than 160 not " & smsMessage.Length
                Else
                    mydebug.message("a", "goSecurICEUpdate.updating smsice.txt with " & smsMessage, "")
                    Dim iFile As StreamWriter
                    ' StreamWriter overwrites the file, so each save replaces the whole template.
                    iFile = New StreamWriter(sSMSTemplate & "smsice.txt")
                    iFile.Write(smsMessage)
                    iFile.Close()
                End If
            End If
        End If

        ' Set value for SMS ice disable message
        If Not IsNullOrBlank(nvQuery, "ICEMESSAGE2") Then
            Dim smsMessage2 As String
            smsMessage2 = nvQuery("ICEMESSAGE2") 'SMS ICE disable message
            smsMessage2 = seURLDecode(smsMessage2)

            mydebug.message("a", "goSecurICEUpdate.ice disable message=" & smsMessage2, "")

            ' The disable message has only the length rule; no placeholder is required.
            If (smsMessage2.Length > 160) Then
                sMessage = "Error, Disable message is too long, must be less than 160 not " & smsMessage2.Length
            Else
                mydebug.message("a", "goSecurICEUpdate.updating smsicedisable.txt with " & smsMessage2, "")
                Dim iFile As StreamWriter
                iFile = New StreamWriter(sSMSTemplate & "smsicedisable.txt")
                iFile.Write(smsMessage2)
                iFile.Close()
            End If
        End If


        ' Under SaaS the admin record is read from the current domain, otherwise from domain 1,
        ' and a failed bind ends the request with an error.
        If AppEnvironment.bSAASEnabled = True Then
            mydebug.message("a", "goSecurICEUpdate.setting up for Current Domain", "")
            If Not seldap.remoteldap(idomainNumber.ToString()) Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Exit Sub
            End If
        Else
            mydebug.message("a", "goSecurICEUpdate.setting up for primary domain (1)", "")
            If Not seldap.remoteldap(1) Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Exit Sub
            End If
        End If

        Dim sAdminData As String
        ' The record is treated as a fixed-position string. The code reads the flag at index 25,
        ' the used days at 26-27 and a five-character day number at 34-38, and copies the other
        ' ranges unchanged.
        sAdminData = seldap.GetAdminData

        mydebug.message("a", "goSecurICEUpdate.Existing Admin User Data=" & sAdminData, "")
        Dim smybICEenabled As String

        If bICEenabled Then
            smybICEenabled = "1"
        Else
            smybICEenabled = "0"
        End If


        ' Any earlier message not starting with "Error" is collapsed to "OK", which also replaces
        ' the replica-copy reminder set above.
        If Left(sMessage, 5) <> "Error" Then sMessage = "OK"
        Dim today As Date
        Dim datFrom As Date = New Date(2000, 1, 1)


        Dim fdate As Date
        today = Date.Now
        fdate = Now()

        Dim lNumDaysAfter20000101 As Long
        ' sDate is the whole-day count since datFrom, left-padded to five characters only below
        ' 10000: 9500 becomes "09500", while 10500 stays "10500".
        lNumDaysAfter20000101 = DateDiff(DateInterval.Day, datFrom, today)
        mydebug.message("a", "goSecurICEUpdate.Number Of Days After 1/1/2000= " & lNumDaysAfter20000101, "")
        If (lNumDaysAfter20000101 < 10000) Then
            sDate = "0" & lNumDaysAfter20000101
        Else
            sDate = lNumDaysAfter20000101
        End If

        Dim bDidupdate As Boolean
        bDidupdate = False
        ' The record is rewritten only when ICE is being turned on and the stored flag is "0" or
        ' "#". A disable, or an enable with any other stored flag, leaves the directory record as
        ' it is.
        If (sAdminData.Substring(25, 1) = "0" And bICEenabled = True) Or (sAdminData.Substring(25, 1) = "#" And bICEenabled = True) Then
            bDidupdate = True
            ' this is a enable of ice for first time of the day
            Dim iICEUsedDays As Integer
            Dim iICEDate As String

            iICEDate = sAdminData.Substring(34, 5)
            mydebug.message("a", "goSecurICEUpdate.Existing Date=" & iICEDate, "")
            iICEUsedDays = CInt(sAdminData.Substring(26, 2))
            mydebug.message("a", "goSecurICEUpdate.Existing Used Days=" & iICEUsedDays, "")

            If AppEnvironment.bSAASEnabled Then
                dolicense("", CBool(idomainNumber.ToString), "1")
            Else
                dolicense("", True, "1")
            End If

            Dim sReset As String

            ' The stored five-digit value is added as days to rdate's starting value to produce
            ' the reset date shown in the error text.
            sReset = sAdminData.Substring(34, 5)
            Dim iReset As Long
            iReset = CLng(sReset)
            Dim rdate As New Date(2001, 1, 1)
            rdate = rdate.AddDays(iReset)
            mydebug.message("a", "goSecurICEUpdate.Reset Date=" & rdate.ToLongDateString, "")
            mydebug.message("a", "goSecurICEUpdate.bIceEnabled=" & bICEenabled, "")

            If bICEenabled Then

                ' Either limit failing sets the error and jumps to nice, which skips the directory
                ' write, the local flag and the control file.
                If lICEDaysRemaining < 1 Then
                    sMessage = "Error, You have used up all available ICE days until " & rdate.ToLongDateString
                    GoTo nice
                End If
                If sIceMaxUsers = "0" Then
                    sMessage = "Error, License Does Not Include Any ICE Users "
                    GoTo nice
                End If


                ' increment days used


                mydebug.message("a", "goSecurICEUpdate.Added one to used days", "")
                ' The used-days count grows by one for each qualifying enable, and the stored date
                ' takes today's sDate only while it is still "00000".
                iICEUsedDays = iICEUsedDays + 1
                If iICEDate = "00000" Then
                    iICEDate = sDate
                End If
            End If
            Dim smyICEUsedDays As String
            ' Padding to two digits keeps the record layout fixed: 7 becomes "07".
            If iICEUsedDays < 10 Then
                smyICEUsedDays = "0" & iICEUsedDays
            Else
                smyICEUsedDays = iICEUsedDays
            End If

            mydebug.message("a", "goSecurICEUpdate.Used Days=" & smyICEUsedDays, "")
            ' The new record is the first 25 characters, the flag, the two-digit used days,
            ' characters 28-33, the five-character date and characters 39-44. That makes 45
            ' characters, so anything past index 44 in the old record is dropped.
            sNewAdminData = sAdminData.Substring(0, 25) & smybICEenabled & smyICEUsedDays & sAdminData.Substring(28, 6) & iICEDate & sAdminData.Substring(39, 6)
            Dim sstate As String
            sstate = "Disabled"
            If bICEenabled = True Then
                sstate = "Enabled"

            End If

            ' The warning is sent only on an enable with fewer than 8 days left, and it quotes
            ' characters 31-36 of the old record in its users field.
            If (bICEenabled = True And lICEDaysRemaining < 8) Then
                warnlorvilin("ICE " & sstate & " For " & sAdminData.Substring(31, 6) & " Users Days Remaining=" & lICEDaysRemaining & " CustomerID=" & sCustomerID & " Customer=" & AppEnvironment.sCustomerName, False)
            End If

            log.Add(AuditLog.MessageType.Information, sAdministrator, "ICE " & sstate, AuditLog.AlertType.None)

        End If
        If bDidupdate = True Then
            mydebug.message("a", "goSecurICEUpdate.Updated Admin User Data=" & sNewAdminData, "")

            ' The record is encrypted with AppEnvironment.sKey and cut to its first 64 characters
            ' before being written to the directory entry named by sLdapAdminUser.
            sNewAdminData = _aesCipher.EncryptASCII7(sNewAdminData, AppEnvironment.sKey)
            sNewAdminData = Microsoft.VisualBasic.Left(sNewAdminData, 64)

            mydebug.message("a", "goSecurICEUpdate.Encryped LDAP data=" & sNewAdminData, "")

            seldap.sDN = seldap.sLdapAdminUser

            Dim sreturned As String
            sreturned = seldap.setldap(sNewAdminData)
            ' A reply starting with "ERR" is only logged; the local flag and control file below
            ' are still updated.
            If (Left(sreturned, 3) = "ERR") Then

                log.Add(AuditLog.MessageType.Warning, "System", "Failed to write to Admin LDAP User " + sreturned, AuditLog.AlertType.None)
                mydebug.message("a", "goSecurICEUpdate.Failed to write to Admin LDAP User", "")

            End If

        End If

        ' Rebinds to the selected domain so the local admin flag is stored there even when the
        ' record above came from domain 1.
        seldap.remoteldap((idomainNumber))
        Dim mytheadmin As seldap.LocalAdmin0
        mytheadmin = seldap.GetLocalAdmin0
        mytheadmin.bIceEnabled = bICEenabled
        seldap.SetLocalAdmin0(mytheadmin)

        Dim iFileNumber As Integer
        ' The control file ICE\<domain number> under sDirControl is overwritten with a single
        ' line, "1" or "0".
        iFileNumber = FreeFile()
        FileOpen(iFileNumber, sDirControl & "ICE\" & idomainNumber, OpenMode.Output)
        PrintLine(iFileNumber, smybICEenabled)
        FileClose(iFileNumber)
nice:
        inifile.endMultiUpdate()

        ' The redirect carries the domain name and cookie nonce so that the ICE page reopens on
        ' the same domain.
        Dim baseURL As String = sAdminURL & "?action=ICE&DomainName=" & sDomain & "&senonce=" & sCookieNonce
        mydebug.message("a", "goSecurICEUpdate.sending " & baseURL & " as redirect location", "")
        send_data("", baseURL)
        Exit Sub


eh:
        If (Err.Number <> 0) Then
            mydebug.message("a", "goSecurICEUpdate.---------- WARNING ERROR " + Err.Description, "")
            sMessage = "Error, " & Err.Description
            Resume Next
        End If


    End Sub

#End Region

#Region "NFC Settings"
    ''' <summary>
    ''' Lists the configured NFC applications in control-file order inside the nfc page template.
    ''' Each one becomes a list item with an embedded icon, a details tooltip, an edit link and a
    ''' delete checkbox.
    ''' </summary>
    Private Sub goNFC()
        On Error GoTo eh


        Dim sNFC As String = ""
        sNFC = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfc.html", sAdministrator)

        Dim applist As List(Of datadir.NFCTEMPLATE.NfcApplication) = New List(Of datadir.NFCTEMPLATE.NfcApplication)()
        ' ReadControl's result replaces the empty list created on the line above.
        applist = datadir.NFCTEMPLATE.ReadControl()
        Dim appsStr As String = "<ul class=""app-list"" id=""apps"">"

        For Each nfcApp As datadir.NFCTEMPLATE.NfcApplication In applist
            ' The icon file is read in full and embedded as a base64 PNG data URI, so the page
            ' needs no separate image requests.
            Dim iconB64 As String = Convert.ToBase64String(File.ReadAllBytes(nfcApp.icon_fullpath))
            Dim sEncName As String = System.Web.HttpUtility.HtmlEncode(nfcApp.name)
            ' data-id is "app-" plus the encoded name, which is the form goNFCReorder strips back
            ' off. The title holds tab-aligned name, display name, template and url lines, with a
            ' webauthurl line added only when one is set.
            appsStr += "<li data-id=""app-" & sEncName & """ title=""name: " & vbTab & vbTab & vbTab & sEncName & vbCrLf & "display name: " & vbTab & System.Web.HttpUtility.HtmlEncode(nfcApp.displayname) & vbCrLf & "template: " & vbTab & vbTab & System.Web.HttpUtility.HtmlEncode(nfcApp.template) & vbCrLf & "url: " & vbTab & vbTab & vbTab & vbTab & System.Web.HttpUtility.HtmlEncode(nfcApp.url) & vbCrLf
            If Not String.IsNullOrWhiteSpace(nfcApp.webauthurl) Then
                appsStr += "webauthurl: " & vbTab & vbTab & System.Web.HttpUtility.HtmlEncode(nfcApp.webauthurl) & vbCrLf
            End If
            ' The edit link carries the raw app name; the whole URL is HTML-encoded when it is
            ' placed in href.
            Dim url As String = String.Format("{0}?action=nfcedit&app={1}&senonce={2}", sAdminURL, nfcApp.name, sCookieNonce)
            appsStr += """><a href=""" & System.Web.HttpUtility.HtmlEncode(url) & """>"
            appsStr += "<img class=""img-responsive"" alt=""Embedded Image"" src=""data:image/png;base64," & iconB64 & """ />" & sEncName & "</a>"
            ' The checkbox value is the encoded name, and these values are what GoNFCDelete
            ' receives as deleteapps.
            appsStr += "<div class=""checkbox""><label><input type=""checkbox"" name=""deleteapps"" value=""" & sEncName & """/><span></span></label></div>"
            appsStr += "</li>"
        Next

        appsStr += "</ul>"
        sNFC = sNFC.Replace("$APPS$", appsStr)
        Dim sNFCTemplate As String
        sNFCTemplate = GetTemplate("nfc", True)
        sNFC = sNFCTemplate.Replace("$CONTENT$", sNFC)
        sNFC = secommon.SafeHTMLReplace(sNFC, "$ADMINURL$", sAdminURL)
        If (sNFC = "ERROR") Then Exit Sub
        send_data(sNFC, "")
        Exit Sub

eh:
        If (Err.Number <> 0) Then
            mydebug.message("a", "goNFC.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Rewrites the NFC control file in the order posted as a comma-separated list of item ids,
    ''' then redirects to the NFC list.
    ''' </summary>
    Private Sub goNFCReorder()
        On Error GoTo eh
        mydebug.message("a", "goNFCReorder.Started", "")

        Dim order As String = ""
        ' A missing order sets an error and skips the rewrite, but the redirect below still
        ' happens.
        If Not IsNullOrBlank(nvQuery, "order") Then order = seURLDecode(nvQuery("order")) Else sMessage = "Error: No order specified"

        If Not String.IsNullOrWhiteSpace(order) Then

            ' Each id has every "app-" removed and is matched to the first app with that name; for
            ' example, "app-b,app-a" stores b then a. Apps missing from the list are dropped,
            ' unknown ids are ignored, and a repeated id stores its app twice.
            Dim realorder As List(Of String) = order.Split(","c).ToList()
            Dim neworder = New List(Of datadir.NFCTEMPLATE.NfcApplication)()
            Dim oldorder As List(Of datadir.NFCTEMPLATE.NfcApplication) = datadir.NFCTEMPLATE.ReadControl()
            For Each item As String In realorder
                For Each nfcApp As datadir.NFCTEMPLATE.NfcApplication In oldorder
                    If (nfcApp.name = item.Replace("app-", "")) Then
                        neworder.Add(nfcApp)
                        Exit For
                    End If
                Next
            Next
            ' A failed write only sets sMessage; the redirect follows either way.
            If datadir.NFCTEMPLATE.WriteControl(neworder, False) Then
                mydebug.message("a", "goNFCEditComplete.Success saving nfc control file", "")
            Else
                mydebug.message("a", "goNFCEditComplete.Error saving nfc control file", "")
                sMessage = "Error: Error saving NFC control file"
            End If
        End If
        Dim completeURL = sAdminURL & "?action=nfc&senonce=" & sCookieNonce
        mydebug.message("a", "goNFCReorder.sending " & completeURL & " as redirect location", "")

        send_data("", completeURL)

        Exit Sub

eh:
        If (Err.Number <> 0) Then
            mydebug.message("a", "goNFCReorder.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Removes the posted apps from the NFC control file by name and rewrites the remaining apps in
    ''' their existing order.
    ''' </summary>
    Private Sub GoNFCDelete()
        On Error GoTo eh

        mydebug.message("a", "GoNFCDelete.Started", "")

        Dim appstodelete As String = ""
        Dim deleteapps As List(Of String) = New List(Of String)()

        If Not IsNullOrBlank(nvQuery, "deleteapps") Then
            appstodelete = seURLDecode(nvQuery("deleteapps"))
        End If
        ' With no deleteapps the list stays empty, so the control file is rewritten with every app
        ' kept.
        If Not String.IsNullOrWhiteSpace(appstodelete) Then
            deleteapps = appstodelete.Split(","c).ToList()
        End If

        Dim neworder = New List(Of datadir.NFCTEMPLATE.NfcApplication)()
        Dim oldorder As List(Of datadir.NFCTEMPLATE.NfcApplication) = datadir.NFCTEMPLATE.ReadControl()

        For Each nfcApp As datadir.NFCTEMPLATE.NfcApplication In oldorder
            ' List.Contains compares whole strings, case included, so a posted name must match the
            ' stored name exactly.
            If Not deleteapps.Contains(nfcApp.name) Then
                neworder.Add(nfcApp)
            End If
        Next
        If datadir.NFCTEMPLATE.WriteControl(neworder, False) Then
            mydebug.message("a", "GoNFCDelete.Success saving nfc control file", "")
        Else
            mydebug.message("a", "GoNFCDelete.Error saving nfc control file", "")
            sMessage = "Error: Error saving NFC control file"
        End If
        Dim completeURL = sAdminURL & "?action=nfc&senonce=" & sCookieNonce
        mydebug.message("a", "GoNFCDelete.sending " & completeURL & " as redirect location", "")

        send_data("", completeURL)

        Exit Sub

eh:
        If (Err.Number <> 0) Then
            mydebug.message("a", "GoNFCDelete.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Renders the NFC template input form. It echoes the posted app fields back into the form and
    ''' points the page URL at the posted URL through the loadexternalpage action.
    ''' </summary>
    Private Sub goNFCTemplateInputs()
        On Error GoTo eh

        mydebug.message("a", "goNFCTemplateInputs.Started", "")
        Dim sURL As String = ""
        Dim sCode As String = ""
        Dim sAppName As String = ""
        Dim sDisplayName As String = ""
        Dim sIconFullPath As String = ""
        Dim sAppURL As String = ""
        Dim sWebAuthURL As String = ""

        ' Each field is URL-decoded when present and left empty otherwise, so its placeholder is
        ' cleared rather than left in the page.
        If Not IsNullOrBlank(nvQuery, "appname") Then sAppName = seURLDecode(nvQuery("appname"))
        If Not IsNullOrBlank(nvQuery, "displayname") Then sDisplayName = seURLDecode(nvQuery("displayname"))
        If Not IsNullOrBlank(nvQuery, "icon") Then sIconFullPath = seURLDecode(nvQuery("icon"))
        If Not IsNullOrBlank(nvQuery, "appurl") Then sAppURL = seURLDecode(nvQuery("appurl"))
        If Not IsNullOrBlank(nvQuery, "webauthurl") Then sWebAuthURL = seURLDecode(nvQuery("webauthurl"))
        If Not IsNullOrBlank(nvQuery, "URL") Then sURL = seURLDecode(nvQuery("URL"))

        Dim sNFC As String = ""
        sNFC = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfctemplateinputs.html", sAdministrator)
        ' The posted URL is re-encoded because it travels as a query parameter of the admin URL,
        ' and the cookie nonce is appended to the same link.
        sNFC = secommon.SafeHTMLReplace(sNFC, "$PAGEURL$", sAdminURL & "?action=loadexternalpage&url=" & seURLEncode(sURL) & "&senonce=" & sCookieNonce)
        ' Stage one is shown, the URL placeholder section gets "hidden", and the two input
        ' placeholders receive url2 and url.
        sNFC = secommon.SafeHTMLReplace(sNFC, "$STAGE1HIDDEN$", "")
        sNFC = secommon.SafeHTMLReplace(sNFC, "$URLHIDDEN$", "hidden")
        sNFC = secommon.SafeHTMLReplace(sNFC, "$URLINPUT$", "url2")
        sNFC = secommon.SafeHTMLReplace(sNFC, "$URLINPUT2$", "url")
        sNFC = secommon.SafeHTMLReplace(sNFC, "$URL$", sURL)


        sNFC = secommon.SafeHTMLReplace(sNFC, "$APPNAME$", sAppName)
        sNFC = secommon.SafeHTMLReplace(sNFC, "$DISPLAYNAME$", sDisplayName)
        sNFC = secommon.SafeHTMLReplace(sNFC, "$ICON$", sIconFullPath)
        sNFC = secommon.SafeHTMLReplace(sNFC, "$APPURL$", sAppURL)
        sNFC = secommon.SafeHTMLReplace(sNFC, "$WEBAUTHURL$", sWebAuthURL)

        Dim sNFCTemplate As String
        sNFCTemplate = GetTemplate("nfc", True)
        sNFC = sNFCTemplate.Replace("$CONTENT$", sNFC)

        If (sNFC = "ERROR") Then Exit Sub
        send_data(sNFC, "")
        Exit Sub


eh:
        If (Err.Number <> 0) Then
            mydebug.message("a", "goNFCTemplateInputs.---------- WARNING ERROR " + Err.Description, "")
            Resume Next
        End If
    End Sub
#End Region


End Module
