' Handles admin control requests for customer domains and LDAP directory setup by reading posted
' fields from nvQuery and the multipart upload, passing them to a domainadmin instance, and
' answering with a redirect, a rendered page or an ajax string. goCustomerUpdate checks the
' add/edit form, including an uploaded config.db and server.ini for existing customers, and saves
' it through UpdateDomainSettings. It then either redirects back to the customers action or
' re-renders the Customers template with the error and the domain list. goCustomerDelete removes
' each selected domain number; goTestLDAP, goInstallADAM and goSetupADAM return domainadmin's
' result text; getDN and findDN look up a user's distinguished name by account name. Every handler
' uses On Error GoTo with an oops label that logs the error, and most then resume at the next
' statement.
Imports System.Web
Imports System.IO
Imports System.Xml.XPath
Imports System.Net.Mail
Imports System.Management
Imports System.Text
Imports FENDANIX.LorviLin
Imports FENDANIX.LorviLin.RADIUS
Imports System.Runtime.CompilerServices
Imports FENDANIX.SMS.SmppClient
Imports System.Text.RegularExpressions
Imports FENDANIX.LorviLin.RADIUS.MSCHAP
Imports System.DirectoryServices
Imports System.DirectoryServices.Protocols
Imports System.ServiceProcess
Imports System.Security.Claims
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports SerialNET
Imports System.Collections.Specialized

Partial Module Main

#Region "Ctrl cgi"

