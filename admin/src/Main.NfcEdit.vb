Imports System.IO
Imports System.Collections.Specialized
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports System.ServiceProcess
Imports System.Management
Imports System.Xml.XPath
Imports System.Web.Script.Serialization
Imports HtmlAgilityPack
Imports System.Web

Partial Module Main

#Region "nfc"

    ''' <summary>
    ''' Runs a multi-step add wizard selected by the "Step" query value. An empty step offers the
    ''' app type choice, "apptype" shows the form for that type, and "saveapp" validates the input,
    ''' stores any uploaded icon, and then either writes the new entry or switches to the template
    ''' inputs page. Each step builds a fragment in sUserStage, which is placed into the page in
    ''' sFileData and then into the outer "nfc" template.
    ''' </summary>
    Private Sub goNFCAdd()
        Dim uriResult As Uri
        ' Errors are logged in eTrap and execution resumes at the next statement. The exception is
        ' a failure while bSavingApp is set, which jumps to SkipProcessing with an error message.
        On Error GoTo eTrap
        mydebug.message("a", "goNFCAdd.Started", "")

        Dim bShowPage As Boolean = False
        Dim sFileData As String = ""
        Dim bEncounteredError As Boolean = False
        Dim bSavingApp As Boolean = False

        ' sFileData is the add page shell; the step's fragment is later substituted for its
        ' $CONTENT$ placeholder.
        sFileData = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfcadd.html", sAdministrator)

        Dim sStep As String = ""
        If Not IsNullOrBlank(nvQuery, "Step") Then
            sStep = nvQuery("Step")
        End If
        mydebug.message("a", "goNFCAdd.Step = " & sStep, "")

        Dim sUserStage As String = ""
        Dim sAppType As String = ""
        Dim sName As String = ""
        Dim sDisplayName As String = ""
        Dim sIcon As String = ""
        Dim sTemplateName As String = ""
        Dim sURL As String = ""
        Dim sWebAuthURL As String = ""

        Select Case sStep.ToLower
            Case ""
                Dim sAppList As String = ""
                ' The two option values, "new" and "iisagent", are the AppType values that the
                ' "apptype" and "saveapp" steps branch on.
                sAppList = "<select class=""form-control"" name=""AppType"">"
                sAppList = sAppList & "<option value=""new"">Create A New App</option>"
                sAppList = sAppList & "<option value=""iisagent"">LorviLin Server Agent Protected App</option>"
                sAppList = sAppList & "</select>"
                sUserStage = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfcadd_apptype.html", sAdministrator)
                sUserStage = sUserStage.Replace("$APPLIST$", sAppList)
            Case "apptype"
                If Not IsNullOrBlank(nvQuery, "AppType") Then
                    sAppType = seURLDecode(nvQuery("AppType"))
                End If
                ' Any other AppType value matches neither case, so sUserStage stays empty and the
                ' page renders with no stage content.
                Select Case sAppType.ToLower
                    Case "new"
                        sUserStage = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfcadd_addnew.html", sAdministrator)
                        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$NAME$", "")
                        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$DISPLAYNAME$", "")
                        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$URL$", "https://")
                    Case "iisagent"
                        sUserStage = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfcadd_iisagent.html", sAdministrator)
                        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$NAME$", "")
                        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$DISPLAYNAME$", "")
                        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$URL$", "https://")
                        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$WEBAUTHURL$", "")
                End Select
            Case "saveapp"
                ' The existing entries are read only to reject a name that is already taken.
                Dim apps As List(Of datadir.NFCTEMPLATE.NfcApplication) = New List(Of datadir.NFCTEMPLATE.NfcApplication)
                apps = datadir.NFCTEMPLATE.ReadControl

                If Not IsNullOrBlank(nvQuery, "AppType") Then
                    sAppType = seURLDecode(nvQuery("AppType"))
                Else
                    ' Every check from here to the jump below still runs after a failure, and each
                    ' one overwrites sMessage. Only the last failing check's message is shown; for
                    ' example, a missing name and a missing URL produce "Error: No URL specified".
                    sMessage = "Error: Could not find app type"
                    bEncounteredError = True
                End If

                If Not IsNullOrBlank(nvQuery, "AppName") Then
                    sName = seURLDecode(nvQuery("AppName"))
                    ' The whole list is scanned with an exact string comparison against each
                    ' stored name.
                    For Each a As datadir.NFCTEMPLATE.NfcApplication In apps
                        If a.name = sName Then
                            sMessage = "Error: An app with this name already exists"
                            bEncounteredError = True
                        End If
                    Next
                Else
                    sMessage = "Error: No app name specified"
                    bEncounteredError = True
                End If

                If Not IsNullOrBlank(nvQuery, "DisplayName") Then
                    sDisplayName = seURLDecode(nvQuery("DisplayName"))
                Else
                    sMessage = "Error: No display name specified"
                    bEncounteredError = True
                End If

                If Not IsNullOrBlank(nvQuery, "URL") Then
                    sURL = seURLDecode(nvQuery("URL"))
                    ' Only absolute URIs pass. uriResult is kept because the server agent branch
                    ' later derives the web auth URL from it.
                    If Uri.TryCreate(sURL, UriKind.Absolute, uriResult) = False Then
                        sMessage = "Error: URL does not seem to be valid. Please ensure it starts with http:// or https://"
                        bEncounteredError = True
                    End If
                Else
                    sMessage = "Error: No URL specified"
                    bEncounteredError = True
                End If

                ' "new" asks for an uploaded icon; any other value is taken as the file name of an
                ' existing icon in the template folder.
                If Not IsNullOrBlank(nvQuery, "selectedicon") Then
                    sIcon = seURLDecode(nvQuery("selectedicon"))
                End If

                If bEncounteredError = True Then
                    GoTo SkipProcessing
                End If

                If sIcon = "new" Then
                    ' The icon is taken from the first uploaded file in the multipart form.
                    If multipartform.Files(0).FileContents.Length = 0 Then
                        sMessage = "Error: No icon file uploaded"
                        bEncounteredError = True
                        GoTo SkipProcessing
                    End If
                    mydebug.message("a", "goNFCAdd.Icon length = " & multipartform.Files(0).FileContents.Length, "")
                    mydebug.message("a", "goNFCAdd.Icon Name = " & multipartform.Files(0).Filename, "")
                    mydebug.message("a", "goNFCAdd.Icon Type = " & multipartform.Files(0).ContentType, "")

                    Dim fPath As String = nfctemplatedir.path
                    Dim fNameWithoutExtension As String = sName
                    Dim fName As String = fNameWithoutExtension
                    Dim fExt As String = ".png"
                    ' This rejects a name that would place the icon outside the template folder.
                    ' For example, a name containing "..\" or a subfolder separator resolves to a
                    ' parent directory other than nfctemplatedir.path, so the check fails.
                    If Not IsFileInFolder(fPath, fPath & fName & fExt) Then
                        sMessage = "Error: App name cannot be used as an icon file name"
                        bEncounteredError = True
                        GoTo SkipProcessing
                    End If
                    ' This avoids overwriting an existing icon by appending a counter. If
                    ' "Mail.png" and "Mail (1).png" both exist, the loop stops at "Mail (2).png".
                    Dim i As Integer = 1
                    While File.Exists(fPath & fName & fExt)
                        fName = sName & " (" & i.ToString & ")"
                        i = i + 1
                    End While
                    ' The flag is raised only around the write, so an I/O error here is caught by
                    ' eTrap and reported as an icon save failure rather than being skipped by
                    ' Resume Next.
                    bSavingApp = True
                    File.WriteAllBytes(fPath & fName & fExt, multipartform.Files(0).FileContents)
                    sIcon = fName & fExt
                End If
                bSavingApp = False

                ' The "new" type comparison is case-sensitive, while the server agent branch below
                ' lowercases sAppType first.
                If sAppType = "new" Then
                    ' ExistingTemplateName may be "createnew", the first option of the template
                    ' list, which routes to the template inputs page below instead of saving.
                    If Not IsNullOrBlank(nvQuery, "ExistingTemplateName") Then
                        sTemplateName = seURLDecode(nvQuery("ExistingTemplateName"))
                    Else
                        sMessage = "Error: No template file chosen"
                        bEncounteredError = True
                        GoTo SkipProcessing
                    End If
                ElseIf sAppType.ToLower = "iisagent" Then
                    mydebug.message("a", "goNFCAdd.Setting template and webauthurl for iisagent", "")
                    sTemplateName = "iisagent.htm"
                    sWebAuthURL = uriResult.GetLeftPart(UriPartial.Authority) & "/LorviLinAuth/webauth.exe"
                End If

                If sTemplateName <> "createnew" Then
                    mydebug.message("a", "goNFCAdd.Creating new nfc app", "")

                    Dim na As datadir.NFCTEMPLATE.NfcApplication = New datadir.NFCTEMPLATE.NfcApplication
                    na.name = sName
                    na.displayname = sDisplayName
                    na.icon = sIcon
                    na.template = sTemplateName
                    na.url = sURL
                    na.webauthurl = sWebAuthURL

                    Dim newnfc As List(Of datadir.NFCTEMPLATE.NfcApplication) = New List(Of datadir.NFCTEMPLATE.NfcApplication)
                    newnfc.Add(na)

                    ' Only the single new entry is passed, with True. The edit handler instead
                    ' passes the whole rebuilt list with False.
                    If datadir.NFCTEMPLATE.WriteControl(newnfc, True) = True Then
                        bShowPage = True
                        mydebug.message("a", "goNFCAdd.Success saving nfc control file", "")
                    Else
                        mydebug.message("a", "goNFCAdd.Error saving nfc control file", "")
                        sMessage = "Error: Error saving NFC control file"
                    End If
                Else
                    ' This replaces the whole page shell with the template inputs form and carries
                    ' the entered values into it. Stage placeholders such as $CONTENT$ are then
                    ' filled on that form instead.
                    sFileData = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfctemplateinputs.html", sAdministrator)
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$APPNAME$", sName)
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$DISPLAYNAME$", sDisplayName)
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$ICON$", sIcon)
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$APPURL$", sURL)
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$WEBAUTHURL$", sWebAuthURL)
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$PAGE$", "")
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$STAGE1HIDDEN$", "hidden")
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$URLINPUT$", "url")
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$URLINPUT2$", "url2")
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$URLHIDDEN$", "")
                    sFileData = secommon.SafeHTMLReplace(sFileData, "$URL$", sURL)
                End If
        End Select
SkipProcessing:
        ' This is reached both by a normal fall-through and by jumps from validation or icon save
        ' failures, so the flag is cleared in every path.
        bSavingApp = False

        If bEncounteredError = True Then
            ' The stage file for the "new" type is named "addnew", so the error page reloads
            ' "nfc\nfcadd_addnew.html". The "iisagent" type reloads "nfc\nfcadd_iisagent.html".
            If sAppType = "new" Then
                sAppType = "addnew"
            End If
            sUserStage = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfcadd_" & sAppType & ".html", sAdministrator)
        End If

        If Not bEncounteredError And bShowPage = True Then
            Dim sRedirectURL As String = ""
            ' On success the browser is sent back to the NFC list with the cookie nonce in the
            ' query string.
            sRedirectURL = sAdminURL & "?action=nfc&senonce=" & sCookieNonce
            mydebug.message("a", "goNFCAdd.sending " & sRedirectURL & " as redirect location", "")
            send_data("", sRedirectURL)
            Exit Sub
        End If

        'Generate template select list
        Dim sTemplateNames As String = ""
        ' "*.htm*" matches both .htm and .html files. The option matching sTemplateName is
        ' preselected, so a failed submission keeps the user's choice.
        Dim arrTemplateFiles() As String = System.IO.Directory.GetFiles(nfctemplatedir.path, "*.htm*")
        sTemplateNames = "<select class=""form-control"" name=""existingtemplatename"">"
        sTemplateNames = sTemplateNames & "<option value=""createnew"">Create New Template</option>"
        For Each f As String In arrTemplateFiles
            Dim sFilename As String = Path.GetFileName(f)
            Dim sSelect As String = ""
            If sTemplateName = sFilename Then
                sSelect = "selected"
            End If
            sTemplateNames = sTemplateNames & "<option " & sSelect & " value=""" & sFilename & """>" & sFilename & "</option>"
        Next
        sTemplateNames = sTemplateNames & "</select>"
        Dim sIconList As String = ""
        ' The icon list is built only when the stage uses it, because every .png in the folder is
        ' read and embedded as base64 in a data-image attribute.
        If sUserStage.Contains("$ICONLIST$") Then
            Dim arrIconFiles() As String = System.IO.Directory.GetFiles(nfctemplatedir.path, "*.png")
            sIconList = "<select class=""form-control icon-list"" name=""selectedicon"">"
            sIconList = sIconList & "<option value=""new"">Upload New Icon</option>"
            For Each f As String In arrIconFiles
                Dim sfName As String = Path.GetFileName(f)
                Dim sIconDataURI As String = Convert.ToBase64String(System.IO.File.ReadAllBytes(f))
                Dim sSelect As String = ""
                If sIcon = sfName Then
                    sSelect = "selected"
                End If
                sIconList = sIconList & "<option " & sSelect & " value=""" & sfName & """ data-image=""" & sIconDataURI & """>" & sfName & "</option>"
            Next
            sIconList = sIconList & "</select>"
        End If
        ' The list markup is inserted with plain Replace, while the user-entered values below go
        ' through SafeHTMLReplace. Running this after the error path refills the redisplayed form
        ' with what was submitted.
        sUserStage = sUserStage.Replace("$EXISTINGTEMPLATE$", sTemplateNames)
        sUserStage = sUserStage.Replace("$ICONLIST$", sIconList)
        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$NAME$", sName)
        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$DISPLAYNAME$", sDisplayName)
        sUserStage = secommon.SafeHTMLReplace(sUserStage, "$URL$", sURL)
        sFileData = sFileData.Replace("$CONTENT$", sUserStage)

        Dim sTemplateFile As String = GetTemplate("nfc", True)
        ' This is a second nesting level: the finished add page becomes the $CONTENT$ of the
        ' shared "nfc" template.
        sFileData = sTemplateFile.Replace("$CONTENT$", sFileData)

        ' If the composed result equals "ERROR", the method returns without sending anything.
        If sFileData = "ERROR" Then
            Exit Sub
        End If

        send_data(sFileData, "")

        Exit Sub
eTrap:
        If Err.Number Then
            mydebug.message("a", "goNFCAdd.---------- WARNING ERROR " & Err.Description, "")
            ' The flag is cleared before resuming so that a later error is not treated as another
            ' icon save failure.
            If bSavingApp Then
                bSavingApp = False
                sMessage = "Error: Error saving icon file"
                bEncounteredError = True
                Resume SkipProcessing
            End If
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the edit form for the app named by the "app" query value. The form is filled from that
    ''' entry of the control file, with icon and template lists that preselect the entry's current
    ''' values. The form is submitted to the handler that saves the edit.
    ''' </summary>
    Sub goNFCEdit()
        On Error GoTo eTrap
        mydebug.message("a", "goNFCEdit.Started", "")

        Dim sEditApp As String = ""
        Dim sFileData As String = ""

        sFileData = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfcedit.html", sAdministrator)

        ' Without an app name there is nothing to show, so the user is redirected to the NFC list
        ' and no page is rendered.
        If Not IsNullOrBlank(nvQuery, "app") Then
            sEditApp = seURLDecode(nvQuery("app"))
        Else
            sMessage = "Error: No app specified to edit"
            Dim sRedirectURL As String = sAdminURL & "?action=nfc&senonce=" & sCookieNonce
            mydebug.message("a", "goNFCEdit.sending " & sRedirectURL & " as redirect location", "")
            send_data("", sRedirectURL)
            Exit Sub
        End If

        Dim appsinfile As List(Of datadir.NFCTEMPLATE.NfcApplication) = New List(Of datadir.NFCTEMPLATE.NfcApplication)
        appsinfile = datadir.NFCTEMPLATE.ReadControl

        ' This starts as a fresh instance, so if no stored entry matches, the form is rendered
        ' from that instance's default field values. If several entries match, the last one wins.
        Dim appToEdit As datadir.NFCTEMPLATE.NfcApplication = New datadir.NFCTEMPLATE.NfcApplication

        'Find app to edit
        For Each a As datadir.NFCTEMPLATE.NfcApplication In appsinfile
            If a.name = sEditApp Then
                appToEdit = a
            End If
        Next

        ' Both placeholders start with the current name. The save handler looks up the entry by
        ' AppToEdit and applies AppName as the possibly changed name, which is how a rename is
        ' carried.
        sFileData = secommon.SafeHTMLReplace(sFileData, "$EXISTINGNAME$", appToEdit.name)
        sFileData = secommon.SafeHTMLReplace(sFileData, "$NAME$", appToEdit.name)
        sFileData = secommon.SafeHTMLReplace(sFileData, "$DISPLAYNAME$", appToEdit.displayname)

        'load icon list
        Dim sIconList As String = ""
        Dim arrIconFiles() As String = System.IO.Directory.GetFiles(nfctemplatedir.path, "*.png")
        sIconList = "<select class=""form-control icon-list"" name=""selectedicon"">"
        sIconList = sIconList & "<option value=""new"">Upload New Icon</option>"
        ' Every .png in the template folder is read and embedded in the option's data-image
        ' attribute. The entry's current icon is preselected.
        For Each f As String In arrIconFiles
            Dim sFilename As String = Path.GetFileName(f)
            Dim sIconDataURI As String = Convert.ToBase64String(System.IO.File.ReadAllBytes(f))
            Dim sSelect As String = ""
            If appToEdit.icon = sFilename Then
                sSelect = "selected"
            End If
            sIconList = sIconList & "<option " & sSelect & " value=""" & sFilename & """ data-image=""" & sIconDataURI & """>" & sFilename & "</option>"
        Next
        sIconList = sIconList & "</select>"
        sFileData = sFileData.Replace("$ICONLIST$", sIconList)

        'Load template file list
        Dim sTemplateNames As String = ""
        Dim arrTemplateFiles() As String = System.IO.Directory.GetFiles(nfctemplatedir.path, "*.htm*")
        sTemplateNames = "<select class=""form-control"" name=""existingtemplatename"">"
        sTemplateNames = sTemplateNames & "<option value=""createnew"">Create New Template</option>"
        ' The entry's current template is preselected. File names pass through webdisplay here,
        ' both for the value and for the shown text.
        For Each f As String In arrTemplateFiles
            Dim sFilename As String = Path.GetFileName(f)
            Dim sSelect As String = ""
            If appToEdit.template = sFilename Then
                sSelect = "selected"
            End If
            sTemplateNames = sTemplateNames & "<option " & sSelect & " value=""" & _
                secommon.webdisplay(sFilename) & """>" & secommon.webdisplay(sFilename) & "</option>"
        Next
        sTemplateNames = sTemplateNames & "</select>"
        sFileData = sFileData.Replace("$EXISTINGTEMPLATE$", sTemplateNames)
        sFileData = secommon.SafeHTMLReplace(sFileData, "$URL$", appToEdit.url)

        ' The filled edit page becomes the $CONTENT$ of the shared "nfc" template before it is
        ' sent.
        Dim sTemplateFile As String = GetTemplate("nfc", True)
        sFileData = sTemplateFile.Replace("$CONTENT$", sFileData)

        If sFileData = "ERROR" Then
            Exit Sub
        End If

        send_data(sFileData, "")

        Exit Sub
eTrap:
        If Err.Number Then
            mydebug.message("a", "goNFCEdit.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Validates a submitted edit, optionally stores a new icon, and rewrites the whole control
    ''' file with the edited entry replaced in place. Every validation failure jumps to Form, which
    ''' redisplays the edit page with the submitted values and the message in sMessage. On success
    ''' it redirects to the NFC list.
    ''' </summary>
    Private Sub goNFCEditComplete()
        On Error GoTo eTrap
        mydebug.message("a", "goNFCEditComplete.Started", "")

        Dim bEncounteredError As Boolean = False
        Dim sAppToEdit As String = ""
        Dim sAppName As String = ""
        Dim sDisplayName As String = ""
        Dim sURL As String = ""
        Dim resultURI As Uri
        Dim sWebAuthURL As String = ""
        Dim sIcon As String = ""
        Dim sTemplateName As String = ""
        Dim bEditSuccess As Boolean = False

        ' oAppNewData ends up holding the stored entry being edited. Its name is used both to keep
        ' the rename check from clashing with itself and to find the entry when the list is
        ' rebuilt.
        Dim oAppNewData As datadir.NFCTEMPLATE.NfcApplication = New datadir.NFCTEMPLATE.NfcApplication
        Dim appsinfile As List(Of datadir.NFCTEMPLATE.NfcApplication) = New List(Of datadir.NFCTEMPLATE.NfcApplication)
        appsinfile = datadir.NFCTEMPLATE.ReadControl

        If Not IsNullOrBlank(nvQuery, "AppToEdit") Then
            sAppToEdit = seURLDecode(nvQuery("AppToEdit"))
            For Each a As datadir.NFCTEMPLATE.NfcApplication In appsinfile
                If a.name = sAppToEdit Then
                    oAppNewData = a
                End If
            Next
            ' The entry counts as found only when the name of the last matching record equals the
            ' requested one.
            If oAppNewData.name <> sAppToEdit Then
                sMessage = "Error: App to edit was not found"
                GoTo Form
            End If
        Else
            sMessage = "Error: No app specified to edit"
            GoTo Form
        End If

        If Not IsNullOrBlank(nvQuery, "AppName") Then
            sAppName = seURLDecode(nvQuery("AppName"))
            For Each a As datadir.NFCTEMPLATE.NfcApplication In appsinfile
                ' A name held by another entry is rejected, but keeping the entry's own name is
                ' allowed. When editing "Mail", keeping "Mail" passes, while renaming to "Portal"
                ' fails if "Portal" already exists.
                If a.name = sAppName AndAlso a.name <> oAppNewData.name Then
                    sMessage = "Error: An app with this name already exists"
                    GoTo Form
                End If
            Next
        Else
            sMessage = "Error: No app name specified"
            GoTo Form
        End If

        If Not IsNullOrBlank(nvQuery, "DisplayName") Then
            sDisplayName = seURLDecode(nvQuery("DisplayName"))
        Else
            sMessage = "Error: No display name specified"
            GoTo Form
        End If

        If Not IsNullOrBlank(nvQuery, "URL") Then
            sURL = seURLDecode(nvQuery("URL"))
            ' resultURI is kept so that the web auth URL can be rebuilt from the new URL's
            ' authority below.
            If System.Uri.TryCreate(sURL, UriKind.Absolute, resultURI) <> True Then
                sMessage = "Error: URL does not seem to be valid"
                GoTo Form
            End If
        Else
            sMessage = "Error: No URL specified"
            GoTo Form
        End If

        If Not IsNullOrBlank(nvQuery, "selectedicon") Then
            sIcon = seURLDecode(nvQuery("selectedicon"))
        End If

        If bEncounteredError = True Then
            GoTo Form
        End If

        If sIcon = "new" Then
            ' As in the add handler, the first uploaded file is the icon, and an empty upload is
            ' refused.
            If multipartform.Files(0).FileContents.Length = 0 Then
                sMessage = "Error: No icon file uploaded"
                GoTo Form
            End If
            mydebug.message("a", "goNFCAdd.Icon length = " & multipartform.Files(0).FileContents.Length, "")
            mydebug.message("a", "goNFCAdd.Icon Name = " & multipartform.Files(0).Filename, "")
            mydebug.message("a", "goNFCAdd.Icon Type = " & multipartform.Files(0).ContentType, "")

            Dim fPath As String = nfctemplatedir.path
            Dim fNameWithoutExtension As String = sAppName
            Dim fName As String = fNameWithoutExtension
            Dim fExt As String = ".png"
            ' This rejects names whose icon path would resolve outside the template folder.
            If Not IsFileInFolder(fPath, fPath & fName & fExt) Then
                sMessage = "Error: App name cannot be used as an icon file name"
                GoTo Form
            End If
            Dim i As Integer = 1
            ' The counter suffix here has no space before the parenthesis: "Mail.png" taken gives
            ' "Mail(1).png".
            While File.Exists(fPath & fName & fExt)
                fName = sAppName & "(" & i.ToString & ")"
                i = i + 1
            End While
            File.WriteAllBytes(fPath & fName & fExt, multipartform.Files(0).FileContents)
            ' The write is confirmed by checking that the file exists, because a write error under
            ' Resume Next would otherwise go unnoticed.
            If Not File.Exists(fPath & fName & fExt) Then sMessage = "Error: Error saving icon file" : GoTo Form
            sIcon = fName & fExt
        End If

        ' A web auth URL is rebuilt only for entries that already had one, from the new URL's
        ' scheme, host and port. Entries without one keep an empty value.
        If Not String.IsNullOrWhiteSpace(oAppNewData.webauthurl) Then
            sWebAuthURL = resultURI.GetLeftPart(UriPartial.Authority) & "/LorviLinAuth/webauth.exe"
        End If

        ' A missing template field leaves sTemplateName empty, and it is saved that way.
        ' "createnew" is refused because this handler cannot create templates.
        If Not IsNullOrBlank(nvQuery, "existingtemplatename") Then
            sTemplateName = seURLDecode(nvQuery("existingtemplatename"))
            If sTemplateName = "createnew" Then
                sMessage = "Error: No template file specified"
                GoTo Form
            End If
        End If

        mydebug.message("a", "goNFCAdd.Editing nfc app", "")

        Dim NewData As List(Of datadir.NFCTEMPLATE.NfcApplication) = New List(Of datadir.NFCTEMPLATE.NfcApplication)

        'Build app data
        For Each a As datadir.NFCTEMPLATE.NfcApplication In appsinfile
            If a.name = oAppNewData.name Then
                Dim na As datadir.NFCTEMPLATE.NfcApplication = New datadir.NFCTEMPLATE.NfcApplication
                mydebug.message("a", "goNFCAdd.Editing app with current name of " & a.name, "")
                na.name = sAppName
                na.displayname = sDisplayName
                na.icon = sIcon
                na.template = sTemplateName
                na.url = sURL
                na.webauthurl = sWebAuthURL
                NewData.Add(na)
            Else
                NewData.Add(a)
            End If
        Next

        ' The full rebuilt list is passed with False, whereas the add handler passes only the new
        ' entry with True.
        If datadir.NFCTEMPLATE.WriteControl(NewData, False) Then
            mydebug.message("a", "goNFCEditComplete.Success saving nfc control file", "")
            bEditSuccess = True
        Else
            mydebug.message("a", "goNFCEditComplete.Error saving nfc control file", "")
            sMessage = "Error: Error saving NFC control file"
            GoTo Form
        End If

        If bEditSuccess = True Then
            Dim sRedirectURL As String = sAdminURL & "?action=nfc&senonce=" & sCookieNonce
            mydebug.message("a", "goNFCEditComplete.sending " & sRedirectURL & " as redirect location", "")
            send_data("", sRedirectURL)
            Exit Sub
        End If
' This is the target of every validation jump. It redisplays the edit page using the original
' name, the submitted values and the module-level PageHtml buffer.
Form:
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "nfc\nfcedit.html", sAdministrator)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EXISTINGNAME$", oAppNewData.name)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$NAME$", sAppName)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DISPLAYNAME$", sDisplayName)
        'load icon list
        Dim sIconList As String = ""
        Dim arrIconFiles() As String = System.IO.Directory.GetFiles(nfctemplatedir.path, "*.png")
        sIconList = "<select class=""form-control icon-list"" name=""selectedicon"">"
        sIconList = sIconList & "<option value=""new"">Upload New Icon</option>"
        For Each f As String In arrIconFiles
            Dim sFilename As String = Path.GetFileName(f)
            Dim sIconDataURI As String = Convert.ToBase64String(System.IO.File.ReadAllBytes(f))
            Dim sSelect As String = ""
            ' The preselected icon is the submitted one. After an early failure sIcon is still
            ' empty, so no icon option is selected.
            If sIcon = sFilename Then
                sSelect = "selected"
            End If
            sIconList = sIconList & "<option " & sSelect & " value=""" & sFilename & """ data-image=""" & sIconDataURI & """>" & sFilename & "</option>"
        Next
        sIconList = sIconList & "</select>"
        PageHtml = PageHtml.Replace("$ICONLIST$", sIconList)

        'load template file list
        Dim sTemplateNames As String = ""
        Dim arrTemplateFiles() As String = System.IO.Directory.GetFiles(nfctemplatedir.path, "*.htm*")
        sTemplateNames = "<select class=""form-control"" name=""existingtemplatename"">"
        sTemplateNames = sTemplateNames & "<option value=""createnew"">Create New Template</option>"
        For Each f As String In arrTemplateFiles
            Dim sFilename As String = Path.GetFileName(f)
            Dim sSelect As String = ""
            ' The submitted template is preselected. It is empty if the failure happened before
            ' the template field was read.
            If sTemplateName = sFilename Then
                sSelect = "selected"
            End If
            sTemplateNames = sTemplateNames & "<option " & sSelect & " value=""" & sFilename & """>" & sFilename & "</option>"
        Next
        sTemplateNames = sTemplateNames & "</select>"
        PageHtml = PageHtml.Replace("$EXISTINGTEMPLATE$", sTemplateNames)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$URL$", sURL)

        ' The edit page is wrapped in the shared "nfc" template, as in the other handlers.
        Dim sTemplate_ As String = GetTemplate("nfc", True)
        PageHtml = sTemplate_.Replace("$CONTENT$", PageHtml)

        If PageHtml = "ERROR" Then
            Exit Sub
        End If

        send_data(PageHtml, "")

        Exit Sub
eTrap:
        If Err.Number Then
            mydebug.message("a", "goNFCEditComplete.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Fetches the HTML page at the "URL" query value and returns it with two elements added to its
    ''' head. A base element makes the page's relative links resolve against the source URL, and a
    ''' stylesheet link points to an admin-served CSS resource. With no URL, an empty document is
    ''' serialized and sent.
    ''' </summary>
    Private Sub goLoadExternalPage()
        On Error GoTo eTrap
        mydebug.message("a", "goLoadExternalPage.Started", "")
        Dim sURL As String = ""

        If Not IsNullOrBlank(nvQuery, "URL") Then
            sURL = nvQuery("URL")
        End If
        Dim fileData As HtmlAgilityPack.HtmlDocument = New HtmlAgilityPack.HtmlDocument

        If Not String.IsNullOrWhiteSpace(sURL) Then
            ' UriBuilder normalizes the input; a value without a scheme is given http by default.
            Dim builder As UriBuilder = New UriBuilder(sURL)
            Dim uri As Uri = builder.Uri
            fileData = New HtmlWeb().Load(uri.ToString)
            Dim headnode As HtmlNode = fileData.DocumentNode.SelectSingleNode("/html/head")
            Dim baseNode As HtmlNode = fileData.CreateElement("base")
            headnode.AppendChild(baseNode)
            baseNode.SetAttributeValue("href", uri.ToString & "/")
            Dim linkNode As HtmlNode = fileData.CreateElement("link")
            headnode.AppendChild(linkNode)
            linkNode.SetAttributeValue("rel", "stylesheet")
            ' The stylesheet is served by this admin site's getresource action, based on
            ' sRequestURL, not by the fetched site.
            linkNode.SetAttributeValue("href", sRequestURL & "/secadmin/?action=getresource&filepath=resources/css/nfc-template.css")
            baseNode.SetAttributeValue("href", uri.ToString & "/")
        End If
        Dim sOutput As String = ""
        sOutput = fileData.DocumentNode.WriteTo()
        send_data(sOutput, "")
        Exit Sub
eTrap:
        If Err.Number Then
            mydebug.message("a", "goLoadExternalPage.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Reports whether sFile's containing directory is exactly sFolder. Both are resolved to full
    ''' paths and compared with trailing separators removed and without regard to case. An empty
    ''' folder means the current directory.
    ''' </summary>
    Private Function IsFileInFolder(ByVal sFolder As String, ByVal sFile As String) As Boolean
        Try
            Dim sBase As String = If(String.IsNullOrEmpty(sFolder), Directory.GetCurrentDirectory(), Path.GetFullPath(sFolder))
            ' Resolving the full path collapses ".." segments. With folder "C:\t" and file
            ' "C:\t\..\x.png", the parent is "C:\", which does not match.
            Dim sParent As String = Path.GetDirectoryName(Path.GetFullPath(sFile))
            ' GetDirectoryName returns Nothing for a root path, which has no parent to compare.
            If sParent Is Nothing Then
                Return False
            End If
            Return String.Equals(sBase.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), _
                sParent.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any path that cannot be resolved, such as one containing invalid characters, counts
            ' as not in the folder.
            Return False
        End Try
    End Function

End Module
