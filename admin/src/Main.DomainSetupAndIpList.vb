' Builds parts of the admin web pages: domain drop-downs and allowed-domain checkboxes from the
' LDAP domain settings, and the table of REST client addresses kept in an encrypted file. The
' domain routines share one format. AppEnvironment.sLdapMultiDomain is a comma-separated list of
' number=name entries, and the primary domain is number 1. domainnumber and getdomainname convert
' between a domain's name and its number. ListIP reads CONTROL\REST_LIST and goAddIP rewrites it,
' both using AppEnvironment.sKey, so the two must keep the same line format of star-joined
' addresses, an equals sign and a key.
Imports adminAPI.adminAPI
Imports SerialNET
Imports System.IO
Imports System.Math

Imports System.Web
Imports System.Net.Mail
Imports System.Convert
Imports System.Security
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Sockets
Imports System.DirectoryServices
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Microsoft.CSharp
Imports System.CodeDom.Compiler
Imports System.Resources
Imports System.ComponentModel
Imports System.Net.Security
Imports System.Security.Principal
Imports System.Management
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports HtmlAgilityPack
Partial Module Main
    ''' <summary>
    ''' Replaces $DOMAINS$ in sHTML with a Domain drop-down. sDomain comes first, then the primary
    ''' domain if it differs, then each list entry whose name is not the primary and whose number
    ''' has not been emitted yet. Example: sDomain=sales.local (number 2), primary corp.local and
    ''' list "2=sales.local,3=hr.local," give sales.local, corp.local, hr.local; entry 2 is skipped
    ''' by its number.
    ''' </summary>
    Private Function domainsetup3(ByVal sHTML As String, ByVal sSection As String, ByVal sDomain As String) As String
        ' On any runtime error vbError logs it and resumes at the next statement, so a failing
        ' step is skipped and the function still goes on to fill the token.
        On Error GoTo vbError
        Dim sDomains As String

        mydebug.message("a", "domainsetup3.sDomain=" & sDomain, "")
        sDomains = ""

        'Helpdesk admin
        If bHelpDeskAdmin = True And AppEnvironment.bSAASEnabled = True Then
            ' A helpdesk admin in SaaS mode gets no choice: the name of the domain stored in
            ' sHelpdeskAdmin_DomainNumber is shown as text and posted through a hidden DOMAIN
            ' field.
            Dim sDomain2 As String
            sDomain2 = getdomainname(sHelpdeskAdmin_DomainNumber)
            sDomains = sDomain2 & "<input id=""DOMAIN"" type=hidden value=""" & secommon.webdisplay(sDomain2) & """name=""DOMAIN"">"
            ' Jumping past the list skips the closing </select>, which this branch never opened.
            GoTo ignore_dropdown

        End If

        'For the Advance Options Page Do Not Show The Domains are they are set in the Basic Options Page
        If sSection = "LOGGING" Or sSection = "RESTAPI" Then
            ' At ignore_dropdown the token is replaced again with sDomains, still empty here, so
            ' the page gets the same result.
            domainsetup3 = Replace(sHTML, "$DOMAINS$", "") 'So in Advance.html they will not show
            GoTo ignore_dropdown
        End If
        'LDAP
        Dim sPrimaryDomainNumber As String
        ' domainnumber returns Nothing for a name not in the settings. The number seeds
        ' sSaveDomains below, so sDomain's own list entry is not offered twice.
        sPrimaryDomainNumber = domainnumber(sDomain)
        If AppEnvironment.bSAASEnabled Then
            ' In SaaS mode the chosen domain's number is kept in sHelpdeskAdmin_DomainNumber, the
            ' shared value the helpdesk branch above reads.
            sHelpdeskAdmin_DomainNumber = sPrimaryDomainNumber
        End If
        ' sDomain is the first option, so the browser shows it as the current choice; changing the
        ' selection calls the page's dropChange script.
        sDomains = "Domain <select size=""1"" class=""auto-style3"" name=""DOMAIN"" onchange='dropChange(this.form.DOMAIN);'><option value=""" & secommon.webdisplay(sDomain) & """>" & secommon.webdisplay(sDomain) & "</option>"
        If sDomain <> AppEnvironment.sLdapPrimaryDomain Then
            sDomains += "<option value=""" & secommon.webdisplay(AppEnvironment.sLdapPrimaryDomain) & """>" & secommon.webdisplay(AppEnvironment.sLdapPrimaryDomain) & "</option>"
        End If

        Dim sSaveDomains As String
        ' Comma-terminated list of numbers already written. Duplicates are detected by the number
        ' before '=', not by the name.
        sSaveDomains = sPrimaryDomainNumber & ","
        Dim sDomainList As String()
        Dim sDomain1 As String
        sDomainList = Split(AppEnvironment.sLdapMultiDomain, ",")
        For Each sDomain1 In sDomainList
            ' The text after the first '=' is the domain name. Empty pieces from a trailing comma
            ' and the primary domain, already listed, are skipped.
            If sDomain1 <> "" And (Mid(sDomain1, InStr(sDomain1, "=") + 1) <> AppEnvironment.sLdapPrimaryDomain) Then
                Dim sDomain1Number As String
                ' The text before the first '=' is the domain number, e.g. 3 for "3=hr.local".
                sDomain1Number = Left(sDomain1, (InStr(sDomain1, "=") - 1))
                'Check if it Was Already Created
                Dim sSaveArray As String()
                Dim sSave As String
                Dim bSkip As Boolean
                bSkip = False
                ' Splitting the comma-terminated list leaves an empty last element, which matches
                ' only an entry with an empty number.
                sSaveArray = Split(sSaveDomains, ",")
                For Each sSave In sSaveArray
                    If sSave = sDomain1Number Then
                        bSkip = True
                        Exit For
                    End If
                Next
                If bSkip = False Then
                    'Option Buttons
                    sDomains += "<option value=""" & secommon.webdisplay(Mid(sDomain1, InStr(sDomain1, "=") + 1)) & """>" & secommon.webdisplay(Mid(sDomain1, InStr(sDomain1, "=") + 1)) & "</option>"
                    ' Recording the number makes any later entry with the same number skip, so the
                    ' first name listed for a number wins.
                    sSaveDomains += sDomain1Number & ","
                End If

            End If
        Next
        sDomains += "</select>"

ignore_dropdown:
        ' Reached by all three branches; Replace substitutes every occurrence of $DOMAINS$.
        domainsetup3 = Replace(sHTML, "$DOMAINS$", sDomains)
        Exit Function

vbError:
        If Err.Number Then
            mydebug.message("a", "domainsetup3.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number), "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Replaces $ALLOWDOMAINS$ with checkboxes, each checked when its domain is in sAllowedDomains.
    ''' The order is the default domain, the primary if it differs, then list entries not named
    ''' sDefaultDomain and not sharing a number already used.
    ''' </summary>
    Private Function domainsetup2(ByVal sHTML As String, ByVal sDefaultDomain As String, ByVal sAllowedDomains As String, Optional ByVal bIncludeSearch As Boolean = False) As String
        On Error GoTo vbError
        Dim sDomains As String

        sDomains = ""
        Dim sCheckStart As String
        Dim sCheckEnd As String
        ' Checked and unchecked templates. $DOMAIN$ is filled for each domain after the template
        ' is embedded, and every checkbox posts under the name allow.
        sCheckStart = "<input id=""allow_$DOMAIN$"" type=""checkbox"" name=""allow"" value=""$DOMAIN$"" checked />"
        sCheckEnd = "<input id=""allow_$DOMAIN$"" type=""checkbox"" name=""allow"" value=""$DOMAIN$"" />"

        If AppEnvironment.bSAASEnabled = True Then
            ' In SaaS mode the token is replaced with an empty string, so no checkboxes appear.
            GoTo ignore_drop_down
        End If

        Dim sDomainNumber As String
        Dim sNeedDomain As String
        Dim sTemp As String
        Dim sTemp1 As String
        sDomainNumber = domainnumber(sDefaultDomain)
        If AppEnvironment.bSAASEnabled Then
            sHelpdeskAdmin_DomainNumber = sDomainNumber
        End If
        sDomains = ""
        sNeedDomain = sDefaultDomain
        sTemp1 = ""
        ' The default and primary domains count as allowed when their name is a whole entry of
        ' sAllowedDomains, so that list is expected to be comma-terminated.
        If InStr("," & sAllowedDomains, "," & sNeedDomain & ",") > 0 Then
            'Selected
            sTemp1 = "<div class=""checkbox""><label>" & sCheckStart & "<span></span>" & secommon.webdisplay(sNeedDomain) & "</label></div>"
        Else
            'Not Selected
            sTemp1 = "<div class=""checkbox""><label>" & sCheckEnd & "<span></span>" & secommon.webdisplay(sNeedDomain) & "</label></div>"
        End If
        sTemp = sTemp1
        ' $DOMAIN$ fills both the id suffix (allow_corp.local) and the checkbox value.
        sTemp = Replace(sTemp, "$DOMAIN$", sNeedDomain)
        sDomains += sTemp

        ' The primary domain gets its own fixed checkbox only when it is not the default, so it is
        ' not repeated as a second fixed box.
        If sDefaultDomain <> AppEnvironment.sLdapPrimaryDomain Then
            'Primary Domain
            sNeedDomain = AppEnvironment.sLdapPrimaryDomain
            sTemp1 = ""
            If InStr("," & sAllowedDomains, "," & sNeedDomain & ",") > 0 Then
                'Selected
                sTemp1 = "<div class=""checkbox""><label>" & sCheckStart & "<span></span>" & secommon.webdisplay(sNeedDomain) & "</label></div>"
            Else
                'Not Selected
                sTemp1 = "<div class=""checkbox""><label>" & sCheckEnd & "<span></span>" & secommon.webdisplay(sNeedDomain) & "</label></div>"
            End If
            sTemp = sTemp1
            sTemp = Replace(sTemp, "$DOMAIN$", sNeedDomain)
            sDomains += sTemp
        End If
        Dim sSaveDomains As String
        ' Seeded with the default domain's number, so its list entry is skipped by number as well
        ' as by name.
        sSaveDomains = sDomainNumber & ","
        Dim sDomainList As String()
        Dim sDomain1 As String
        sDomainList = Split(AppEnvironment.sLdapMultiDomain, ",")
        Dim iDomainCount As Integer = 0
        ' Here list items are compared whole, so unlike the InStr checks above a missing trailing
        ' comma does not matter; "corp.local,hr.local" yields corp.local and hr.local.
        Dim lstAllowedDomains As List(Of String) = sAllowedDomains.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries).ToList()

        For Each sDomain1 In sDomainList
            ' Unlike domainsetup3, this excludes entries by the default domain's name rather than
            ' the primary's.
            If sDomain1 <> "" And (Mid(sDomain1, InStr(sDomain1, "=") + 1) <> sDefaultDomain) Then
                Dim sDomain1Number As String
                sDomain1Number = Left(sDomain1, (InStr(sDomain1, "=") - 1))
                'Check if it Was Already Created
                Dim sSaveArray As String()
                Dim sSave As String
                Dim bSkip As Boolean
                bSkip = False
                sSaveArray = Split(sSaveDomains, ",")
                For Each sSave In sSaveArray
                    If sSave = sDomain1Number Then
                        bSkip = True
                        Exit For
                    End If
                Next
                If bSkip = False Then
                    'Option Buttons
                    sNeedDomain = Mid(sDomain1, InStr(sDomain1, "=") + 1)
                    sTemp1 = ""
                    If lstAllowedDomains.Contains(sNeedDomain) Then
                        'Selected
                        sTemp1 = "<div class=""checkbox""><label>" & sCheckStart & "<span></span>" & secommon.webdisplay(sNeedDomain) & "</label></div>"
                    Else
                        'Not Selected
                        sTemp1 = "<div class=""checkbox""><label>" & sCheckEnd & "<span></span>" & secommon.webdisplay(sNeedDomain) & "</label></div>"
                    End If
                    sTemp = sTemp1
                    sTemp = Replace(sTemp, "$DOMAIN$", sNeedDomain)
                    sDomains += sTemp
                    sSaveDomains += sDomain1Number & ","
                    ' Counts only checkboxes from the multi-domain list; the fixed default and
                    ' primary boxes are not included.
                    iDomainCount += 1
                End If

            End If
        Next
        ' Select All and Unselect All call page scripts and appear only if at least one list
        ' domain was added, e.g. not when sLdapMultiDomain is empty.
        If iDomainCount > 0 Then
            sDomains += "<button class=""btn btn-primary"" id=""btnselectalldomains"" type=""button"" onclick=""selectalldomains();"">Select All</button>"
            sDomains += "&nbsp;&nbsp;<button class=""btn btn-primary"" id=""btnunselectalldomains"" type=""button"" onclick=""unselectalldomains();"">Unselect All</button>"
        End If