#Region "Customers"
    ''' <summary>
    ''' Builds SaaS domain settings with local users from the posted form and saves them, or
    ''' re-renders the page with sMessage when validation or saving fails. Errors accumulate in
    ''' bHasErrors and the module-level sMessage, so later checks can overwrite an earlier message
    ''' while the flag stays set.
    ''' </summary>
    Private Sub goCustomerUpdate()
        On Error GoTo oops
        mydebug.message("a", "goCustomersUpdate.Called")

        Dim sDomainNumber = ""
        Dim sDomainName = ""
        Dim sLicenceKey = ""
        Dim sLocalAdminUser = ""
        Dim sLocalAdminPassword = ""
        Dim sLocalAdminPassword2 = ""
        Dim bIsEdit = False
        Dim bIsNew = False
        Dim bIsNewMulti = False
        Dim bHasErrors = False
        Dim bAddDomain = False


        If IsNullOrBlank(nvQuery, "AddDomain") = False Then
            'Only check the state of AddDomain when we come in from the /admin.html page, this will be absent once you've already doen a bit of config for it
            bAddDomain = True
        End If

        ' "add_setup" sets both new flags, and "add" sets only bIsNew. Any other value, such as
        ' "edit", leaves both False, so an existing domain is edited.
        If IsNullOrBlank(nvQuery, "addoredit") = False Then

            'ajax return came with domain new so set the correct flag we need to add the domain
            If nvQuery("addoredit") = "add_setup" Then
                bIsNew = True
                bIsNewMulti = True
            ElseIf nvQuery("addoredit") = "add" Then
                bIsNew = True
            End If


        End If

        ' With bIsNewMulti set, nothing is read, checked or saved. Control goes straight to the
        ' redirect, which then carries AddDomain=true and, because sDomainName is still empty, no
        ' DomainName.
        If bIsNewMulti = False Then

            If IsNullOrBlank(nvQuery, "domainnumber") = False Then
                sDomainNumber = seURLDecode(nvQuery.Item("domainnumber"))
            End If

            Dim sConfigKey As String = ""
            Dim bUploadedConfig = False


            ' For new domains the neworexisting choice picks where the name and licence come from:
            ' "new" reads domainname and licencekey from the form, and "existing" reads them from
            ' uploaded files. The comparison is case-insensitive through ToLower, and any other
            ' value reads neither.
            If (bIsNew) Then
                'check the new or existing radio to see what we should be expecting in upload data
                If IsNullOrBlank(nvQuery, "neworexisting") = False Then
                    mydebug.message("a", "goCustomers.neworexisting = " & nvQuery("neworexisting"))
                    If nvQuery("neworexisting").ToLower = "new" Then
                        If IsNullOrBlank(nvQuery, "domainname") = False Then
                            sDomainName = nvQuery("domainname")
                        End If

                        If IsNullOrBlank(nvQuery, "licencekey") = False Then
                            sLicenceKey = nvQuery("licencekey")
                        End If
                    ElseIf nvQuery("neworexisting").ToLower = "existing" Then
                        '* File Upload Populated *
                        '  Name = sfile1.Name
                        '  Filename = sfile1.Filename
                        '  FileContents = sfile1.FileContents
                        '  ContentType = sfile1.ContentType
                        '  Length = sfile1.Length        
                        bUploadedConfig = True
                        Dim sServerFile As String = ""

                        mydebug.message("a", "goCustomers.files count = " & multipartform.Files.Count)

                        ' Files are matched by a case-insensitive substring of their name, so
                        ' "backup_config.db" counts as config.db, and files matching neither name
                        ' are ignored. If several files match, the later ones overwrite the values
                        ' taken from earlier ones.
                        If multipartform.Files.Count > 0 Then
                            For Each item As HttpMultipartParser.PostedFile In multipartform.Files
                                mydebug.message("a", "goCustomers.Filename = " & item.Filename)


                                If item.Filename.ToLower.Contains("config.db") Then

                                    Dim sConfigFile As String = ""

                                    mydebug.message("a", "goCustomers.sConfigFile = " & System.BitConverter.ToString(item.FileContents))

                                    ' A leading UTF-8 byte order mark EF BB BF is stripped before
                                    ' decoding. For a 10-byte file with the mark, the copy array
                                    ' has upper bound 6, so 7 bytes are copied from offset 3.
                                    If item.FileContents(0) = &HEF AndAlso item.FileContents(1) = &HBB AndAlso item.FileContents(2) = &HBF Then
                                        ' UTF-8
                                        Dim copy As Byte() = New Byte(item.FileContents.Length - 4) {}
                                        Array.Copy(item.FileContents, 3, copy, 0, copy.Length)
                                        sConfigFile = Encoding.UTF8.GetString(copy)
                                    Else
                                        sConfigFile = Encoding.UTF8.GetString(item.FileContents)
                                    End If

                                    mydebug.message("a", "goCustomers.sConfigFile = " & sConfigFile)

                                    ' The decoded text is handed to a secure instance through
                                    ' sKeyFromLdap, and the master key is read back with getkey.
                                    Dim dbconfig As secure = New secure()

                                    dbconfig.sKeyFromLdap = sConfigFile

                                    mydebug.message("a", "goCustomers.opening " & dbconfig.sconfig)

                                    sConfigKey = dbconfig.getkey("MASTER_KEY_PLACEHOLDER")

                                    ' A key shorter than 32 characters, including an empty one,
                                    ' counts as a failure. The message is set, but the loop still
                                    ' goes on to any remaining files.
                                    If Len(sConfigKey) < 32 Then
                                        mydebug.message("a", "goCustomers.Failed to get a masterkey of length 32 or higher, Sending ERR")
                                        sMessage = "Error, Failed To Decrypt Customer Key"
                                        bHasErrors = True
                                    End If


                                    mydebug.message("a", "goCustomers.sConfigKey length = " & Len(sConfigKey))

                                ElseIf item.Filename.ToLower.Contains("server.ini") Then

                                    ' server.ini is decoded without byte-order-mark handling and
                                    ' split on CRLF. The first line containing "License=" supplies
                                    ' the key as everything after its first "=", so
                                    ' "License=AB=CD" yields "AB=CD".
                                    sServerFile = Encoding.UTF8.GetString(item.FileContents)

                                    mydebug.message("a", "goCustomers.sServerFile = " & sServerFile)

                                    Dim aServerIni() As String = Split(sServerFile, vbCrLf)
                                    For Each line In aServerIni
                                        mydebug.message("a", "goCustomers.server.ini line = " & line)
                                        If line.Contains("License=") Then
                                            sLicenceKey = line.Substring(line.IndexOf("=") + 1)
                                            mydebug.message("a", "goCustomers.sLicenceKey = " & sLicenceKey)
                                            Exit For
                                        End If
                                    Next

                                    ' A missing License= line, or one with nothing after the "=",
                                    ' is reported here.
                                    If String.IsNullOrWhiteSpace(sLicenceKey) Then
                                        sMessage = "Error: Could not find licence key in uploaded server.ini"
                                        bHasErrors = True
                                    End If
                                End If



                            Next
                        Else
                            ' Choosing "existing" with no files uploaded at all is an error.
                            sMessage = "Error: Please select an existing config.db and server.ini to upload"
                            bHasErrors = True
                        End If


                    End If
                End If
            End If

            ' The local admin fields are read and compared on every add or edit, whatever
            ' neworexisting says. Two blank passwords are equal and pass this check.
            If IsNullOrBlank(nvQuery, "localadminuser") = False Then
                sLocalAdminUser = seURLDecode(nvQuery.Item("localadminuser"))
            End If

            If IsNullOrBlank(nvQuery, "localadminpassword") = False Then
                sLocalAdminPassword = seURLDecode(nvQuery.Item("localadminpassword"))
            End If

            If IsNullOrBlank(nvQuery, "localadminpassword2") = False Then
                sLocalAdminPassword2 = seURLDecode(nvQuery.Item("localadminpassword2"))
            End If

            If sLocalAdminPassword <> sLocalAdminPassword2 Then
                sMessage = "Error: Password for local user must match"
                bHasErrors = True
            End If

            ' An edit posted without domainnumber defaults to domain "1". For new domains this
            ' value is replaced further down.
            If sDomainNumber = "" Then
                sDomainNumber = "1"
            End If

            ' The domain is always configured as SAAS with local users. sCustomerKey is set only
            ' when a config was uploaded, so "new" and edit requests leave it unset here.
            Dim dacustomers As New domainadmin

            If bIsNew Then
                dacustomers.bAdd_New_Domain = True
            End If

            dacustomers.LDAPTYPE = domainadmin.eLDAPType.SAAS
            dacustomers.bSAASLocalUsers = True
            dacustomers.sCustomerLicense = sLicenceKey

            If bUploadedConfig = True Then
                dacustomers.sCustomerKey = sConfigKey
            End If


            dacustomers.sDomainName = sDomainName
            dacustomers.sMicrosoftAdminUser = sLocalAdminUser
            dacustomers.sMicrosoftAdminPassword = sLocalAdminPassword

            ' New domains get their number from GetNextAvailableDomainNumber just before saving,
            ' so the defaulted "1" is used only for edits.
            If bIsNew = True Then
                sDomainNumber = dacustomers.GetNextAvailableDomainNumber
            End If

            ' OrElse short-circuits, so when validation has already failed UpdateDomainSettings is
            ' never called and nothing is saved. On either kind of failure, a non-empty
            ' domainadmin error message replaces sMessage, and the page is rebuilt instead of
            ' redirecting.
            If bHasErrors = True OrElse dacustomers.UpdateDomainSettings(sDomainNumber) = False Then
                If dacustomers.sErrorMessage <> "" Then sMessage = dacustomers.sErrorMessage
                mydebug.message("a", "goCustomerUpdate.---------- WARNING ERROR " & sMessage)

                Dim sDomainList As String = ""
                Dim sDomainRow As StringBuilder = New StringBuilder
                Dim arClass As String = ""

                ' Row markup with $…$ placeholders, filled once per domain below. arClass stays
                ' empty, so every row gets an empty class.
                sDomainRow.Append("<tr class=""$ROWCLASS$"">")
                sDomainRow.Append("<td><div class=""checkbox""><label><input type=""checkbox"" name=""delete-domains"" value=""$DOMAINNUMBER$"" /><span></span></label></div></td>")
                sDomainRow.Append("<td><span class=""domain-name"">$DOMAIN$</span></td>")
                sDomainRow.Append("<td>$DOMAINTYPE$</td>")
                sDomainRow.Append("</tr>")

                Dim sDisplayType As String = ""
                ' Types are looked up by domain number plus "LdapType", so domain "3" uses key
                ' "3LdapType". A missing key yields Nothing from the Hashtable.
                Dim hTable As Hashtable = inifile.GetValuesForAllDomains("LdapType")

                Dim arDomains As SortedDictionary(Of String, String) = dacustomers.GetDomains(False)
                Dim arDomainlist As List(Of String) = New List(Of String)
                mydebug.message("a", "goCustomers.sLdapMultiDomain = " & AppEnvironment.sLdapMultiDomain)
                arDomainlist = AppEnvironment.sLdapMultiDomain.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToList
                Dim lstdomains As New List(Of String)()
                ' The loop reuses sDomainName and sDomainNumber as scratch, so afterwards they
                ' hold the last listed domain rather than the posted values. The template below
                ' therefore takes the name from dacustomers.sDomainName.
                For Each pair As KeyValuePair(Of String, String) In arDomains


                    mydebug.message("a", "goCustomers.sDomain = " & pair.Value)
                    sDomainName = pair.Value

                    sDomainNumber = pair.Key

                    sDisplayType = hTable(sDomainNumber & "LdapType")

                    ' Each value goes through secommon.webdisplay before substitution. The
                    ' finished list already contains markup, so it is inserted into the template
                    ' with a plain Replace.
                    sDomainList = sDomainList & sDomainRow.ToString.Replace("$DOMAIN$", secommon.webdisplay(sDomainName)).Replace("$DOMAINNUMBER$", secommon.webdisplay(sDomainNumber)).Replace("$DOMAINTYPE$", secommon.webdisplay(sDisplayType)).Replace("$ROWCLASS$", secommon.webdisplay(arClass))
                Next

                ' Get the template
                Dim sBodyTemplate As String = ""
                ' User-supplied values are put in with SafeHTMLReplace. $ADDOREDIT$ echoes "add"
                ' or "edit" so that a resubmitted form keeps its mode; add_setup never reaches
                ' this branch.
                sBodyTemplate = secommon.GetMultiDomainTemplate(sTemplate, "Customers.html", sAdministrator)
                'Domain specific settings
                sBodyTemplate = secommon.SafeHTMLReplace(sBodyTemplate, "$DOMAINNAME$", dacustomers.sDomainName)
                sBodyTemplate = secommon.SafeHTMLReplace(sBodyTemplate, "$LICENCEKEY$", dacustomers.sCustomerLicense)

                'MS
                sBodyTemplate = secommon.SafeHTMLReplace(sBodyTemplate, "$LOCALADMINUSER$", sLocalAdminUser)
                ' The entered passwords are written back into the form fields, so the redisplayed
                ' page keeps them.
                sBodyTemplate = secommon.SafeHTMLReplace(sBodyTemplate, "$LOCALADMINPASSWORD$", sLocalAdminPassword)
                sBodyTemplate = secommon.SafeHTMLReplace(sBodyTemplate, "$LOCALADMINPASSWORD2$", sLocalAdminPassword2)

                sBodyTemplate = sBodyTemplate.Replace("$DOMAINLIST$", sDomainList)
                If bIsNew Then
                    sBodyTemplate = secommon.SafeHTMLReplace(sBodyTemplate, "$ADDOREDIT$", "add")
                Else
                    sBodyTemplate = secommon.SafeHTMLReplace(sBodyTemplate, "$ADDOREDIT$", "edit")
                End If

                ' Get the main LorviLin template
                Dim sOutput As String = GetTemplate("customers", True)
                ' Replace the main LorviLin template's replace var with the body template
                sOutput = sOutput.Replace("$CONTENT$", sBodyTemplate)

                ' Replacing $CONTENT$ in the string "ERROR" leaves it unchanged, so this check
                ' still catches a failed GetTemplate. In that case no response is sent.
                If sOutput = "ERROR" Then
                    Exit Sub
                End If

                ' Send the data back to the client
                send_data(sOutput, "")
                Exit Sub


            End If
        End If

        ' Both the successful save and the add_setup path answer with a redirect to the customers
        ' action that carries the cookie nonce. DomainName is appended only when the "new" option
        ' supplied a domain name.
        Dim redirectUrl As String
        Dim strDomain As String = ""
        Dim strAdd As String = ""

        If String.IsNullOrWhiteSpace(sDomainName) = False Then
            strDomain = "&DomainName=" & sDomainName
        End If

        If (bIsNewMulti) Then
            strAdd = "&AddDomain=true"
        End If

        redirectUrl = sAdminURL & "?action=customers" & strAdd & strDomain & "&senonce=" & sCookieNonce

        mydebug.message("a", "goCustomerUpdate.sending " & redirectUrl & " as redirect location")
        send_data("", redirectUrl)

        Return

