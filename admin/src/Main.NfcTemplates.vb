Imports System
Imports System.DirectoryServices
Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.IO
Imports System.Web
Imports FENDANIXLibrary
Imports MySql.Data.MySqlClient
Imports System.Diagnostics.Eventing.Reader
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports dratavan.secommon
Imports System.ServiceProcess
Imports System.DirectoryServices.AccountManagement
Imports System.IO.Compression
Imports System.Web.Script.Serialization

Partial Module Main

    Private Sub goNFCTemplateConfirm()
        On Error GoTo eh
        mydebug.message("a", "goNFCTemplateConfirm.Started", "")

        Dim sUsername As String = ""
        Dim sPassword As String = ""
        Dim sPasscode As String = ""
        Dim sFormAction As String = ""
        Dim sEncType As String = ""
        Dim sURL As String = ""
        Dim shiddenfields As String = ""
        Dim sAppName As String = ""
        Dim sDisplayName As String = ""
        Dim sIcon As String = ""
        Dim sAppURL As String = ""
        Dim sWebauthURL As String = ""

        If Not IsNullOrBlank(nvQuery, "appname") Then
            sAppName = seURLDecode(nvQuery("appname"))
        End If
        If Not IsNullOrBlank(nvQuery, "displayname") Then
            sDisplayName = seURLDecode(nvQuery("displayname"))
        End If
        If Not IsNullOrBlank(nvQuery, "icon") Then
            sIcon = seURLDecode(nvQuery("icon"))
        End If
        If Not IsNullOrBlank(nvQuery, "appurl") Then
            sAppURL = seURLDecode(nvQuery("appurl"))
        End If
        If Not IsNullOrBlank(nvQuery, "webauthurl") Then
            sWebauthURL = seURLDecode(nvQuery("webauthurl"))
        End If

        If Not IsNullOrBlank(nvQuery, "Username") Then
            sUsername = seURLDecode(nvQuery("Username"))
        End If
        If Not IsNullOrBlank(nvQuery, "Password") Then
            sPassword = seURLDecode(nvQuery("Password"))
        End If
        If Not IsNullOrBlank(nvQuery, "Passcode") Then
            sPasscode = seURLDecode(nvQuery("Passcode"))
        End If
        If Not IsNullOrBlank(nvQuery, "FormAction") Then
            sFormAction = seURLDecode(nvQuery("FormAction"))
        End If
        If Not IsNullOrBlank(nvQuery, "EncType") Then
            sEncType = seURLDecode(nvQuery("EncType"))
        End If
        If Not IsNullOrBlank(nvQuery, "hidden_fields") Then
            shiddenfields = seURLDecode(nvQuery("hidden_fields"))
        End If
        If Not IsNullOrBlank(nvQuery, "url") Then
            sURL = seURLDecode(nvQuery("url"))
        End If

        Dim FullURL As System.Uri
        If sFormAction.StartsWith("/") Then

            If Uri.TryCreate(sURL, System.UriKind.Absolute, FullURL) Then
            Else
                FullURL = New Uri("http://" & sURL)
            End If
            sFormAction = String.Format("{0}{1}", FullURL.GetLeftPart(UriPartial.Authority), sFormAction)
        Else
            If (sFormAction.StartsWith("http://") = False) And (sFormAction.StartsWith("https://") = False) Then
                If (sURL.EndsWith("/") = True) Then
                    sFormAction = sURL & sFormAction
                Else
                    sFormAction = sURL & "/" & sFormAction
                End If
            End If
        End If

        Dim serialhidden = New JavaScriptSerializer
        Dim parsedhidden As Dictionary(Of String, Object)
        parsedhidden = serialhidden.DeserializeObject(shiddenfields)

        Dim hiddenhtml As String
        hiddenhtml = "<table class=""table""><thead><tr><th>Name</th><th>Value</th><th>Include</th></tr></thead><tbody>"
        For Each item As KeyValuePair(Of String, Object) In parsedhidden
            Dim shtml As String
            shtml = "<div class=""checkbox""><label><input type=""checkbox"" name=""IncludedHiddenFields"" value=""" & HttpUtility.HtmlEncode(item.Key) & """ checked /><span></span></label></div>"
            hiddenhtml = hiddenhtml & String.Format("<tr><td>{0}</td><td>{1}</td><td>{2}</td></tr>", HttpUtility.HtmlEncode(item.Key), HttpUtility.HtmlEncode(item.Value.ToString), shtml)
        Next item
        hiddenhtml = hiddenhtml & "</tbody></table>"

        Dim shtml2 As String = ""
        shtml2 = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfctemplateconfirm.html", sAdministrator)
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$APPNAME$", sAppName)
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$DISPLAYNAME$", sDisplayName)
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$ICON$", sIcon)
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$APPURL$", sAppURL)
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$WEBAUTHURL$", sWebauthURL)

        shtml2 = secommon.SafeHTMLReplace(shtml2, "$FORMACTION$", sFormAction)
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$ENCTYPE$", sEncType)
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$USERNAME$", sUsername)
        shtml2 = shtml2.Replace("$USERNAMEHELPER$", "Will contain <span class=""input-content-box"">Username</span>")
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$PASSWORD$", sPassword)
        If String.IsNullOrWhiteSpace(sPasscode) Then
            shtml2 = shtml2.Replace("$PASSWORDHELPER$", "Will contain <span class=""input-content-box"">Password</span><span class=""input-content-box"">Passcode</span><span class=""input-content-box"">Passcode2</span><strong> -nfconly</strong>")
            shtml2 = shtml2.Replace("$PASSCODEHELPER$", "")
        Else
            shtml2 = shtml2.Replace("$PASSWORDHELPER$", "Will contain <span class=""input-content-box"">Password</span>")
            shtml2 = shtml2.Replace("$PASSCODEHELPER$", "Will contain <span class=""input-content-box"">Passcode</span><span class=""input-content-box"">Passcode2</span>")
        End If
        shtml2 = secommon.SafeHTMLReplace(shtml2, "$PASSCODE$", sPasscode)

        shtml2 = shtml2.Replace("$HIDDENFIELDSTABLE$", hiddenhtml)
        shtml2 = shtml2.Replace("$HIDDENFIELDS$", seURLEncode(shiddenfields))

        Dim shtml3 As String
        shtml3 = GetTemplate("nfc", True)
        shtml2 = shtml3.Replace("$CONTENT$", shtml2)

        If shtml2 = "ERROR" Then
            Exit Sub
        End If
        send_data(shtml2, "")
        Exit Sub

eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "goNFCTemplateConfirm.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
    Private Sub goNFCTemplateComplete()
        On Error GoTo eh
        mydebug.message("a", "goNFCTemplateComplete.Started", "")

        Dim sUsername As String = ""
        Dim sPassword As String = ""
        Dim sPasscode As String = ""
        Dim sFormAction As String = ""
        Dim sEncType As String = ""
        Dim sURL As String = ""
        Dim shiddenfields As String = ""
        Dim sIncludedhiddenfields As String = ""
        Dim sAppName As String = ""
        Dim sDisplayName As String = ""
        Dim sIcon As String = ""
        Dim sAppURL As String = ""
        Dim sWebauthURL As String = ""

        If Not IsNullOrBlank(nvQuery, "appname") Then
            sAppName = seURLDecode(nvQuery("appname"))
        End If
        If Not IsNullOrBlank(nvQuery, "displayname") Then
            sDisplayName = seURLDecode(nvQuery("displayname"))
        End If
        If Not IsNullOrBlank(nvQuery, "icon") Then
            sIcon = seURLDecode(nvQuery("icon"))
        End If
        If Not IsNullOrBlank(nvQuery, "appurl") Then
            sAppURL = seURLDecode(nvQuery("appurl"))
        End If
        If Not IsNullOrBlank(nvQuery, "webauthurl") Then
            sWebauthURL = seURLDecode(nvQuery("webauthurl"))
        End If

        If Not IsNullOrBlank(nvQuery, "Username") Then
            sUsername = seURLDecode(nvQuery("Username"))
        End If
        If Not IsNullOrBlank(nvQuery, "Password") Then
            sPassword = seURLDecode(nvQuery("Password"))
        End If
        If Not IsNullOrBlank(nvQuery, "Passcode") Then
            sPasscode = seURLDecode(nvQuery("Passcode"))
        End If
        If Not IsNullOrBlank(nvQuery, "FormAction") Then
            sFormAction = seURLDecode(nvQuery("FormAction"))
        End If
        If Not IsNullOrBlank(nvQuery, "EncType") Then
            sEncType = seURLDecode(nvQuery("EncType"))
        End If
        If Not IsNullOrBlank(nvQuery, "hidden_fields") Then
            shiddenfields = seURLDecode(nvQuery("hidden_fields"))
        End If
        mydebug.message("a", "goNFCTemplateComplete.hidden_fields = " & shiddenfields, "")
        If Not IsNullOrBlank(nvQuery, "url") Then
            sURL = seURLDecode(nvQuery("url"))
        End If
        If Not IsNullOrBlank(nvQuery, "includedhiddenfields") Then
            sIncludedhiddenfields = seURLDecode(nvQuery("includedhiddenfields"))
        End If


        Dim serialhidden = New JavaScriptSerializer
        Dim parsedhidden As Dictionary(Of String, Object)
        parsedhidden = serialhidden.DeserializeObject(shiddenfields)

        Dim stemplatefile As HtmlAgilityPack.HtmlDocument
        stemplatefile = New HtmlAgilityPack.HtmlDocument() With {.OptionWriteEmptyNodes = True}


        Dim shtml As HtmlAgilityPack.HtmlNode
        Dim sbody As HtmlAgilityPack.HtmlNode
        Dim sform As HtmlAgilityPack.HtmlNode

        shtml = HtmlAgilityPack.HtmlNode.CreateNode("<html><head></head><body></body></html>")
        stemplatefile.DocumentNode.AppendChild(shtml)

        sbody = stemplatefile.DocumentNode.SelectSingleNode("/html/body")
        sbody.SetAttributeValue("onload", "document.formLogin.submit();")

        sform = stemplatefile.CreateElement("form")
        sform.SetAttributeValue("action", sFormAction)
        sform.SetAttributeValue("name", "formLogin")
        sform.SetAttributeValue("method", "POST")
        If Not String.IsNullOrEmpty(sEncType) Then
            sform.SetAttributeValue("enctype", sEncType)
        End If

        If Not String.IsNullOrEmpty(sUsername) Then
            Dim usernameNode As HtmlAgilityPack.HtmlNode
            usernameNode = stemplatefile.CreateElement("input")
            usernameNode.SetAttributeValue("type", "hidden")
            usernameNode.SetAttributeValue("name", sUsername)
            usernameNode.SetAttributeValue("value", "$USERID$")
            sform.AppendChild(usernameNode)
        End If

        If Not String.IsNullOrEmpty(sPassword) Then
            Dim passwordNode As HtmlAgilityPack.HtmlNode
            passwordNode = stemplatefile.CreateElement("input")
            passwordNode.SetAttributeValue("type", "hidden")
            passwordNode.SetAttributeValue("name", sPassword)
            If String.IsNullOrWhiteSpace(sPasscode) Then
                passwordNode.SetAttributeValue("value", "$PASSWORDPASSCODEPASSCODE$")
            Else
                passwordNode.SetAttributeValue("value", "$PASSWORD$")
            End If
            sform.AppendChild(passwordNode)
        End If

        If Not String.IsNullOrEmpty(sPasscode) Then
            Dim passcodeNode As HtmlAgilityPack.HtmlNode
            passcodeNode = stemplatefile.CreateElement("input")
            passcodeNode.SetAttributeValue("type", "hidden")
            passcodeNode.SetAttributeValue("name", sPasscode)
            passcodeNode.SetAttributeValue("value", "$PASSCODE$$PASSCODE2$")
            sform.AppendChild(passcodeNode)
        End If

        sbody.AppendChild(sform)

        Dim includedparsedhidden As List(Of String) = sIncludedhiddenfields.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList

        For Each hiddenfield As String In includedparsedhidden
            If parsedhidden Is Nothing OrElse Not parsedhidden.ContainsKey(hiddenfield) Then Continue For
            Dim shidden As HtmlAgilityPack.HtmlNode
            shidden = stemplatefile.CreateElement("input")
            shidden.SetAttributeValue("type", "hidden")
            shidden.SetAttributeValue("name", hiddenfield)
            shidden.SetAttributeValue("value", parsedhidden(hiddenfield).ToString)
            sform.AppendChild(shidden)
        Next

        Dim sinput As HtmlAgilityPack.HtmlNode
        sinput = stemplatefile.CreateElement("input")
        sinput.SetAttributeValue("type", "submit")
        sinput.SetAttributeValue("value", "Sign In")
        sform.AppendChild(sinput)

        Dim newStemplatefile As HtmlAgilityPack.HtmlDocument = New HtmlAgilityPack.HtmlDocument()

        Dim stw As StringWriter = New StringWriter()

        For Each node As HtmlAgilityPack.HtmlNode In stemplatefile.DocumentNode.ChildNodes
            WriteNode(stw, node, 0)
        Next
        Dim stemplatefilehtml = stw.ToString()

        mydebug.message("a", "goNFCTemplateComplete.stemplatefilehtml = " & stemplatefilehtml, "")
        Dim dir As String = nfctemplatedir.path
        Dim nametouse As String = sAppName
        Dim ext As String = ".html"
        Dim num As Integer = 1

        If Not IsNameInFolder(dir, nametouse & ext) Then
            mydebug.message("a", "goNFCTemplateComplete.Invalid application name for template file", "")
            sMessage = "Error: Invalid application name"
            send_data("", sAdminURL & "?action=nfc&senonce=" & sCookieNonce)
            Exit Sub
        End If

        While System.IO.File.Exists(String.Concat(dir, nametouse, ext))
            nametouse = sAppName & " (" & num.ToString & ")"
            num = num + 1
        End While

        putfile(dir & nametouse & ext, stemplatefilehtml)

        mydebug.message("a", "goNFCTemplateComplete.Creating new nfc app", "")
        Dim newApp As New datadir.NFCTEMPLATE.NfcApplication
        newApp.name = sAppName
        newApp.displayname = sDisplayName
        newApp.icon = sIcon
        newApp.template = nametouse & ext
        newApp.url = sAppURL
        newApp.webauthurl = sWebauthURL
        Dim arrNewApp As New List(Of datadir.NFCTEMPLATE.NfcApplication)
        arrNewApp.Add(newApp)
        If datadir.NFCTEMPLATE.WriteControl(arrNewApp, True) = True Then
            mydebug.message("a", "goNFCTemplateComplete.Success saving nfc control file", "")
        Else
            mydebug.message("a", "goNFCTemplateComplete.Error saving nfc control file", "")
            sMessage = "Error: Error saving NFC control file"
        End If

        Dim shtml3 As String = ""
        Dim sNewURL As String = sAdminURL & "?action=nfc&senonce=" & sCookieNonce


        mydebug.message("a", "goNFCAdd.sending " & sNewURL & " as redirect location", "")
        send_data(shtml3, sNewURL)

        Exit Sub

eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "goNFCTemplateComplete.---------- WARNING ERROR " & Err.Description, "")
            sMessage = "Error: Error creating NFC template"
            send_data("", sAdminURL & "?action=nfc&senonce=" & sCookieNonce)
            Exit Sub
        End If
    End Sub

    Private Function IsNameInFolder(ByVal _dir As String, ByVal _fileName As String) As Boolean
        Try
            Dim sBase As String = Path.GetDirectoryName(Path.GetFullPath(_dir & "x"))
            Dim sTarget As String = Path.GetDirectoryName(Path.GetFullPath(_dir & _fileName))
            Return String.Equals(sBase, sTarget, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub WriteNode(ByRef _file As StringWriter, _node As HtmlAgilityPack.HtmlNode, _indentLevel As Integer)
        If _file Is Nothing Then
            Exit Sub
        End If
        If _node Is Nothing Then
            Exit Sub
        End If

        Dim ind As String = vbTab
        Dim cr As String = vbCrLf

        If Not _node.HasChildNodes Then
            For i As Integer = 0 To _indentLevel - 1
                _file.Write(ind)
            Next
            _file.Write(_node.OuterHtml)
            _file.Write(cr)
        Else
            For i As Integer = 0 To _indentLevel - 1
                _file.Write(ind)
            Next
            _file.Write(String.Format("<{0} ", _node.Name))
            If _node.HasAttributes Then
                For Each sprop As HtmlAgilityPack.HtmlAttribute In _node.Attributes
                    _file.Write(String.Format("{0}=""{1}"" ", sprop.Name, sprop.Value))
                Next
            End If
            _file.Write(String.Format(">{0}", cr))

            For Each childNode As HtmlAgilityPack.HtmlNode In _node.ChildNodes
                WriteNode(_file, childNode, _indentLevel + 1)
            Next
            For i As Integer = 0 To _indentLevel - 1
                _file.Write(ind)
            Next
            _file.Write(String.Format("</{0}>{1}", _node.Name, cr))
        End If
    End Sub
End Module
