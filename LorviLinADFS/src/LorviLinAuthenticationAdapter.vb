Imports System.IO
Imports System.Net
Imports Microsoft.IdentityServer.Web.Authentication.External
Imports System.Security.Claims

''' <summary>
''' AD FS external authentication adapter that verifies one-time passcodes against RADIUS servers.
''' </summary>
Public Class LorviLinAuthenticationAdapter
	Implements IAuthenticationAdapter


	''' <summary>
	''' Diagnostic logger. The log file name is set in OnAuthenticationPipelineLoad, and the shared
	''' LorviLin.mydebug.bDebug flag decides whether anything is written.
	''' </summary>
	Private mydebug As New mydebug
	''' <summary>
	''' AES helper used only to decrypt the two RADIUS shared secrets read from seiis.ini, with the
	''' key held in sKey.
	''' </summary>
	Private aes As New aes(True, "UTF-8")
	Private seradius As New seradius
	''' <summary>
	''' AES key text built once in OnAuthenticationPipelineLoad: the hex form of obviscate's output,
	''' cut to at most 64 hex digits.
	''' </summary>
	Private sKey As String
	Private sVersion As String = ""
	Private sServer1 As String = ""
	Private sServer2 As String = ""
	Private sSharedSecret1 As String = ""
	Private sSharedSecret2 As String = ""
	''' <summary>
	''' Ports default to 1812 and change only when seiis.ini has a RadiusPort1 or RadiusPort2 line.
	''' </summary>
	Private iRadiusPort1 As Integer = 1812
	Private iRadiusPort2 As Integer = 1812
	''' <summary>
	''' RADIUS timeout, logged as milliseconds and handed unchanged to every seradius instance,
	''' including the failover attempt.
	''' </summary>
	Private lTimeout As Integer
	Private iRetry As Int16
	Private sConfigs As String = ""
	Private bOnlyAllowThisDomain As Boolean
	Private sDefaultDomain As String = ""
	Private bPasscodeOnly As Boolean
	Private bADFSPin As Boolean
	Private sUserIDMustNotInclude As String = ""
	Private sADFSString1 As String = ""
	Private sADFSString2 As String = ""
	Private sADFSString3 As String = ""
	Private sADFSString4 As String = ""
	Private sAuthSessionID As String = ""

	''' <summary>
	''' The labels run in the order F1, F2, F4, F3, F6, F11, F8, F9, F12, F10. The result is the
	''' input followed by sKey2, which is built from two whole numbers computed from powers and from
	''' fixed text. The output depends only on the input, so the same input always yields the same
	''' key.
	''' </summary>
	Private Function obviscate(ByRef sKey As String) As String
		'-------------------------------------------- Do not change unless you decode and re-encode your secret code with this same code
		On Error GoTo errorhandler
		Dim sKey2 As String = ""
		Dim lType As Integer
		Dim lType1 As Double
		Dim q, e As Integer
		Dim u As String
		Dim bc2 As String


		lType = 8
		GoTo F1
F2:
		q = (lType1 - 45767944570396.0)
		lType = 50
		GoTo F4
F3:
		e = (lType1 - 1953124999999992)
		sKey2 &= q & "dQKGDy" & e & "anP2cp"
		GoTo F6
F11:
		u = "Gqj47hg"
		u &= "£q568rPs47d"
		GoTo F8
F9:
		bc2 = "egv6j98sxsq356hbw67jke"
		GoTo F12
F10:
		u = sKey2 & bc2 & u & "4%3fdgnrW!anP2cpbMKw!31SzJr3W,Gqj47hgD)+>DfREqdWaB£dsZ"
		obviscate = sKey & sKey2
		Exit Function
F1:
		lType1 = 51 ^ lType
		GoTo F2
F8:
		lType1 = lType ^ 2
		GoTo F9
F6:
		sKey2 &= "qgcanx"
		GoTo F11
F4:
		lType1 = lType ^ 9
		GoTo F3
F12:
		bc2 &= "3$c&)12Za|1@gs"
		GoTo F10