' The error is logged and execution resumes at the statement after the failing one. A failure
' partway through upload parsing therefore lets the rest of the method run with whatever values
' were set so far.
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "goCustomerUpdate.---------- WARNING ERROR " & Err.Description)
            Resume Next

        End If
    End Sub

    ''' <summary>
    ''' delete-domains arrives as a comma-separated list of domain numbers, so "2,5" calls
    ''' DeleteDomain("2") and then DeleteDomain("5"). Entries are not trimmed. An empty value
    ''' deletes nothing and still redirects.
    ''' </summary>
    Private Sub goCustomerDelete()
        On Error GoTo oops

        Dim sDelete As String = ""
        Dim arDelete As New List(Of String)

        If IsNullOrBlank(nvQuery, "delete-domains") = False Then
            sDelete = seURLDecode(nvQuery.Item("delete-domains"))
        End If

        If String.IsNullOrWhiteSpace(sDelete) = False Then
            arDelete = sDelete.Split(","c).ToList
        End If

        Dim dacustomers As New domainadmin()

        For Each sDomainID In arDelete
            dacustomers.DeleteDomain(sDomainID)
        Next

        Dim redirectUrl As String
        redirectUrl = sAdminURL & "?action=customers&senonce=" & sCookieNonce

        mydebug.message("a", "goCustomerDelete.sending " & redirectUrl & " as redirect location")
        send_data("", redirectUrl)

        Return

' A failing DeleteDomain is logged and the loop continues with the next number, and the redirect
' is still sent.
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "goCustomerDelete.---------- WARNING ERROR " & Err.Description)
            Resume Next

        End If
    End Sub

    ''' <summary>
    ''' Tests a directory connection with the posted values and returns domainadmin's result text by
    ''' ajax. Unlike the other handlers, it reads fields without seURLDecode. ConnectorDomain
    ''' defaults to "1".
    ''' </summary>
    Private Sub goTestLDAP()
        On Error GoTo oops
        mydebug.message("a", "goTestLDAP.Called")

        Dim sDomainName = ""
        Dim sDomainType = ""
        Dim sServer = ""
        Dim sPort = ""
        Dim sAdminUser = ""
        Dim sAdminPassword = ""
        Dim sBase = ""
        Dim bUseConnector As Boolean = False
        Dim sConnectorAuth As String = ""
        Dim sConnectorDomain As String = "1"

        If IsNullOrBlank(nvQuery, "domainname") = False Then
            sDomainName = nvQuery("domainname")
        End If

        If IsNullOrBlank(nvQuery, "domaintype") = False Then
            sDomainType = nvQuery("domaintype")
        End If

        If IsNullOrBlank(nvQuery, "server") = False Then
            sServer = nvQuery("server")
        End If

        If IsNullOrBlank(nvQuery, "adminuser") = False Then
            sAdminUser = nvQuery("adminuser")
        End If

        If IsNullOrBlank(nvQuery, "adminpassword") = False Then
            sAdminPassword = nvQuery("adminpassword")
        End If

        If IsNullOrBlank(nvQuery, "base") = False Then
            sBase = nvQuery("base")
        End If

        If IsNullOrBlank(nvQuery, "port") = False Then
            sPort = nvQuery("port")
        End If

        ' Only the presence of UseConnector is checked. CBool accepts text such as "True", "False"
        ' or a number; any other text raises an error that the handler logs, skipping this
        ' assignment and leaving bUseConnector False.
        If nvQuery("UseConnector") IsNot Nothing Then
            bUseConnector = CBool(nvQuery("UseConnector"))
        End If

        If IsNullOrBlank(nvQuery, "ConnectorAuth") = False Then
            sConnectorAuth = nvQuery("ConnectorAuth")
        End If

        If IsNullOrBlank(nvQuery, "ConnectorDomain") = False Then
            sConnectorDomain = nvQuery("ConnectorDomain")
        End If

        mydebug.message("a", "goTestLDAP.sDomainName = " & sDomainName)
        mydebug.message("a", "goTestLDAP.sDomainType = " & sDomainType)
        mydebug.message("a", "goTestLDAP.sServer = " & sServer)
        mydebug.message("a", "goTestLDAP.sPort = " & sPort)
        mydebug.message("a", "goTestLDAP.sAdminUser = " & sAdminUser)
        mydebug.message("a", "goTestLDAP.sAdminPassword = ", sAdminPassword)
        mydebug.message("a", "goTestLDAP.sBase = " & sBase)
        mydebug.message("a", "goTestLDAP.bUseConnector = " & bUseConnector)
        mydebug.message("a", "goTestLDAP.sConnectorAuth = " & sConnectorAuth)
        mydebug.message("a", "goTestLDAP.sConnectorDomain = " & sConnectorDomain)

        Dim dacustomers As New domainadmin
        Dim sResult As String = ""

        ' The domain type is matched case-insensitively. For any type outside the listed cases
        ' sResult stays empty, and an empty ajax reply is sent.
        Select Case sDomainType.ToLower
            Case "ad", "openldap", "edirectory", "sun"
                sResult = dacustomers.TestLDAP(sServer, sAdminUser, sAdminPassword, sBase, bUseConnector, sConnectorAuth, sConnectorDomain)
            ' The local instance is reached on localhost at the posted port and bound as
            ' cn=lorvilin under ou=users of the domain. The posted server and admin user are not
            ' used.
            Case "adam"
                sResult = dacustomers.TestLDAP("localhost:" & sPort, "cn=lorvilin,ou=users,o=" & sDomainName, sAdminPassword, "ou=users,o=" & sDomainName, bUseConnector, sConnectorAuth, sConnectorDomain)
        End Select
        send_ajax_data(sResult)