ignore_drop_down:
        domainsetup2 = Replace(sHTML, "$ALLOWDOMAINS$", sDomains)

        Exit Function

vbError:
        If Err.Number Then
            mydebug.message("a", "domainsetup2.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number), "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Maps a domain number to its name. "1" is the primary domain, and any other number is looked
    ''' up in sLdapMultiDomain, where the first matching entry wins. An unknown number returns the
    ''' text "ERROR Domain Not Found" rather than raising, and domainsetup3's helpdesk branch would
    ''' display that text.
    ''' </summary>
    Private Function getdomainname(ByVal sDomainNumber As String) As String
        On Error GoTo vbError
        'ldap domains
        If sDomainNumber = "1" Then
            'primary domain
            getdomainname = AppEnvironment.sLdapPrimaryDomain
            Exit Function
        End If

        Dim sDomainList As String()
        Dim sDomain1 As String
        sDomainList = Split(AppEnvironment.sLdapMultiDomain, ",")
        For Each sDomain1 In sDomainList
            If sDomain1 <> "" Then
                ' Only the part before '=' is compared, so "3=hr.local" matches "3" but not "30".
                If Left(sDomain1, (InStr(sDomain1, "=") - 1)) = sDomainNumber Then
                    getdomainname = Mid(sDomain1, InStr(sDomain1, "=") + 1)
                    Exit Function
                End If
            End If
        Next
        'failed
        getdomainname = "ERROR Domain Not Found"
        Exit Function

vbError:
        If Err.Number Then
            mydebug.message("a", "getdomainname.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number), "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Maps a name to its number, the reverse of getdomainname. The primary name gives "1" (the
    ''' integer is converted to the String return type). A listed name gives the text before its
    ''' '=', and an unknown name gives Nothing.
    ''' </summary>
    Private Function domainnumber(ByVal sDomainName As String) As String
        On Error GoTo vbError
        If (sDomainName = AppEnvironment.sLdapPrimaryDomain) Then
            domainnumber = 1
            mydebug.message("a", "domainnumber.primary domain found returning 1", "")
            Exit Function
        End If
        Dim sDomainList() As String
        Dim sDomain As String
        sDomainList = Split(AppEnvironment.sLdapMultiDomain, ",")
        For Each sDomain In sDomainList
            If sDomain <> "" Then
                ' The name must equal the whole text after the first '='.
                If (sDomainName = Mid(sDomain, InStr(sDomain, "=") + 1)) Then
                    domainnumber = Left(sDomain, (InStr(sDomain, "=") - 1))
                    mydebug.message("a", "domainnumber.multiple domain found returning " & domainnumber, "")
                    Exit Function
                End If
            End If
        Next
        Return Nothing

vbError:
        If Err.Number Then
            mydebug.message("a", "domainnumber.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number), "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Points the LDAP layer at one domain, reads the admin record and stores counts in the shared
    ''' fields lIceUsers, lUserCount and lIceDaysUsed. Returns False only when seldap.remoteldap
    ''' fails, after reporting through Senderror; otherwise it returns True.
    ''' </summary>
    Private Function UsersFromAdminControl(Optional ByVal sDomainNumber As String = "1") As Boolean

        On Error GoTo Error_Handler
        Dim sArray As String
        ' Only SaaS mode honours sDomainNumber; otherwise domain 1, the primary, is used whatever
        ' the caller passed.
        If AppEnvironment.bSAASEnabled Then
            mydebug.message("a", "UsersFromAdminControl.Setting up for Domain Number " & sDomainNumber, "")
            If Not seldap.remoteldap(sDomainNumber) Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Return False
            End If
        Else
            mydebug.message("a", "UsersFromAdminControl.Setting up for Primary Domain Number 1", "")
            If Not seldap.remoteldap(1) Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Return False
            End If
        End If
        sArray = seldap.GetAdminData()
        mydebug.message("a", "UsersFromAdminControl.Admin User Data=" & sArray, "")
        ' A record starting with "SE" holds fixed-width digits at zero-based positions 26-27 for
        ' days used, 28-33 for lIceUsers and 39-44 for lUserCount. For any other record the two
        ' user counts are zeroed, but lIceDaysUsed keeps its previous value.
        If Left(sArray, 2) = "SE" Then
            lIceUsers = CLng(sArray.Substring(28, 6))
            lUserCount = CLng(sArray.Substring(39, 6))
            lIceDaysUsed = CLng(sArray.Substring(26, 2))
        Else
            lIceUsers = 0
            lUserCount = 0
        End If

        mydebug.message("a", "UsersFromAdminControl.ICE Days Used=" & CStr(lIceDaysUsed), "")
        mydebug.message("a", "UsersFromAdminControl.ICE Users=" & CStr(lIceUsers), "")
        mydebug.message("a", "UsersFromAdminControl.Non ICE User=" & CStr(lUserCount), "")
        Return True

Error_Handler:
        ' A failed conversion, e.g. non-digits in a field, is logged and skipped, leaving that
        ' field unchanged, and the function still returns True.
        If (Err.Number) Then
            mydebug.message("a", "UsersFromAdminControl.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number), "")
            Resume Next
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Fills $IPOPTIONS$ with one table row per allowed REST client address, showing an iplist
    ''' checkbox, the address and the key of its line. Also sets $ALLOWREST$ to "checked" when
    ''' AppEnvironment.bRESTEnabled is true.
    ''' </summary>
    Private Function ListIP(ByVal sHTML As String) As String

        On Error GoTo ErrorHandler
        mydebug.message("a", "REST: ListIP() called", "")

        Dim sReturn As String
        sReturn = ""

        If Not My.Computer.FileSystem.FileExists(AppEnvironment.sDirData & "\CONTROL\REST_LIST") Then
            ' A missing REST_LIST is created empty so later reads find it, and the table is then
            ' empty.
            File.Create(AppEnvironment.sDirData & "\CONTROL\REST_LIST").Close()
        Else
            Dim sFile As String
            sFile = getfile(AppEnvironment.sDirData & "\CONTROL\REST_LIST")

            mydebug.message("a", "REST: ListIP: Opening file buffer to: " & AppEnvironment.sDirData & "\CONTROL\REST_LIST", "")
            ' The file is stored encrypted with AppEnvironment.sKey; goAddIP writes it with the
            ' matching EncryptStrStr call.
            sFile = _aesCipher.DecryptStrStr(sFile, AppEnvironment.sKey, True)
            mydebug.message("a", "REST: ListIP: File buffer length: " & Len(sFile), "")
            Dim vDetails() As String
            Dim sLine As String

            vDetails = Split(sFile, vbNewLine)

            For Each sLine In vDetails

                If Not String.IsNullOrEmpty(sLine) Then
                    Dim sSplit As String()
                    sSplit = Split(sLine, "=")
                    Dim arrSplit As String()
                    arrSplit = Split(sSplit(0), "*")
                    For Each lineIPlist In arrSplit
                        sReturn += "<tr><td><div class=""checkbox""><label>"
                        sReturn += "<input name=""iplist"" type=""checkbox"" value=""" & secommon.webdisplay(lineIPlist) & """/>"
                        sReturn += "<span></span></label></div></td>"
                        sReturn += "<td>" & secommon.webdisplay(lineIPlist) & "</td>" + "<td>" & secommon.webdisplay(sSplit(1)) & "</td></tr>"
                        mydebug.message("a", "REST: ListIP: IP address found in file: " & lineIPlist, "")
                    Next
                End If

            Next


        End If

        'Add the content to the HTML page and return it
        sHTML = sHTML.Replace("$IPOPTIONS$", sReturn)

        ' The token is replaced in both branches, so the raw placeholder does not reach the page.
        If AppEnvironment.bRESTEnabled = True Then
            sReturn = "checked"
            sHTML = sHTML.Replace("$ALLOWREST$", sReturn)
        Else
            sReturn = ""
            sHTML = sHTML.Replace("$ALLOWREST$", sReturn)
        End If

        Return sHTML
ErrorHandler:
        If Err.Number Then
            ' The error text is also kept in the shared sMessage before logging and resuming.
            sMessage = Err.Description
            mydebug.message("a", "REST: ListIP.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number), "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Adds the addresses from the query's IPAddress parameter to REST_LIST, then redisplays the
    ''' configuration page through goCONFIG. Several addresses can be sent joined by '*', and each
    ''' new one is stored on its own line with a key.
    ''' </summary>
    Private Sub goAddIP()

        On Error GoTo ErrorHandler
        mydebug.message("a", "REST: goAddIP() called", "")

        Dim sTempfile As String
        Dim sFile As String
        sTempfile = ""
        sFile = ""

        If InStr(sQueryString, "IPAddress=") Then
            Dim iSubstring As Integer = sQueryString.IndexOf("IPAddress=") + 10
            Dim sValue As String = sQueryString.Substring(iSubstring, sQueryString.Length - iSubstring - 1)
            sValue = sValue.Substring(0, sValue.IndexOf("&"))

            mydebug.message("a", "REST: goAddIP: IP entered by user: " & sValue, "")

            sFile = getfile(AppEnvironment.sDirData & "\CONTROL\REST_LIST")
            mydebug.message("a", "REST: goAddIP: Opening file buffer to: " & AppEnvironment.sDirData & "\CONTROL\REST_LIST", "")
            sFile = _aesCipher.DecryptStrStr(sFile, AppEnvironment.sKey, True)

            Dim strArray As String() = Split(sFile, vbNewLine)
            Dim listTemp As ArrayList = New ArrayList(strArray)

            Dim strArrayValue As String() = Split(sValue, "*")

            Dim ExistingKeyValue As String = ""
            Dim ExistsFlag As Boolean = False

            For Each item As Object In listTemp
                For Each lineItem As String In strArrayValue
                    If item.Contains(lineItem) Then
                        ExistsFlag = True
                        ExistingKeyValue = item.Substring(item.IndexOf("=") + 1, 20)
                        Exit For
                    End If
                Next

                If ExistsFlag Then
                    Exit For
                End If
            Next

            Dim newList As ArrayList = New ArrayList
            For Each item As Object In listTemp
                If Not String.IsNullOrEmpty(item) Then
                    newList.Add(item.Substring(0, item.IndexOf("=")))
                End If
            Next

            Dim sLine As String = ""
            Dim sPin As String

            ' When no existing key was found, this single new key is shared by every address added
            ' in this call.
            sPin = oCrypt.RandomPin(20, 5, 5)


            'append to new list   
            Dim AppendFlag As Boolean = False

            For Each lineItem As String In strArrayValue
                For Each lineNew As Object In newList
                    ' An entered address is not added when it equals an address in the address
                    ' part of any stored line.
                    If Array.IndexOf(Split(lineNew, "*"), lineItem) >= 0 Then
                        AppendFlag = True
                    End If

                Next
                ' An address not already stored is appended as address=key, using the key of the
                ' matched line if there was one, otherwise sPin.
                If Not AppendFlag Then
                    If ExistsFlag Then
                        lineItem = lineItem + "=" + ExistingKeyValue
                    Else
                        lineItem = lineItem + "=" + sPin
                    End If
                    mydebug.message("a", "REST: goAddIP: IP with auth key to add to file: " & sValue, "")
                    listTemp.Add(lineItem)
                End If
                ' Reset for each address, so one address already present does not stop the others
                ' from being added.
                AppendFlag = False
            Next


            ' Empty lines, including the one left by the final newline, are dropped before the
            ' list is re-encrypted and the whole file is overwritten.
            For Each Item As Object In listTemp
                If Not String.IsNullOrEmpty(Item) Then
                    sLine += Item & vbNewLine
                End If
            Next


            sTempfile = _aesCipher.EncryptStrStr(sLine, AppEnvironment.sKey, True)
            WriteOver(AppEnvironment.sDirData & "\CONTROL\REST_LIST", sTempfile)
        End If
ShowConfig:
        goCONFIG(False)
        Exit Sub
ErrorHandler:
        If Err.Number Then
            sMessage = Err.Description
            mydebug.message("a", "REST: goAddIP.---------- WARNING ERROR " & Err.Description & "Error Number " & CStr(Err.Number), "")
            ' Error 53, Visual Basic's file-not-found error, skips the remaining steps and goes
            ' straight to goCONFIG; any other error resumes at the next statement.
            If Err.Number <> 53 Then Resume Next
            GoTo ShowConfig
        End If

    End Sub

End Module
