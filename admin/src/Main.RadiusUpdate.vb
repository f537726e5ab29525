Imports System.Collections.Specialized
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports adminAPI
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.Math
Partial Module Main

	''' <summary>
	''' Handles a RADIUS client form post. Attribute add/delete buttons go to their own handlers.
	''' Otherwise it reads the posted fields into a RadiusSettings object, applies new-client
	''' defaults, and validates the values. On success it writes the encrypted NAS file named after
	''' the client address and redirects to the radiusget view. On a validation error it re-renders
	''' the form with the entered settings.
	''' </summary>
	Private Sub goRADUPDATE()
		On Error GoTo Err_Handler

		mydebug.message("a", "goRADUPDATE.nvQuery is:" & nvQuery.ToString, "")

		' bRadNew is only ever set to True here, never reset, so any earlier True value in the
		' module is kept.
		If Not IsNullOrBlank(nvQuery, "btnSource") Then
			If (nvQuery("btnSource").ToLower = "radnew") Then bRadNew = True
		End If

		mydebug.message("a", "goRADUPDATE.Called", "")
		' Only full or configuration admins may change RADIUS clients; everyone else gets an error
		' page and nothing is read or written.
		If bFullAdmin Or bConfigAdmin Then
			mydebug.message("a", "goRADUPDATE.radius menu is allowed", "")
		Else
			mydebug.message("a", "goRADUPDATE.radius menu is blocked sending error", "")
			Senderror("You do not have access to this menu", False)
			Exit Sub
		End If
		Dim sRadiusIP As String = ""
		Dim sNewIP As String = ""
		Dim iType As Int16
		Dim iAttNumber As Integer
		Dim sVendorID As String = ""
		Dim sValue As String = ""
		Dim bGroupNest As Boolean = False
		Dim bGroupAuthNest As Boolean = False
		Dim sNotice As String = ""
		Dim bTrustGroupNest As Boolean = False
		Dim bShowAdvanced As Boolean
		Dim sPassbackSep As String = ""
		Dim sPassbackFilter As String = ""
		Dim oSettings As New RadiusSettings

		With nvQuery
			If Not (IsNullOrBlank(nvQuery, "ipaddress")) Then sRadiusIP = seURLDecode(.Item("ipaddress"))
			' The add and delete attribute buttons are dispatched before the other fields are
			' parsed, so those handlers get only the client address.
			If Not (IsNullOrBlank(nvQuery, "btnSource")) Then	' A button was pressed to do something other than update the values
				If (nvQuery("btnSource").ToLower = "addattribute") Then
					goRADIUSADDATTRIBUTE(sRadiusIP, False)
					Exit Sub
				Else
					If (nvQuery("btnSource").ToLower = "deleteattributes") Then
						goRADIUSDELATTRIBUTES(sRadiusIP)
						Exit Sub
					End If
				End If
			End If
			If Not (IsNullOrBlank(nvQuery, "allow")) Then oSettings.sAllowedDomains += seURLDecode(nvQuery("allow") & ",")
			If Not (IsNullOrBlank(nvQuery, "newipaddress")) Then sNewIP = seURLDecode(.Item("newipaddress"))
			If Not (IsNullOrBlank(nvQuery, "secret")) Then oSettings.sSecret = seURLDecode(.Item("secret"))
			If Not (IsNullOrBlank(nvQuery, "custommessage")) Then oSettings.sCustommessage = seURLDecode(.Item("custommessage"))
			If Not (IsNullOrBlank(nvQuery, "passbackattribute")) Then oSettings.sPassbackAttribute = seURLDecode(.Item("passbackattribute"))
			If Not (IsNullOrBlank(nvQuery, "attnumber")) Then
				mydebug.message("a", "goRADUPDATE.posted attnumber=" & .Item("attnumber"), "")
				iAttNumber = CInt(.Item("attnumber"))
			End If
			If Not (IsNullOrBlank(nvQuery, "vendorID")) Then sVendorID = .Item("vendorID")
			If Not (IsNullOrBlank(nvQuery, "Type")) Then iType = CShort(.Item("Type"))
			If Not (IsNullOrBlank(nvQuery, "value")) Then sValue = seURLDecode(.Item("value"))

			If Not (IsNullOrBlank(nvQuery, "nopin")) Then oSettings.bNoPin = True
			If Not (IsNullOrBlank(nvQuery, "use2stepauth")) Then oSettings.bUse2StepAuth = True
			If Not (IsNullOrBlank(nvQuery, "Domain")) Then oSettings.sDomain = seURLDecode(.Item("Domain"))
			If Not (IsNullOrBlank(nvQuery, "OnlyAllowThisDomain")) Then oSettings.bOnlyAllowThisDomain = True
			If Not (IsNullOrBlank(nvQuery, "Passback")) Then oSettings.sPassback = .Item("Passback")
			' groupasdn is only tested for presence, so an empty posted value still turns it on.
			If nvQuery("groupasdn") IsNot Nothing Then oSettings.bGroupAsDN = True
			If Not (IsNullOrBlank(nvQuery, "groupnest")) Then bGroupNest = True
			If Not (IsNullOrBlank(nvQuery, "grouptoauthenticate")) Then oSettings.sGroupToAuthenticate = seURLDecode(.Item("grouptoauthenticate"))
			If Not (IsNullOrBlank(nvQuery, "grouptotrust")) Then oSettings.sGroupToTrust = seURLDecode(.Item("grouptotrust"))
			If Not (IsNullOrBlank(nvQuery, "groupauthnest")) Then oSettings.bGroupToAuthenticateNested = True
			If Not (IsNullOrBlank(nvQuery, "trustgroupnest")) Then oSettings.bTrustGroupNest = True
			If Not (IsNullOrBlank(nvQuery, "trustednetwork")) Then oSettings.sTrustedNetwork = seURLDecode(.Item("trustednetwork"))
			If Not (IsNullOrBlank(nvQuery, "blockednetwork")) Then oSettings.sBlockedNetwork = seURLDecode(.Item("blockednetwork"))
			If nvQuery("SHOWADVANCED") IsNot Nothing Then bShowAdvanced = CBool(.Item("SHOWADVANCED"))
			If Not (IsNullOrBlank(nvQuery, "nasname")) Then oSettings.sNASName = seURLDecode(.Item("nasname"))
			If Not (IsNullOrBlank(nvQuery, "passbackprefix")) Then oSettings.sPassbackPrefix = seURLDecode(.Item("passbackprefix"))
			If Not (IsNullOrBlank(nvQuery, "passbacksep")) Then oSettings.sPassbackSep = seURLDecode(.Item("passbacksep"))
			If Not (IsNullOrBlank(nvQuery, "passbackfilter")) Then oSettings.sPassbackFilter = seURLDecode(.Item("passbackfilter"))
		End With
		mydebug.message("a", "goRADUPDATE.ipaddress=" & sRadiusIP, "")
		mydebug.message("a", "goRADUPDATE.newipaddress=" & sNewIP, "")
		' The shared secret is never logged; only whether one was posted.
		mydebug.message("a", "goRADUPDATE.Shared Secret=" & If(oSettings.sSecret = "", "", "(set)"), "")
		mydebug.message("a", "goRADUPDATE.Attribute Number=" & iAttNumber, "")
		mydebug.message("a", "goRADUPDATE.vendorID=" & sVendorID, "")
		mydebug.message("a", "goRADUPDATE.Type=" & iType, "")
		mydebug.message("a", "goRADUPDATE.Value=" & sValue, "")

		mydebug.message("a", "goRADUPDATE.No Pin=" & oSettings.bNoPin, "")
		mydebug.message("a", "goRADUPDATE.Use 2 Step Auth (Real Time)=" & oSettings.bUse2StepAuth, "")
		mydebug.message("a", "goRADUPDATE.Default Domain=" & oSettings.sDomain, "")
		mydebug.message("a", "goRADUPDATE.OnlyAllowThisDomain=" & oSettings.bOnlyAllowThisDomain, "")
		mydebug.message("a", "goRADUPDATE.Passback=" & oSettings.sPassback, "")
		mydebug.message("a", "goRADUPDATE.Custom Message=" & oSettings.sCustommessage, "")
		mydebug.message("a", "goRADUPDATE.Passback attribute=" & oSettings.sPassbackAttribute, "")
		mydebug.message("a", "goRADUPDATE.Group As DN=" & oSettings.bGroupAsDN, "")
		mydebug.message("a", "goRADUPDATE.Group Nest=" & bGroupNest, "")
		mydebug.message("a", "goRADUPDATE.sGroupToAuthenticate=" & oSettings.sGroupToAuthenticate, "")
		mydebug.message("a", "goRADUPDATE.bGroupToAuthenticateNested=" & oSettings.bGroupToAuthenticateNested, "")
		mydebug.message("a", "goRADUPDATE.sGroupToTrust=" & oSettings.sGroupToTrust, "")
		mydebug.message("a", "goRADUPDATE.bTrustGroupNest=" & oSettings.bTrustGroupNest, "")
		mydebug.message("a", "goRADUPDATE.sAllowedDomains=" & oSettings.sAllowedDomains, "")
		mydebug.message("a", "goRADUPDATE.sTrustedNetwork=" & oSettings.sTrustedNetwork, "")
		mydebug.message("a", "goRADUPDATE.sBlockedNetwork=" & oSettings.sBlockedNetwork, "")
		mydebug.message("a", "goRADUPDATE.bShowAdvanced=" & bShowAdvanced, "")
		mydebug.message("a", "goRADUPDATE.sNASName=" & oSettings.sNASName, "")
		mydebug.message("a", "goRADUPDATE.sPassbackPrefix=" & oSettings.sPassbackPrefix, "")
		mydebug.message("a", "goRADUPDATE.sPassbackSep=" & oSettings.sPassbackSep, "")
		mydebug.message("a", "goRADUPDATE.sPassbackFilter=" & oSettings.sPassbackFilter, "")

		' A new client needs a target address that is either the literal "default" or a valid IPv4
		' address; otherwise the form is shown again with an error and nothing is saved.
		If bRadNew = True Then
			If sNewIP = "" Then
				goRADIUSGET(sRadiusIP, "Error: You must enter an IP address", False, False, Nothing)
				Exit Sub
			End If

			If sNewIP.ToLower <> "default" AndAlso secommon.CheckValidIPAddress(sNewIP) = False Then
				goRADIUSGET(sRadiusIP, "Error: This does not appear to be a valid IPv4 address", False, False, Nothing)
				Exit Sub
			End If

			' In copy mode the posted values are kept. Otherwise every setting is reset to
			' new-client defaults, and sRadiusIP becomes the new address so the file is written
			' under that name.
			If bRadUpdateCopy = True Then
				'copy check
			Else
				' Displaying as New
				oSettings.sSecret = ""
				oSettings.bUse2StepAuth = True
				oSettings.bNoPin = False
				oSettings.sDomain = AppEnvironment.sLdapPrimaryDomain
				oSettings.bOnlyAllowThisDomain = False
				bSelectAllDomains = True

				sNotice = ""
				iAttNumber = 0
				oSettings.sPassback = ""
				bGroupNest = False
				oSettings.bGroupToAuthenticateNested = False
				oSettings.bTrustGroupNest = False

				oSettings.sGroupToAuthenticate = ""
				oSettings.sGroupToTrust = ""
				oSettings.sBlockedNetwork = ""
				oSettings.sTrustedNetwork = ""
				bShowAdvanced = False
				oSettings.sCustommessage = ""
				oSettings.sNASName = ""
				sRadiusIP = sNewIP
				oSettings.sPassbackPrefix = ""
				oSettings.sPassbackSep = ""
				oSettings.sPassbackFilter = ""
			End If

		End If

		' Passback "Group" is kept only when nesting was requested, which also raises a
		' performance warning; without nesting it is stored as "GroupNoNest".
		If oSettings.sPassback = "Group" Then
			If bGroupNest Then
				sNotice = "Warning, Nested Groups May Significantly Reduce Performance"
				sMessage = sNotice
			Else
				oSettings.sPassback = "GroupNoNest"
			End If
		End If

		' sNotice and sMessage carry non-error warnings; they do not stop the save, because only
		' messages starting with "err" block it.
		If oSettings.bTrustGroupNest Then
			sNotice = "Warning, Nested Groups May Significantly Reduce Performance"
			sMessage = sNotice
		End If
		If oSettings.bGroupToAuthenticateNested Then
			sNotice = "Warning, Nested Groups May Significantly Reduce Performance"
			sMessage = sNotice
		End If
		' A secret is entered if the box is blank or the characters not * (the default non-updated state)
		If oSettings.sSecret <> "" Then
			sPWStars = ""
			For z = 1 To oSettings.sSecret.Length()
				sPWStars = sPWStars & "*"
			Next
			If oSettings.sSecret = sPWStars Then oSettings.sSecret = ""
		End If

		' These comparisons are case-sensitive, unlike the lower-cased btnSource checks above. The
		' group-search buttons leave before anything is saved.
		If Not (IsNullOrBlank(nvQuery, "btnSource")) Then
			Select Case nvQuery("btnSource")
				Case "ChangeAllowGroup"
					goGROUPSEARCH("")
					Exit Sub
				Case "ChangeTrustGroup"
					mydebug.message("a", "goRADUPDATE.ChangeTrustGroup button pressed", "")
					goGROUPSEARCH("")
					Exit Sub
				Case "SelectAllDomains"
					bSelectAllDomains = True
				Case "UnSelectAllDomains"
					bUnSelectAllDomains = True
			End Select
		End If


		If oSettings.sCustommessage.Length > 20 Then
			sMessage = "Error: Override customer name too long"
		Else
			' New clients skip both domain checks; for existing clients at least one domain must
			' be allowed unless the unselect-all button was used.
			If oSettings.sAllowedDomains = "" And bUnSelectAllDomains = False And bRadNew = False Then
				sMessage = "Error: You must select at least one domain"
			Else
				' Commas on both sides stop partial matches. With allowed ",a.com,b.com," and
				' default "b.com", ",b.com," is found; default "com" is not. The value "Search" is
				' exempt from this check.
				If bUnSelectAllDomains = False And InStr("," & oSettings.sAllowedDomains, "," & oSettings.sDomain & ",") = 0 And oSettings.sDomain <> "Search" AndAlso bRadNew = False Then
					sMessage = "Error: The default domain must be allowed"
				Else
					' A vendor ID must contain a hyphen, e.g. "3076-26"; an empty vendor ID is
					' accepted.
					If sVendorID <> "" And InStr(sVendorID, "-") = 0 Then
						sMessage = "Error: VendorID incorrect should be formatted number-attribute; example 3076-26"
					Else
						mydebug.message("a", "goRADUPDATE.try to open NAS file", "")

						On Error Resume Next
						Dim sInfo As String = getfile(AppEnvironment.sDirData & "\RADIUS\NAS\" & sRadiusIP)
						Dim bNasMissing As Boolean = (Err.Number <> 0)
						Err.Clear()

						Dim sNewNas As String
						Dim sOtherAttributes As String

						' A missing file means a brand-new client with no carried-over attributes.
						' In copy mode the read is still attempted, so the settings of the client
						' being copied are used.
						If bNasMissing AndAlso bRadUpdateCopy = False Then	'file not found the first time create it new
							mydebug.message("a", "goRADUPDATE.Creating new NAS file", "")
							sOtherAttributes = ""
						Else
							' Just load the first two sections
							mydebug.message("a", "goRADUPDATE.Getting existing NAS file Attributes", "")
							Dim sDecrypt As String = oCrypt.Decrypt(sInfo, AppEnvironment.sKey)
							Dim sLines() As String = Split(sDecrypt, vbCrLf)
							If oSettings.sSecret = "" Then oSettings.sSecret = sLines(0)

							mydebug.message("a", "goRADUPDATE.Secret=" & If(oSettings.sSecret = "", "", "(set)"), "")

							Dim sNoPin As String = sLines(1)

							mydebug.message("a", "goRADUPDATE.sNoPin=" & sNoPin, "")
							' Carry forward other attributes
							sOtherAttributes = ""
							' Stored content always ends with vbCrLf, so Split leaves an empty
							' last element that this range skips. "S\r\nUSEPIN\r\nX\r\n" gives
							' indices 0 to 3, and the loop visits only index 2.
							For i = 2 To UBound(sLines) - 1
								mydebug.message("a", "goRADIUSGET.Line(" & i & ")=" & sLines(i), "")
								' A line without "=" is taken as a bare attribute spec and given
								' an "ATTRIBUTE=" prefix. Keyed lines are kept only when the key
								' is ATTRIBUTE, since every other key is rewritten from oSettings
								' below.
								If InStr(sLines(i), "=") = 0 Then
									sOtherAttributes = sOtherAttributes & "ATTRIBUTE=" & sLines(i) & vbCrLf
								Else
									If Left(sLines(i), InStr(sLines(i), "=") - 1) = "ATTRIBUTE" Then
										sOtherAttributes = sOtherAttributes & sLines(i) & vbCrLf
									End If
								End If
							Next
							mydebug.message("a", "goRADUPDATE.Existing Attributes=" & sOtherAttributes, "")
						End If
						' The file layout is: the secret, NOPIN or USEPIN, fixed KEY=value lines,
						' then ATTRIBUTE lines. Readers depend on the first two lines having no
						' key. Booleans are written as "True"/"False".
						sNewNas = oSettings.sSecret & vbCrLf
						If oSettings.bNoPin Then
							sNewNas = sNewNas & "NOPIN" & vbCrLf
						Else
							sNewNas = sNewNas & "USEPIN" & vbCrLf
						End If
						sNewNas = sNewNas & "DOMAIN=" & oSettings.sDomain & vbCrLf
						sNewNas = sNewNas & "THESEDOMAINSONLY=" & oSettings.sAllowedDomains & vbCrLf
						sNewNas = sNewNas & "SSO=" & oSettings.sPassback & vbCrLf
						sNewNas = sNewNas & "CUSTOMMESSAGE=" & oSettings.sCustommessage & vbCrLf
						sNewNas = sNewNas & "PASSBACKATTRIBUTE=" & oSettings.sPassbackAttribute & vbCrLf
						sNewNas = sNewNas & "GROUPASDN=" & oSettings.bGroupAsDN & vbCrLf
						sNewNas = sNewNas & "GROUPTOAUTHENTICATE=" & oSettings.sGroupToAuthenticate & vbCrLf
						sNewNas = sNewNas & "USE2STEPAUTH=" & oSettings.bUse2StepAuth & vbCrLf
						sNewNas = sNewNas & "TRUSTEDNETWORK=" & oSettings.sTrustedNetwork & vbCrLf
						sNewNas = sNewNas & "BLOCKEDNETWORK=" & oSettings.sBlockedNetwork & vbCrLf
						sNewNas = sNewNas & "GROUPTOAUTHENTICATENESTED=" & oSettings.bGroupToAuthenticateNested & vbCrLf
						sNewNas = sNewNas & "GROUPTOTRUST=" & oSettings.sGroupToTrust & vbCrLf
						sNewNas = sNewNas & "TRUSTGROUPNESTED=" & oSettings.bTrustGroupNest & vbCrLf
						sNewNas = sNewNas & "NASNAME=" & oSettings.sNASName & vbCrLf
						sNewNas = sNewNas & "PASSBACKPREFIX=" & oSettings.sPassbackPrefix & vbCrLf
						sNewNas = sNewNas & "PASSBACKSEP=" & oSettings.sPassbackSep & vbCrLf
						sNewNas = sNewNas & "PASSBACKFILTER=" & oSettings.sPassbackFilter & vbCrLf
						' An attribute number of 0 means nothing new. Otherwise a line such as
						' "ATTRIBUTE=26,3076-26,1,abc" is appended after the carried-over
						' attributes.
						If iAttNumber = 0 Then
							mydebug.message("a", "goRADUPDATE.No attribute to add", "")
							sNewNas = sNewNas & sOtherAttributes
						Else
							mydebug.message("a", "goRADUPDATE.Adding attribute & " & iAttNumber, "")
							' if an attribute number chosen then add it
							sNewNas = sNewNas & sOtherAttributes & "ATTRIBUTE=" & iAttNumber & "," & sVendorID & "," & iType & "," & sValue & vbCrLf
						End If
						Dim sENCFileString As String = oCrypt.Encrypt(sNewNas, AppEnvironment.sKey)

						' When copying, the settings are saved under the new address rather than
						' the source one.
						If bRadUpdateCopy = True Then sRadiusIP = sNewIP
						Dim hFile As Int32 = FreeFile()

						' sRadiusIP becomes a file name in the NAS directory, so path separators,
						' a colon and ".." are refused before any write.
						If sRadiusIP.IndexOfAny(New Char() {"\"c, "/"c, ":"c}) >= 0 OrElse sRadiusIP.Contains("..") Then
							sMessage = "Error: This does not appear to be a valid IPv4 address"
						ElseIf Err.Number <> 0 Then
							sMessage = "Error: Unable to prepare the RADIUS client settings"
						Else
							FileOpen(hFile, AppEnvironment.sDirData & "\RADIUS\NAS\" & sRadiusIP, OpenMode.Output)
							PrintLine(hFile, sENCFileString)
							FileClose(hFile)
							If Err.Number <> 0 Then sMessage = "Error: Unable to save the RADIUS client settings"
						End If

						' The default domain's number selects the configuration to read. An
						' unknown domain returns "" and falls back to configuration 1.
						Dim sNASNumber As String = domainnumber(oSettings.sDomain)
						If sNASNumber = "" Then sNASNumber = 1

						mydebug.message("a", "goRADUPDATE.Default Domain Number=" & sNASNumber, "")
						envm.getconfig(sNASNumber)

						If envm.bOneSwipeAllowOnLine = True Then
							If sNotice <> "" Then sNotice = sNotice & "<br/>"
							' Addition binds tighter than concatenation, so a configured timeout
							' of 60 shows "70 seconds".
							sNotice = sNotice & " OneSwipe Push enabled, set RADIUS client timeout to " & envm.iOneSwipeOnlineTimeout + 10 & " seconds"
							If Not sMessage.ToLower.StartsWith("err") Then sMessage = sNotice
						End If

					End If
				End If
			End If
		End If

		' An empty message means success. Errors re-render the form with the entered settings
		' instead of redirecting, so nothing typed is lost. Warnings fall through to the redirect.
		If sMessage = "" Then
			sMessage = "OK, updated radius settings"
		Else
			If sMessage.ToLower.StartsWith("err") Then
				goRADIUSGET(sRadiusIP, sMessage, bShowAdvanced, False, oSettings)
				Exit Sub
			End If
		End If

		' The nonce is passed back on the redirect; the advanced flag keeps the advanced section
		' open.
		Dim sRedirectScript As String = sAdminURL & "?action=radiusget&ipaddress=" & sRadiusIP & "&senonce=" & sCookieNonce
		If bShowAdvanced = True Then sRedirectScript = sRedirectScript & "&showadvanced=true"

		mydebug.message("a", "goRADUPDATE.sending " & sRedirectScript & " as redirect location", "")
		send_data("", sRedirectScript)

		Exit Sub
Err_Handler:
		If Err.Number <> 0 Then
			mydebug.message("a", "goRADUPDATE.---------- WARNING ERROR " & Err.Description, "")
			Resume Next
		End If
	End Sub
	''' <summary>
	''' Copies an existing NAS file unchanged, still encrypted, to a file named after a new address,
	''' then redirects to the radiusget view.
	''' </summary>
	Private Sub goRadiusCopy()
		' This takes the nas file and creates a copy of the chosen file with the new ip address
		On Error GoTo Err_Handler
		mydebug.message("a", "goRadiusCopy Started", "")

		Dim sOldIP As String = ""
		Dim sNewIP As String = ""

		Dim bErrored As Boolean = False

		If Not (IsNullOrBlank(nvQuery, "ipaddress")) Then
			sOldIP = nvQuery("ipaddress")
			' The source address becomes a file name, so path separators, a colon and ".." are
			' refused; it is not otherwise checked as IPv4.
			If sOldIP.IndexOfAny(New Char() {"\"c, "/"c, ":"c}) >= 0 OrElse sOldIP.Contains("..") Then
				sMessage = "Error: Existing client appears to be invalid"
				bErrored = True
			End If
		Else
			sMessage = "Error: No existing client chosen to copy"
			bErrored = True
		End If
		If Not (IsNullOrBlank(nvQuery, "newipaddress")) Then
			sNewIP = nvQuery("newipaddress")
			' The target must be "default" or a valid IPv4 address, matching the rule used for new
			' clients in goRADUPDATE.
			If sNewIP.ToLower <> "default" AndAlso secommon.CheckValidIPAddress(sNewIP) = False Then
				sMessage = "Error: New IP Address appears to be invalid"
				bErrored = True
			End If
		Else
			sMessage = "Error: No new IP Address Entered"
			bErrored = True
		End If

		If bErrored = False Then
			Dim sInfo As String = getfile(AppEnvironment.sDirData & "\RADIUS\NAS\" & sOldIP)
			Dim hFile As Int32 = FreeFile()

			' bErrored is checked again because a failed read of the source file sends control
			' through Err_Handler, which sets bErrored and resumes here; this check then skips
			' writing an empty copy.
			If bErrored = False Then
				FileOpen(hFile, AppEnvironment.sDirData & "\RADIUS\NAS\" & sNewIP, OpenMode.Output)
				PrintLine(hFile, sInfo)
				FileClose(hFile)
			End If

		End If
		' On any error the redirect leaves out the address and opens the plain client view; on
		' success it opens the new copy.
		Dim sRedirectScript As String = ""
		If bErrored = True Then
			sRedirectScript = sAdminURL & "?action=radiusget&senonce=" & sCookieNonce
		Else
			sRedirectScript = sAdminURL & "?action=radiusget&ipaddress=" & sNewIP & "&senonce=" & sCookieNonce
		End If
		mydebug.message("a", "goRadiusCopy.sending " & sRedirectScript & " as redirect location", "")
		send_data("", sRedirectScript)

		Exit Sub
' Any runtime error marks the copy as failed and resumes with the next statement, so the redirect
' below is still sent.
Err_Handler:
		If Err.Number <> 0 Then
			mydebug.message("a", "goRadiusCopy.---------- WARNING ERROR " & Err.Description, "")
			sMessage = "Error: Unable to copy the RADIUS client"
			bErrored = True
			Resume Next
		End If
	End Sub

End Module