' Normal execution also falls through to this label after the reply is sent. Err.Number is then 0,
' so nothing more happens; the same holds for the other handlers without an explicit Return.
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "goTestLDAP.---------- WARNING ERROR " & Err.Description)
            Resume Next

        End If
    End Sub

    ''' <summary>
    ''' Runs InstallLDS and sends its result text as the full response, with no redirect.
    ''' </summary>
    Private Sub goInstallADAM()
        On Error GoTo oops
        mydebug.message("a", "goInstallADAM.Called")

        Dim dacustomers As New domainadmin
        Dim sResult As String = ""
        sResult = dacustomers.InstallLDS()
        send_data(sResult, "")
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "goInstallADAM.---------- WARNING ERROR " & Err.Description)
            Resume Next

        End If
    End Sub

    ''' <summary>
    ''' Collects every validation problem as an HTML paragraph before answering, so the caller gets
    ''' all of them at once, and passes nothing to domainadmin if any check fails. This local
    ''' sMessage is separate from the module-level one used by goCustomerUpdate.
    ''' </summary>
    Private Sub goSetupADAM()
        On Error GoTo oops
        mydebug.message("a", "goSetupADAM.Called")
        Dim bHasError As Boolean = False
        Dim bRep As Boolean = False
        Dim sDomainName As String = ""
        Dim sAdminPassword As String = ""
        Dim sAdminPassword2 As String = ""
        Dim sPort As String = ""
        Dim sRepServer As String = ""
        Dim sLocalAdminUser As String = ""
        Dim sLocalAdminPassword As String = ""
        Dim sLocalAdminPassword2 As String = ""

        Dim dacustomers As New domainadmin
        Dim sMessage As String = ""


        If IsNullOrBlank(nvQuery, "domainname") = False Then
            sDomainName = seURLDecode(nvQuery.Item("domainname"))
        End If

        If IsNullOrBlank(nvQuery, "adamport") = False Then
            sPort = seURLDecode(nvQuery.Item("adamport"))
        End If

        If IsNullOrBlank(nvQuery, "adminpassword") = False Then
            sAdminPassword = seURLDecode(nvQuery.Item("adminpassword"))
        End If

        If IsNullOrBlank(nvQuery, "adminpassword2") = False Then
            sAdminPassword2 = seURLDecode(nvQuery.Item("adminpassword2"))
        End If

        If IsNullOrBlank(nvQuery, "replicate") = False Then
            ' CBool turns "true" or "1" into True, and "false" or "0" into False.
            bRep = CBool(nvQuery("replicate"))
        End If

        If IsNullOrBlank(nvQuery, "replicaserver") = False Then
            sRepServer = seURLDecode(nvQuery.Item("replicaserver"))
        End If

        If String.IsNullOrWhiteSpace(sDomainName) Then
            sMessage = sMessage & "<p>Error: You must enter a domain name</p>"
            bHasError = True
        End If

        If String.IsNullOrWhiteSpace(sPort) Then
            sMessage = sMessage & "<p>Error: You must enter a port</p>"
            bHasError = True
        End If

        ' The admin password is optional, and a blank one skips the match check. The local admin
        ' user and password, by contrast, are required below.
        If String.IsNullOrWhiteSpace(sAdminPassword) = False Then

            If sAdminPassword <> sAdminPassword2 Then
                sMessage = sMessage & "<p>Error: The passwords fields must match</p>"
                bHasError = True
            End If
        End If

        If IsNullOrBlank(nvQuery, "localadminuser") = False Then
            sLocalAdminUser = seURLDecode(nvQuery.Item("localadminuser"))
        End If


        If String.IsNullOrWhiteSpace(sLocalAdminUser) Then
            sMessage = sMessage & "<p>Error: You must enter a user in the local administrator group</p>"
            bHasError = True
        End If

        If IsNullOrBlank(nvQuery, "localadminpassword") = False Then
            sLocalAdminPassword = seURLDecode(nvQuery.Item("localadminpassword"))
        End If

        If IsNullOrBlank(nvQuery, "localadminpassword2") = False Then
            sLocalAdminPassword2 = seURLDecode(nvQuery.Item("localadminpassword2"))
        End If

        If String.IsNullOrWhiteSpace(sLocalAdminPassword) Then
            sMessage = sMessage & "<p>Error: You must enter a password for the user in the local administrator group</p>"
            bHasError = True
        Else
            If sLocalAdminPassword <> sLocalAdminPassword2 Then
                sMessage = sMessage & "<p>Error: The local admin passwords fields must match</p>"
                bHasError = True
            End If
        End If

        If bHasError = True Then
            send_ajax_data(sMessage)
            Exit Sub
        End If

        dacustomers.sDomainName = sDomainName
        dacustomers.sAdminPassword = sAdminPassword
        dacustomers.sPort = sPort
        dacustomers.sLDSServerToReplicateFrom = sRepServer
        dacustomers.sMicrosoftAdminUser = sLocalAdminUser
        dacustomers.sMicrosoftAdminPassword = sLocalAdminPassword

        ' The ajax reply is "OK" or "Error: " followed by domainadmin's message, and the page
        ' calling this endpoint reads it.
        If dacustomers.SetupLDSDomain(bRep, True) = False Then
            sMessage = "Error: " & dacustomers.sErrorMessage
        Else
            sMessage = "OK"
        End If


        send_ajax_data(sMessage)

