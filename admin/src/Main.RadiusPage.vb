Imports Microsoft.Win32

Partial Module Main


    ''' <summary>
    ''' Renders the RADIUS settings page for one NAS, named by IP address. It first checks admin
    ''' rights, then reads and decrypts that NAS's file from the data folder. It parses the file
    ''' into a RadiusSettings object and builds the attribute table rows, then fills the radius.html
    ''' placeholders in the module-level sHTML. It adds registry state and service warnings, wraps
    ''' the result in the bottom template and sends it. IsPathInsideFolder keeps the file read
    ''' inside the NAS folder, and sHTML is shared module state that each step rewrites in turn.
    ''' </summary>
    Dim sHTML As String

#Region "RADIUS"

    Private Sub goRADIUSGET(ByVal sIPAddress As String, ByVal sReturnMessage As String, Optional ByVal bShowAdvanced As Boolean = False, Optional ByVal bNothingSelected As Boolean = False, Optional rs As RadiusSettings = Nothing)
        On Error GoTo errorhandler
        mydebug.message("a", "goRADIUSGET.Called", "")

        ' Either admin flag is enough to see the page; any other user gets an error and nothing
        ' else is rendered.
        If bFullAdmin = True Or bConfigAdmin = True Then
            mydebug.message("a", "goRADIUSGET.radius menu is allowed", "")
        Else
            mydebug.message("a", "goRADIUSGET.radius menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        ' A non-blank showadvanced query value forces the advanced section open, whatever the
        ' caller passed.
        If IsNullOrBlank(nvQuery, "showadvanced") = False Then
            bShowAdvanced = True
        End If
        mydebug.message("a", "goRADIUSGET.ipaddress=" & sIPAddress, "")

        Dim sDataFromFile As String = ""
        Dim sNasFolder As String = AppEnvironment.sDirData & "\RADIUS\NAS\"
        Dim sNasFile As String
        If AppEnvironment.bSAASEnabled Then
            sNasFile = sNasFolder & sIPAddress & "_" & sHelpdeskAdmin_DomainNumber
        Else
            sNasFile = sNasFolder & sIPAddress
        End If
        ' If the IP resolves to a path outside the NAS folder, for example through "..\" parts,
        ' the file is not read and sDataFromFile stays empty.
        If IsPathInsideFolder(sNasFolder, sNasFile) Then
            sDataFromFile = getfile(sNasFile)
        Else
            mydebug.message("a", "goRADIUSGET.NAS file path is outside the NAS folder", "")
        End If
        Dim sSecretLine As String = oCrypt.Decrypt(sDataFromFile, AppEnvironment.sKey)

        Dim sSplitData() As String
        sSplitData = Split(sSecretLine, vbCrLf)

        If rs Is Nothing Then
            rs = New RadiusSettings
        End If
        If rs.sSecret = "" Then
            mydebug.message("a", "goRADIUSGET.Line(0) read", "")
            rs.sSecret = sSplitData(0)
        End If
        mydebug.message("a", "goRADIUSGET.Secret length=" & Len(rs.sSecret), "")


        ' Unlike the secret, the no-pin line is always taken from the file, even when rs was
        ' supplied.
        rs.sNoPin = sSplitData(1)
        mydebug.message("a", "goRADIUSGET.sNoPin=" & rs.sNoPin, "")


        ' When the caller marks rs as already loaded, parsing is skipped so the caller's values
        ' survive the re-render.
        If rs.bAlreadyLoaded = False Then
            rs.sAttLines = ""
            Dim j As Integer
            For j = 2 To UBound(sSplitData) - 1
                mydebug.message("a", "goRADIUSGET.Line(" & j & ")=" & sSplitData(j), "")
                ' A line without "=" is kept whole as an attribute line, the same as an
                ' "ATTRIBUTE=" entry.
                If InStr(sSplitData(j), "=") = 0 Then
                    rs.sAttLines = rs.sAttLines & sSplitData(j) & vbCrLf
                Else
                    ' The text splits at the first "=" only, so "DOMAIN=corp=x" gives type
                    ' "DOMAIN" and data "corp=x".
                    Dim sType As String = Left(sSplitData(j), InStr(sSplitData(j), "=") - 1)
                    Dim sData As String = Mid(sSplitData(j), InStr(sSplitData(j), "=") + 1)
                    Select Case sType
                        Case "DOMAIN"
                            rs.sDomain = sData
                        Case "THISDOMAINONLY"
                            ' Boolean fields take the text through implicit conversion: "True" and
                            ' "False" work, while other text raises an error that the handler logs
                            ' before resuming.
                            rs.bOnlyAllowThisDomain = sData
                        Case "THESEDOMAINSONLY"
                            rs.sAllowedDomains = sData
                        Case "ATTRIBUTE"
                            rs.sAttLines = rs.sAttLines & sData & vbCrLf
                        Case "SSO"
                            rs.sPassback = sData
                        Case "CUSTOMMESSAGE"
                            rs.sCustommessage = sData
                        Case "PASSBACKATTRIBUTE"
                            rs.sPassbackAttribute = sData
                        Case "GROUPASDN"
                            rs.bGroupAsDN = sData
                        Case "GROUPTOAUTHENTICATE"
                            rs.sGroupToAuthenticate = sData
                        Case "USE2STEPAUTH"
                            rs.bUse2StepAuth = sData
                        Case "TRUSTEDNETWORK"
                            rs.sTrustedNetwork = sData
                        Case "BLOCKEDNETWORK"
                            rs.sBlockedNetwork = sData
                        Case "GROUPTOAUTHENTICATENESTED"
                            rs.bGroupToAuthenticateNested = sData
                        Case "GROUPTOTRUST"
                            rs.sGroupToTrust = sData
                        Case "TRUSTGROUPNESTED"
                            rs.bTrustGroupNest = sData
                        Case "NASNAME"
                            rs.sNASName = sData
                        Case "PASSBACKPREFIX"
                            rs.sPassbackPrefix = sData
                        Case "PASSBACKSEP"
                            rs.sPassbackSep = sData
                        Case "PASSBACKFILTER"
                            rs.sPassbackFilter = sData
                    End Select
                    If Left(sSplitData(j), InStr(sSplitData(j), "=") - 1) = "NASNAME" Then
                        rs.sNASName = Mid(sSplitData(j), InStr(sSplitData(j), "=") + 1)
                    End If
                End If
            Next j
        End If

        mydebug.message("a", "goRADIUSGET.Domain=" & rs.sDomain, "")
        mydebug.message("a", "goRADIUSGET.Only Allow This Domain=" & rs.bOnlyAllowThisDomain, "")

        mydebug.message("a", "goRADIUSGET.Attributes=" & rs.sAttLines, "")
        mydebug.message("a", "goRADIUSGET.Passback=" & rs.sPassback, "")
        mydebug.message("a", "goRADIUSGET.Custom Message=" & rs.sCustommessage, "")
        mydebug.message("a", "goRADIUSGET.PassbackAttribute=" & rs.sPassbackAttribute, "")

        mydebug.message("a", "goRADIUSGET.GroupAsDN=" & rs.bGroupAsDN, "")
        mydebug.message("a", "goRADIUSGET.GroupToAuthenticate=" & rs.sGroupToAuthenticate, "")
        mydebug.message("a", "goRADIUSGET.Use2Step=" & rs.bUse2StepAuth, "")
        mydebug.message("a", "goRADIUSGET.TrustedNetwork=" & rs.sTrustedNetwork, "")
        mydebug.message("a", "goRADIUSGET.BlockedNetwork=" & rs.sBlockedNetwork, "")
        mydebug.message("a", "goRADIUSGET.GroupToAuthenticateNested=" & rs.bGroupToAuthenticateNested, "")
        mydebug.message("a", "goRADIUSGET.GroupToTrust=" & rs.sGroupToTrust, "")
        mydebug.message("a", "goRADIUSGET.TrustGroupNested=" & rs.bTrustGroupNest, "")
        mydebug.message("a", "goRADIUSGET.sNASName=" & rs.sNASName, "")
        mydebug.message("a", "goRADIUSGET.sPassbackPrefix=" & rs.sPassbackPrefix, "")
        mydebug.message("a", "goRADIUSGET.sPassbackSep=" & rs.sPassbackSep, "")
        mydebug.message("a", "goRADIUSGET.sPassbackFilter=" & rs.sPassbackFilter, "")


        ' Only a no-pin line starting with "NOPIN" sets the flag; otherwise bNoPin keeps whatever
        ' value rs already had.
        If Left(rs.sNoPin, 5) = "NOPIN" Then
            rs.bNoPin = True
        End If


        Dim sLine As String = Mid(rs.sNoPin, InStr(rs.sNoPin, vbCrLf) + 2)

        Dim aryAttributes() As String

        aryAttributes = Split(rs.sAttLines, vbCrLf)

        Dim sAllAttributes As String = ""
        ' Each attribute line is comma-separated with at least four parts, and part 2 is a type
        ' code from 1 to 6.
        For Each sLine In aryAttributes
            If sLine <> "" Then
                mydebug.message("a", "goRADIUSGET.Attribute found as following:" & sLine, "")

                Dim lineParts() As String
                ' A line with fewer than four parts raises an index error here, which the error
                ' handler logs before resuming at the next statement.
                lineParts = Split(sLine, ",")
                Dim sAttributeType As String = ""
                ' The string part is compared with integer cases by implicit conversion, so "2"
                ' gives "String"; an unknown code leaves the type column blank.
                Select Case lineParts(2)
                    Case 1
                        sAttributeType = "Number"
                    Case 2
                        sAttributeType = "String"
                    Case 3
                        sAttributeType = "IPAddress"
                    Case 4
                        sAttributeType = "LDAP String"
                    Case 5
                        sAttributeType = "LDAP IPAddress"
                    Case 6
                        sAttributeType = "LDAP Number"
                End Select

                ' The checkbox value joins parts 0 and 1 with "/", for example "9/1". Every cell
                ' taken from the file is HTML-encoded, while the type label is fixed text.
                sAllAttributes = sAllAttributes & "<tr><td><div class=""checkbox""><label><input type=""checkbox"" name=""selected-nas"" value=""" & System.Net.WebUtility.HtmlEncode(lineParts(0) & "/" & lineParts(1)) & """/><span></span></label></div></td><td height=24>" & System.Net.WebUtility.HtmlEncode(lineParts(0)) & "</TD><TD height=24>" & System.Net.WebUtility.HtmlEncode(lineParts(1)) & "</TD><TD height=24>" & sAttributeType & "</TD><TD height=24>" & System.Net.WebUtility.HtmlEncode(lineParts(3)) & "</TD></TR>"
            End If
        Next

        ' The page template is loaded before any placeholder is filled, so every later replace
        ' works on this template.
        sHTML = secommon.GetMultiDomainTemplate(sTemplate, "radius\radius.html", sAdministrator)
        sHTML = userdefaults(sHTML)

        mydebug.message("a", "goRADIUSGET.bNothingSelected=" & bNothingSelected, "")
        ' When nothing is selected, the IP is cleared so the NAS list and the $IPADDRESS$ field
        ' show no selection.
        If bNothingSelected = True Then
            sIPAddress = ""
        End If

        sHTML = naslist(sHTML, sIPAddress)

        sHTML = secommon.SafeHTMLReplace(sHTML, "$IPADDRESS$", sIPAddress)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$NASNAME$", rs.sNASName)
        Dim i As Integer
        Dim sTmp As String = ""

        ' The page shows only a mask with one asterisk per character, for example an 8-character
        ' secret shows as "********".
        If rs.sSecret <> "" Then
            For i = 1 To rs.sSecret.Length
                sTmp = sTmp & "*"
            Next i
        End If
        sHTML = secommon.SafeHTMLReplace(sHTML, "$SECRET$", sTmp)

        If rs.bNoPin Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$NOPIN$", "checked")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$NOPIN$", "")
        End If

        If rs.bUse2StepAuth Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$USE2STEPAUTH$", "checked")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$USE2STEPAUTH$", "")
        End If

        sHTML = domainsetup(sHTML, rs.sDomain, True, False)

        sHTML = secommon.SafeHTMLReplace(sHTML, "$CUSTOMMESSAGE$", rs.sCustommessage)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACKATTRIBUTE$", rs.sPassbackAttribute)

        If rs.bGroupAsDN Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUPASDN$", "checked")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUPASDN$", "")
        End If

        ' These rules run in order and the last match wins. An empty list defaults to the primary
        ' and multi domains. Only-this-domain then narrows it to rs.sDomain, select-all widens it
        ' again, and unselect-all empties it.
        If rs.sAllowedDomains = "" Then
            rs.sAllowedDomains = AppEnvironment.sLdapPrimaryDomain & "," & AppEnvironment.sLdapMultiDomain & ","
        End If

        If rs.bOnlyAllowThisDomain = True Then
            rs.sAllowedDomains = rs.sDomain & ","
        End If

        If bSelectAllDomains = True Then
            rs.sAllowedDomains = AppEnvironment.sLdapPrimaryDomain & "," & AppEnvironment.sLdapMultiDomain & ","
        End If

        If bUnSelectAllDomains = True Then
            rs.sAllowedDomains = ""
        End If

        sHTML = domainsetup2(sHTML, AppEnvironment.sLdapPrimaryDomain, rs.sAllowedDomains, False)

        sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUP$", rs.sGroupToAuthenticate)

        If rs.bGroupToAuthenticateNested Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUPAUTHNEST$", "checked")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUPAUTHNEST$", "")
        End If

        sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUP2$", rs.sGroupToTrust)

        If rs.bTrustGroupNest Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$TRUSTGROUPNEST$", "checked")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$TRUSTGROUPNEST$", "")
        End If


        ' The passback setting picks one of four radio buttons: "True" selects 1, any value
        ' starting with "Group" selects 2, "UserDN" selects 3, and anything else, including empty,
        ' selects 0.
        If rs.sPassback = "True" Then

            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK0$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK1$", "checked")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK2$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK3$", "")

        ElseIf Left(rs.sPassback, 5) = "Group" Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK0$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK1$", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK2$", "checked")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK3$", "")
            ' Group nesting is checked for every Group value except exactly "GroupNoNest".
            If rs.sPassback = "GroupNoNest" Then
                sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUPNEST$", "")
            Else
                sHTML = secommon.SafeHTMLReplace(sHTML, "$GROUPNEST$", "checked")
            End If
        Else
            If rs.sPassback = "UserDN" Then
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK0$", "")
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK1$", "")
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK2$", "")
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK3$", "checked")
            Else
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK0$", "checked")
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK1$", "")
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK2$", "")
                sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACK3$", "")
            End If


        End If

        sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACKPREFIX$", rs.sPassbackPrefix)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACKSEP$", rs.sPassbackSep)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$PASSBACKFILTER$", rs.sPassbackFilter)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$TRUSTEDNETWORK$", rs.sTrustedNetwork)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$BLOCKEDNETWORK$", rs.sBlockedNetwork)

        '-->ATTRIBUTES
        sHTML = Replace(sHTML, "$ATTRIBUTES$", sAllAttributes)


        If bShowAdvanced = True Then
            sHTML = secommon.SafeHTMLReplace(sHTML, "$SHOWADVANCED$", "true")
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$SHOWADVANCED$", "false")
        End If


        ''//********************checkbox to enable the radius************************************************'
        Dim bEnabled As Boolean = False
        Dim sPort As String = ""
        Dim Key As RegistryKey
        mydebug.message("a", "goRADIUSGET.Updating Registry HKLM\Software\LorviLin\Radius Server", "")
        ' The key is opened writable and created if it is missing. If both steps fail, the port
        ' stays empty and RADIUS shows as disabled.
        Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Radius Server", True)
        If Key Is Nothing Then
            Key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\\LorviLin\\Radius Server")
        End If
        If Key Is Nothing = False Then
            mydebug.message("a", "goRADIUSGET.Reading radius port", "")
            sPort = Key.GetValue("port", "")
            If String.IsNullOrWhiteSpace(sPort) Then
                ' With no stored port, the page shows 1812, the standard RADIUS authentication
                ' port.
                sPort = "1812"
            End If
            mydebug.message("a", "goRADIUSGET.Reading radius enabled", "")
            ' The stored value converts to Boolean, so 0 or a missing value gives False and any
            ' other number gives True.
            bEnabled = Key.GetValue("enabled", 0)
            Key.Close()
        Else
            mydebug.message("a", "goRADIUSGET.Command2.Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Radius Server", "")
        End If

        Dim bRADIUSEnabled As Boolean = bEnabled
        Dim sCheckTag As String

        If bRADIUSEnabled = True Then
            sCheckTag = "checked"
        Else
            sCheckTag = ""
        End If

        sHTML = secommon.SafeHTMLReplace(sHTML, "$ALLOWRADIUS$", sCheckTag)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$RADIUSPORT$", sPort)

        Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\Lsa\\FipsAlgorithmPolicy", False)
        If Key Is Nothing = False Then
            ' A nonzero FIPS policy value adds an error to sMessage; this check is read-only, so
            ' the key opens without write access.
            Dim bFipsEnabled As Boolean = Key.GetValue("Enabled", 0)
            If bFipsEnabled = True Then
                sMessage &= "<br />" & "Error: Registry key HKEY_LOCAL_MACHINE" & vbCrLf & "SYSTEM\CurrentControlSet\Control\Lsa\FipsAlgorithmPolicy\Enabled is set to 1. Radius service will not work until it is set to 0."
            End If
            Key.Close()
        End If

        mydebug.message("a", "goRADIUSGET.Checking for Microsoft NPS...", "")
        ' The warning is appended to the same sMessage as the FIPS error, so both can show
        ' together.
        If CheckForNPS() = True Then
            sMessage &= "<br />" & "Warning: Network Policy Server (Microsoft's Radius server) is running. Ensure it and LorviLin Radius are using different ports, or disable the NPS service."""
        End If

        ' then replace with the new error
        If sReturnMessage <> "" Then

            ' A non-empty return message replaces the whole accumulated sMessage, so the FIPS and
            ' NPS notes above are dropped.
            sMessage = sReturnMessage

        End If
        ' Messages with the ATTERROR prefix go to the attribute error slot with the prefix
        ' removed, for example "ATTERRORBad value" becomes "Bad value"; otherwise the slot is
        ' emptied.
        If sMessage.StartsWith("ATTERROR") Then
            sMessage = secommon.SafeHTMLReplace(sMessage, "ATTERROR", "")
            sHTML = secommon.SafeHTMLReplace(sHTML, "$ATTRIBUTEERROR$", sMessage)
        Else
            sHTML = secommon.SafeHTMLReplace(sHTML, "$ATTRIBUTEERROR$", "")
        End If

        Dim sBtmTemplate As String = GetTemplate("radius", True)
        ' Wrapping must come last because it embeds the finished page into $CONTENT$;
        ' $HELPSECTION$ is replaced afterwards so the placeholder is filled whether it sits in the
        ' page or in the wrapper.
        sHTML = sBtmTemplate.Replace("$CONTENT$", sHTML)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$HELPSECTION$", "radius")

        send_data(sHTML, "")
        Exit Sub

' Any runtime error in the method lands here, is logged, and execution resumes at the statement
' after the one that failed, so the page is usually still sent with whatever was filled.
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "goRADIUSGET.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Both paths are made absolute with GetFullPath, so ".." parts are resolved before comparing.
    ''' The folder always ends in exactly one separator, so "…\NAS" does not accept "…\NAS2\x". The
    ''' prefix test ignores case, and any exception, such as invalid path characters, returns False.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
        Try
            Dim sFullFolder As String = IO.Path.GetFullPath(sFolder).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim sFullPath As String = IO.Path.GetFullPath(sPath)
            Return sFullPath.StartsWith(sFullFolder, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function


#End Region

End Module