errorhandler:
		' Resume Next carries on after the failing statement, so a failure here still reaches the
		' function's end.
		If Err.Number <> 0 Then
			mydebug.message("a", "Main.obviscate.---------- WARNING ERROR " & Err.Description & Err.Number)
			Resume Next
		End If


	End Function

	''' <summary>
	''' If the file is missing or unreadable, every later statement fails and is resumed in turn, so
	''' the function returns Nothing. Split then yields one empty line, which the parse loop skips,
	''' and all settings keep their defaults.
	''' </summary>
	Private Function getfile(ByRef sFile As String) As String
		On Error GoTo errorhandler
		Dim strReader As StreamReader = New StreamReader(sFile)
		Dim sResults As String
		mydebug.message("a", "getfile.opening file " & sFile)
		sResults = strReader.ReadToEnd()
		strReader.Close()
		Return sResults
		Exit Function
errorhandler:
		If Err.Number <> 0 Then
			mydebug.message("a", "getfile.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If

	End Function

	''' <summary>
	''' Each character becomes Hex(Asc(c)) with no zero padding, so "AB" gives "4142". A character
	''' below code 16 adds only one digit, and the output has no separators.
	''' </summary>
	Private Function StrToHex(Data As String) As String
		Dim Buffer As String
		Dim Temp As String = ""
		Do Until Data.Length <= 0
			Buffer = Hex(Asc(Data.Substring(0, 1).ToString))
			Data = Data.Substring(1, (Data.Length - 1))
			Temp &= Buffer
		Loop
		Return Temp
	End Function


	''' <summary>
	''' The adapter is offered to every user. Per-user screening is left to the RADIUS server's
	''' reply.
	''' </summary>
	Public Function IsAvailableForUser(identityClaim As Claim, context As IAuthenticationContext) As Boolean Implements IAuthenticationAdapter.IsAvailableForUser
		Return True
	End Function

	Public ReadOnly Property Metadata As IAuthenticationAdapterMetadata Implements IAuthenticationAdapter.Metadata
		Get
			' A new metadata object is returned on every read of the property.
			Return New LorviLinAuthenticationAdapterMetadata()
		End Get
	End Property


	Public Sub OnAuthenticationPipelineLoad(configData As IAuthenticationMethodConfigData) Implements IAuthenticationAdapter.OnAuthenticationPipelineLoad
		On Error GoTo errorhandler
		' The steps run in a fixed order. First the key is derived, then seiis.ini is read, and
		' the decryptions come last so that they use the finished sKey.
		mydebug.sDebugFile = "adfs.txt" 'set debug file once in your code 

		sKey = "r6v8brPw5VH8jzp47sPq"
		sKey = obviscate(sKey)
		sKey = StrToHex(sKey)
		sKey = Left(sKey, 64)

		sConfigs = getfile(Environ("windir") & "\seiis.ini")
		' Debug output is off by default and turns on only if an ADFS_Debug line later sets it.
		LorviLin.mydebug.bDebug = False

		Dim lines() As String
		' Lines are split on CR LF only, so a file that uses bare LF line breaks would be read as
		' one line.
		lines = Split(sConfigs, vbCrLf)

		For Each line As String In lines
			' Skips comments, section headers, blank lines and lines without "=".
			If Left(line, 1) <> "#" And Left(line, 1) <> "[" And line <> "" And InStr(line, "=") Then

				' A key must match exactly the text before the first "=". The value is everything
				' after that "=", so a value may itself contain "=".
				If Left(line, InStr(line, "=") - 1) = "Version" Then sVersion = Mid(line, InStr(line, "=") + 1)
				If Left(line, InStr(line, "=") - 1) = "SecurityServer1" Then sServer1 = Mid(line, InStr(line, "=") + 1)
				If Left(line, InStr(line, "=") - 1) = "SecurityServer2" Then sServer2 = Mid(line, InStr(line, "=") + 1)
				' A non-numeric value raises an error. The handler logs it and resumes at the next
				' statement, so lTimeout keeps its earlier value.
				If Left(line, InStr(line, "=") - 1) = "ServerTimeout" Then lTimeout = CDbl(Mid(line, (InStr(line, "=") + 1)))
				If Left(line, InStr(line, "=") - 1) = "ServerRetry" Then iRetry = Mid(line, (InStr(line, "=") + 1))
				' Booleans come from implicit string conversion, so the value must be text such as
				' "True" or "False". Anything else raises an error, which is logged, and parsing
				' goes on.
				If Left(line, InStr(line, "=") - 1) = "ADFS_Debug" Then LorviLin.mydebug.bDebug = Mid(line, (InStr(line, "=") + 1))
				If Left(line, InStr(line, "=") - 1) = "ADFSPIN" Then bADFSPin = Mid(line, (InStr(line, "=") + 1))
				If Left(line, InStr(line, "=") - 1) = "DefaultDomain" Then sDefaultDomain = Mid(line, (InStr(line, "=") + 1))

				'---------------------------------------------------------------------------------------------------------------------------------------------       
				If Left(line, InStr(line, "=") - 1) = "SharedSecret256_1" Then
					Dim sSharedSecret As String
					sSharedSecret = Mid(line, (InStr(line, "=") + 1))
					' An empty value leaves the secret empty. Decryption works only if sKey
					' matches the key that encrypted the value.
					If sSharedSecret <> "" Then sSharedSecret1 = aes.DecryptStrStr(sSharedSecret, sKey, True)
				End If
				'-------------------------------------------------------------------------------------------------------------------------------------------

				If Left(line, InStr(line, "=") - 1) = "SharedSecret256_2" Then
					Dim sSharedSecret As String
					sSharedSecret = Mid(line, (InStr(line, "=") + 1))
					If sSharedSecret <> "" Then sSharedSecret2 = aes.DecryptStrStr(sSharedSecret, sKey, True)
				End If
				'-------------------------------------------------------------------------------------------------------------------------------------------

				If Left(line, InStr(line, "=") - 1) = "RadiusPort1" Then iRadiusPort1 = Mid(line, (InStr(line, "=") + 1))
				If Left(line, InStr(line, "=") - 1) = "RadiusPort2" Then iRadiusPort2 = Mid(line, (InStr(line, "=") + 1))

				'-------------------------------------------------------------------------------------------------------------------------------------------

				If Left(line, InStr(line, "=") - 1) = "UserIDMustNotInclude" Then sUserIDMustNotInclude = Mid(line, (InStr(line, "=") + 1))
				If Left(line, InStr(line, "=") - 1) = "ADFSString1" Then sADFSString1 = Mid(line, (InStr(line, "=") + 1))
				If Left(line, InStr(line, "=") - 1) = "ADFSString2" Then sADFSString2 = Mid(line, (InStr(line, "=") + 1))
				If Left(line, InStr(line, "=") - 1) = "ADFSString3" Then sADFSString3 = Mid(line, (InStr(line, "=") + 1))
				If Left(line, InStr(line, "=") - 1) = "ADFSString4" Then sADFSString4 = Mid(line, (InStr(line, "=") + 1))
			End If
		Next

		mydebug.message("o", "")
		mydebug.message("a", "OnAuthenticationPipelineLoad.Version=" & sVersion)


		mydebug.message("a", "OnAuthenticationPipelineLoad.SecurityServer1=" & sServer1)
		mydebug.message("a", "OnAuthenticationPipelineLoad.SecurityServer2=" & sServer2)
		' The secrets are logged only as "(set)" or empty, never as their value.
		mydebug.message("a", "OnAuthenticationPipelineLoad.SharedSecret1=" & If(sSharedSecret1 <> "", "(set)", ""))
		mydebug.message("a", "OnAuthenticationPipelineLoad.SharedSecret2=" & If(sSharedSecret2 <> "", "(set)", ""))
		mydebug.message("a", "OnAuthenticationPipelineLoad.RadiusPort1=" & iRadiusPort1)
		mydebug.message("a", "OnAuthenticationPipelineLoad.RadiusPort2=" & iRadiusPort2)
		mydebug.message("a", "OnAuthenticationPipelineLoad.ServerTimeout(Milliseconds)=" & lTimeout)
		mydebug.message("a", "OnAuthenticationPipelineLoad.ServerRetry=" & iRetry)
		mydebug.message("a", "OnAuthenticationPipelineLoad.DefaultDomain=" & sDefaultDomain)
		mydebug.message("a", "OnAuthenticationPipelineLoad.UserIDMustNotInclude=" & sUserIDMustNotInclude)
		mydebug.message("a", "OnAuthenticationPipelineLoad.ADFSPin=" & bADFSPin)
		mydebug.message("a", "OnAuthenticationPipelineLoad.ADFSString1=" & sADFSString1)
		mydebug.message("a", "OnAuthenticationPipelineLoad.ADFSString2=" & sADFSString2)
		mydebug.message("a", "OnAuthenticationPipelineLoad.ADFSString3=" & sADFSString3)
		mydebug.message("a", "OnAuthenticationPipelineLoad.ADFSString4=" & sADFSString4)

		Exit Sub
errorhandler:
		If Err.Number <> 0 Then
			mydebug.message("a", "OnAuthenticationPipelineLoad.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If

	End Sub

	Public Sub OnAuthenticationPipelineUnload() Implements IAuthenticationAdapter.OnAuthenticationPipelineUnload

	End Sub

	Public Function OnError(request As HttpListenerRequest, ex As ExternalAuthenticationException) As IAdapterPresentation Implements IAuthenticationAdapter.OnError
		' The error page shows the exception text and carries ADFSString3 and ADFSString4, as
		' every presentation in this class does.
		Return New LorviLinAdapterPresentation(ex.Message, "", "", "", False, sADFSString3, sADFSString4, "")
	End Function


	'--------------------------------------------------------------------------------------------------------------------------------------------------------
	Public Function BeginAuthentication(identityClaim As Claim, request As HttpListenerRequest, context As IAuthenticationContext) As IAdapterPresentation Implements IAuthenticationAdapter.BeginAuthentication
		On Error GoTo errorhandler

		mydebug.message("a", "BeginAuthentication.Called")

		mydebug.message("a", "BeginAuthentication.identityClaim=" & identityClaim.ToString)

		Dim sUserID As String
		sUserID = identityClaim.Value
		' The user id is kept in the AD FS context because TryEndAuthentication reads it from
		' there, not from the form.
		context.Data("uid") = sUserID
		mydebug.message("a", "BeginAuthentication.UserID=" & sUserID)
		Dim sPasscode As String = ""
		Dim sMessage As String = ""
		Dim sCallingstationID As String = ""
		Dim oSeRadius As seradius

		' Let ADFS display a password box and then send us the username and password
		If bADFSPin = True Then
			' When ADFSPIN is set, RADIUS is not contacted here. The form is shown at once, and
			' the passcode is checked later in TryEndAuthentication.
			Return New LorviLinAdapterPresentation(sMessage, sUserID, "", sADFSString1, False, sADFSString3, sADFSString4, "")
		Else

			oSeRadius = New seradius
			oSeRadius.bDebug = LorviLin.mydebug.bDebug
			oSeRadius.sDebugFile = LorviLin.mydebug.sDebugFile
			oSeRadius.sEncoding = "ISO-8859-1"
			oSeRadius.sCallingStationID = sCallingstationID
			oSeRadius.sServerAddress = sServer1
			oSeRadius.iPort = iRadiusPort1
			oSeRadius.sSharedSecret = sSharedSecret1
			oSeRadius.iTimeout = lTimeout

			'Try to detirmine if Access Challange must be sent to the specific user
			Dim sResult As String = ""
			' An empty passcode is sent first, so the server's reply shows whether this user is
			' challenged, denied or accepted outright.
			sResult = oSeRadius.Send(sUserID, sPasscode)
			mydebug.message("a", "BeginAuthentication.Radius returned:" & sResult)

			'----------------------------------------------------------------------------------------------------------------------------------------------------
			If sResult = "ERR,Connection Timed Out" And sServer2 <> "" Then
				oSeRadius.sServerAddress = sServer2
				oSeRadius.iPort = iRadiusPort2
				oSeRadius.sSharedSecret = sSharedSecret2
				oSeRadius.iTimeout = lTimeout
				sResult = ""
				sResult = oSeRadius.Send(sUserID, sPasscode)
			End If

			' A denial of the empty-passcode request is treated as needing a passcode, so the form
			' asks for one.
			If sResult = "OK,Access Denied" Then ' We have bad username
				oSeRadius.sReplyMessage = "Enter Your 6 Digit Passcode"
			ElseIf sResult = "OK,Access Challange" Then ' This is  a PIN less user as we performed an Access Request without Passcode

			ElseIf sResult = "OK,Access Accepted" Then
				' A one-time id of 32 hex digits is stored in the context and embedded in the
				' form. TryEndAuthentication accepts the login without RADIUS only if the posted
				' id matches.
				Dim sNewAuthSessionID As String = Guid.NewGuid().ToString().Replace("-", "")
				context.Data("authsessionid") = sNewAuthSessionID
				Return New LorviLinAdapterPresentation(sMessage, sUserID, "", sADFSString1, False, sADFSString3, sADFSString4, sNewAuthSessionID)
			Else
				mydebug.message("a", "BeginAuthentication.Error, Server returned " & sResult)
				' The message names server 1 even when the failover server gave the reply.
				sMessage = "security server " & sServer1 & " responded with error message " & sResult
			End If
			'--------------------------------------------------------------------------------------------------------------------------------------------------
		End If

		mydebug.message("a", "BeginAuthentication.sMessage=" & sMessage)
		mydebug.message("a", "BeginAuthentication.sState=" & oSeRadius.sState)
		mydebug.message("a", "BeginAuthentication.sReplyMessage=" & oSeRadius.sReplyMessage)
		mydebug.message("a", "BeginAuthentication.bHideEntryBox=" & oSeRadius.bHideEntryBox)
		mydebug.message("a", "BeginAuthentication.Push sAuthSessionID=" & sAuthSessionID)
		' The challenge state and reply message from the server are passed to the form, so the
		' next post can send the state back.
		Return New LorviLinAdapterPresentation(sMessage, sUserID, oSeRadius.sState, oSeRadius.sReplyMessage, oSeRadius.bHideEntryBox, sADFSString3, sADFSString4, "")
		Exit Function
errorhandler:
		If Err.Number <> 0 Then
			mydebug.message("a", "BeginAuthentication.---------- WARNING ERROR " & Err.Description)
			' If an error occurs at the final Return, resuming reaches Exit Function, and Nothing
			' is returned.
			Resume Next
		End If

	End Function

	Public Function TryEndAuthentication(context As IAuthenticationContext, proofData As IProofData, request As HttpListenerRequest, ByRef claims() As Claim) As IAdapterPresentation Implements IAuthenticationAdapter.TryEndAuthentication
		On Error GoTo errorhandler

		mydebug.message("a", "TryEndAuthentication.Called")
		Dim oPresentation As IAdapterPresentation
		oPresentation = Nothing
		'Retrieve passcode and State using proofData.Properties ("passcode"/"state"), UserID from the authentication context

		For Each prop As Object In proofData.Properties
			mydebug.message("a", "TryEndAuthentication.Prop=" & prop.ToString)
		Next

		' The self-submitting forms post no passcode or state.
		Dim sPasscode As String = ""
		' Each form field is optional, and a missing one becomes an empty string.
		If proofData.Properties.ContainsKey("passcode") Then sPasscode = proofData.Properties("passcode").ToString
		' A missing "uid" entry raises an error, and the handler returns the failure page.
		Dim sUserID As String = context.Data("uid").ToString
		Dim sPassState As String = ""
		If proofData.Properties.ContainsKey("state") Then sPassState = proofData.Properties("state").ToString

		'Retrieve AuthSessionID using proofData.Properties ("authsessionid")
		Dim sRecAuthSessionID As String = ""
		If proofData.Properties.ContainsKey("authsessionid") Then sRecAuthSessionID = proofData.Properties("authsessionid").ToString
		Dim sCallingStationID As String = ""

		mydebug.message("a", "TryEndAuthentication.sAuthSessionID=" & sAuthSessionID)
		mydebug.message("a", "TryEndAuthentication.sRecAuthSessionID=" & sAuthSessionID)

		Dim sCtxAuthSessionID As String = ""
		If context.Data.ContainsKey("authsessionid") Then sCtxAuthSessionID = context.Data("authsessionid").ToString
		' Both ids must be non-empty and equal. The context entry is removed first, so the same id
		' cannot complete a second login.
		If sRecAuthSessionID <> "" AndAlso sCtxAuthSessionID <> "" Then
			If sRecAuthSessionID = sCtxAuthSessionID Then
				context.Data.Remove("authsessionid")
				Dim c As Claim = New Claim("http://schemas.microsoft.com/ws/2008/06/identity/claims/authenticationmethod", "http://schemas.microsoft.com/ws/2012/12/authmethod/otp")
				' The claim states one-time-password authentication. A Nothing presentation
				' together with claims tells AD FS the step is finished.
				claims = New Claim() {c}

				Return oPresentation
			End If
		End If

		Dim bPinOnly As Boolean
		' PinOnly is computed only for logging, and it is true on the first post in ADFSPIN mode,
		' when no state is posted yet.
		If bADFSPin = True And sPassState = "" Then bPinOnly = True

		mydebug.message("a", "BeginAuthentication.PinOnly=" & bPinOnly)


		Dim oSeRadius As New seradius
		oSeRadius.bDebug = LorviLin.mydebug.bDebug
		oSeRadius.sDebugFile = LorviLin.mydebug.sDebugFile
		oSeRadius.sEncoding = "ISO-8859-1"
		' The posted state is sent back to the server so that it can match this reply to its
		' earlier challenge.
		oSeRadius.sPassState = sPassState
		oSeRadius.sCallingStationID = sCallingStationID
		oSeRadius.sServerAddress = sServer1
		oSeRadius.iPort = iRadiusPort1
		oSeRadius.sSharedSecret = sSharedSecret1
		oSeRadius.iTimeout = lTimeout

		Dim sResult As String
		sResult = ""
		sResult = oSeRadius.Send(sUserID, sPasscode)
		mydebug.message("a", "BeginAuthentication.Radius returned:" & sResult)

		'---------------------------------------------------------------------------AUTO FAILOVER
		If sResult = "ERR,Connection Timed Out" And sServer2 <> "" Then
			oSeRadius.sServerAddress = sServer2
			oSeRadius.iPort = iRadiusPort2
			oSeRadius.sSharedSecret = sSharedSecret2
			oSeRadius.iTimeout = lTimeout
			sResult = ""
			sResult = oSeRadius.Send(sUserID, sPasscode)
		End If

		mydebug.message("a", "TryEndAuthentication.sState=" & oSeRadius.sState)
		mydebug.message("a", "TryEndAuthentication.sReplyMessage=" & oSeRadius.sReplyMessage)
		mydebug.message("a", "TryEndAuthentication.bHideEntryBox=" & oSeRadius.bHideEntryBox)

		' Only Access Accepted sets claims and leaves the presentation as Nothing.
		If sResult = "OK,Access Accepted" Then
			Dim c As Claim = New Claim("http://schemas.microsoft.com/ws/2008/06/identity/claims/authenticationmethod", "http://schemas.microsoft.com/ws/2012/12/authmethod/otp")
			claims = New Claim() {c}
		ElseIf sResult = "OK,Access Challange" Then ' When we send the password we are not allowing access challange we are enforcing it.
			' A further challenge shows the form again with the new state and reply message.
			oPresentation = New LorviLinAdapterPresentation("", sUserID, oSeRadius.sState, oSeRadius.sReplyMessage, oSeRadius.bHideEntryBox, sADFSString3, sADFSString4, "")
		Else
			' Any other result, including errors and timeouts on both servers, shows the
			' ADFSString2 failure text and clears the claims.
			oPresentation = New LorviLinAdapterPresentation(sADFSString2, "", "", "", False, sADFSString3, sADFSString4, "")
			claims = Nothing
		End If
		Return oPresentation

		Exit Function
errorhandler:
		' Any runtime error ends the attempt as a failure with no claims, rather than resuming.
		If Err.Number <> 0 Then
			mydebug.message("a", "TryEndAuthentication.---------- WARNING ERROR " & Err.Description)
			claims = Nothing
			Return New LorviLinAdapterPresentation(sADFSString2, "", "", "", False, sADFSString3, sADFSString4, "")
		End If

	End Function

End Class