' Unlike the handlers that resume, an error here ends the method after sending "Error: " and the
' description as the ajax reply.
oops:
        If Err.Number <> 0 Then
            Dim sLastError = Err.Description

            mydebug.message("a", "goSetupADAM.---------- WARNING ERROR " & sLastError)

            send_ajax_data("Error: " & sLastError)

        Else

        End If
    End Sub


    ''' <summary>
    ''' Looks up the distinguished name of the posted admin user, using the posted domain name as
    ''' the LDAP host. It replies with the DN, "UNKNOWN", or "Error: " and a description.
    ''' </summary>
    Private Sub getDN()
        On Error GoTo oops

        mydebug.message("a", "getDN.Called")
        Dim sDomainName As String = ""
        Dim sPort As String = ""
        Dim sAdminUser As String = ""

        If IsNullOrBlank(nvQuery, "domainname") = False Then
            sDomainName = nvQuery("domainname")
        End If

        If IsNullOrBlank(nvQuery, "adminuser") = False Then
            sAdminUser = nvQuery("adminuser")
        End If

        If IsNullOrBlank(nvQuery, "port") = False Then
            sPort = nvQuery("port")
        End If

        send_ajax_data(findDN(sAdminUser, sDomainName))

oops:
        If Err.Number <> 0 Then

            Dim sLastError = Err.Description

            mydebug.message("a", "getDN.---------- WARNING ERROR " & sLastError)

            send_ajax_data("Error: " & sLastError)

        Else

        End If

    End Sub
    ''' <summary>
    ''' Searches the directory at sServer for a user whose samaccountname equals sUserID and returns
    ''' its distinguishedname. It returns "UNKNOWN" when there is no match.
    ''' </summary>
    Private Function findDN(ByVal sUserID As String, ByVal sServer As String) As String
        On Error GoTo oops
        Dim strDN As String = ""
        Dim strTempDN As String
        ' Backslash is escaped first, so the backslashes added by the later replacements are not
        ' escaped again; "a*(b)" becomes "a\2a\28b\29". A Nothing user ID becomes an empty string.
        Dim sSafeUserID As String = If(sUserID, "").Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
        Dim strFilter As String = "(&(objectClass=user)(samaccountname=" & sSafeUserID & "))"

        mydebug.message("a", "findDN.LDAP Query=" & strFilter)
        mydebug.message("a", "findDN.Binding to LDAP with LDAP://" & sServer)
        ' With no credentials given, DirectoryEntry binds with the security context of the running
        ' process.
        Dim ldapentry As New DirectoryEntry("LDAP://" & sServer)
        Dim searcher As New DirectorySearcher(ldapentry)
        ' Searches the whole subtree below the bound path and loads only distinguishedname. The
        ' 15-second server, paging and client limits bound how long the ajax call can wait, and
        ' referrals are followed.
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        searcher.PropertiesToLoad.Add("distinguishedname")
        searcher.ServerTimeLimit = TimeSpan.FromSeconds(15)
        searcher.ServerPageTimeLimit = TimeSpan.FromSeconds(15)
        searcher.ClientTimeout = TimeSpan.FromSeconds(15)

        searcher.Filter = strFilter
        searcher.ReferralChasing = ReferralChasingOption.All

        ' FindOne returns the first match or Nothing, and when several users match only the first
        ' is used.
        Dim result As SearchResult = searcher.FindOne()
        If Not result Is Nothing Then
            strTempDN = result.Properties("distinguishedname")(0)
            mydebug.message("a", "findDN.Ldap Search returned " & strTempDN)
            strDN = strTempDN
        Else
            mydebug.message("a", "findDN.Ldap Search didn't find any match")
            strDN = "UNKNOWN"
        End If

        Return strDN

' Because execution resumes at the next statement, a failed search usually leaves result as
' Nothing and returns "UNKNOWN", while a failure reading the property leaves strDN empty.
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "findDN.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next

        Else

        End If
    End Function

#End Region

#End Region


End Module
