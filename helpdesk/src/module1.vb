Imports System.Web

''' <summary>
''' Runs as a CGI program for a self-service helpdesk. Main reads the configuration and the request,
''' then does one of three things: serves an embedded resource, redirects plain HTTP to HTTPS, or
''' checks the LorviLinHelpDesk cookie and authenticates the user before calling update or helpdesk.
''' authenticate checks the user ID, a passcode through auth, a Windows password or stored PIN, and
''' the once-per-period rule; it may ask a secret question that checkanswer verifies on the next
''' request. The signed cookie that create_cookie writes and check_cookie reads carries the user,
''' time, answer flag and client address between requests. Almost all state lives in module fields
''' shared by these routines, and every HTML page leaves through send_data, which writes the cookie
''' and headers before the body.
''' </summary>
Module Module1
    Private mydebug As New mydebug
    ''' <summary>
    ''' Holds " secure" or an empty string. create_cookie sets it from the HTTPS variable and
    ''' appends it to the cookie header.
    ''' </summary>
    Private sSecure As String
    Private oCrypt As New scrypt
    Private aes As New aes
    Private seldap As New seldap
    Private admin As New lorvilin.admin
    Private adminlog As New lorvilin.AuditLog
    Private env As New env
    ''' <summary>
    ''' envm is declared before secommon so it already exists when secommon's initializer receives
    ''' it, because field initializers run in declaration order.
    ''' </summary>
    Private envm As New envm
	Private secommon As New secommon(envm)
	Private log As New log
    ''' <summary>
    ''' Filled by authenticate from the URL-decoded PASSWORD field and checked there against Windows
    ''' or against the PIN in the stored record.
    ''' </summary>
    Private sPassword As String = ""
    Private sHTML As String
    ''' <summary>
    ''' Set by updatectrl to today's date as ddmmyy. create_cookie uses its own local variable of
    ''' the same name instead.
    ''' </summary>
    Private sDate As String = ""
    ''' <summary>
    ''' Text shown at $MESSAGE$ by helpdesk and by the denial pages. Validation steps set it and
    ''' then re-render the form so the user sees why a request was refused.
    ''' </summary>
    Private sMessage As String = ""
    ''' <summary>
    ''' The request split on "&amp;". It is set only when the request holds more than one pair, and
    ''' update reads it from index 1 because index 0 holds the action.
    ''' </summary>
    Private Query() As String
    Private bActionOnly As Boolean
    Private sTemplate As String
    Private sDirControl As String
    Private sSMSTemplateDir As String
    Private sEnrolTemplateDir As String
    Private bDelCookie As Boolean
    ''' <summary>
    ''' Minutes a cookie stays valid after it was written. Main sets it to 5 and passes it to
    ''' check_cookie.
    ''' </summary>
    Private iInactive As Short
    ''' <summary>
    ''' Holds the URL-decoded LorviLinHelpDesk value read in Main. create_cookie may take the user
    ''' ID from it and then overwrites it with the header text.
    ''' </summary>
    Private sCookie As String
    ''' <summary>
    ''' Client address, kept URL-encoded so it matches the address field stored inside the cookie
    ''' character for character.
    ''' </summary>
    Private sRemote_IP As String
    ''' <summary>
    ''' Directory name of the user, set by authenticate or looked up through admin.getdn. All
    ''' directory reads and writes for the user go through it.
    ''' </summary>
    Private sDN As String
    Private sUserID As String
    Private sURLPin As String
    ''' <summary>
    ''' Set by getquestion: the question text from questions.txt and the stored answer that
    ''' checkanswer compares with the posted one.
    ''' </summary>
    Private sQuestion As String
    Private sAnswer As String
    ''' <summary>
    ''' Last helpdesk use as parsed by checklastauth, shown in the refusal message when the period
    ''' has not yet passed.
    ''' </summary>
    Private tLastAuthDate As Date
    ''' <summary>
    ''' Set in Main from the license data. When True, a status of "2" also passes the disabled-user
    ''' check on the Windows password path.
    ''' </summary>
    Private bIceEnabled As Boolean
	Private bEnterpriseLicense As Boolean
	''' <summary>
	''' Domain index derived from the user ID. It is passed to envm.getconfig, seldap and admin so
	''' each of them works with that domain's settings.
	''' </summary>
	Private sDomainNumber As String
	''' <summary>
	''' The user@domain form built by SetupUserIDFQ, used as the user name in log entries.
	''' </summary>
	Private sUserIDFQ As String
	Private sQueryString As String
	''' <summary>
	''' Markup pasted into $PROMPTPASSWORD$ when a password or PIN is wanted; its $PROMPT$ label is
	''' filled in afterwards.
	''' </summary>
	Private sHTMLPassword As String = "<label>$PROMPT$</label><input type=""password"" name=""PASSWORD"" autocomplete=off class=""form-control autofocus""/>"
	Private sHTMLPasscode As String = "<label>Passcode</label><input type=""password"" name=""PASSCODE"" autocomplete=off class=""form-control autofocus""/>"
	Sub Main()
		' Any run-time error jumps to L1, which logs it and resumes at the next statement, so a
		' failing step does not stop the request.
		On Error GoTo L1
		mydebug.sDebugFile = "helpdesk.txt"
		iInactive = 5
		bDelCookie = False
		' env.getconfig must succeed before anything else is done. If it fails, only the error
		' page is sent.
		If env.getconfig(env.DebugType.Debug_helpdesk, "", False) = False Then
			mydebug.message("a", "main.call to env.getconfig failed")
			sHTML = secommon.GetMultiDomainTemplate(sTemplate, "error.htm", sUserID)
			sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", env.sErrorMessage)
			send_data(sHTML)
		Else

			mydebug.bDebug = env.bDebug
			' Domain 1 settings are loaded first. authenticate, update and checkanswer later
			' reload the settings for the user's own domain.
			envm.getconfig("1")
			sQueryString = Environ("QUERY_STRING")
			mydebug.message("a", "main.All QUERY_STRING=" & sQueryString)
			' Resource requests are answered before any template, directory or cookie work, so
			' they need neither HTTPS nor a login.
			If sQueryString.ToLower.Contains("action=getresource") Then
				GetResource()
				Exit Sub
			End If

			' Each template folder is under env.sDirData and ends in a backslash, so a file name
			' can be appended directly.
			sTemplate = env.sDirData & "\HELPDESKTEMPLATE\"
			sSMSTemplateDir = env.sDirData & "\SMSTEMPLATE\"
			sEnrolTemplateDir = env.sDirData & "\ENROLTEMPLATE\"
			sDirControl = env.sDirData & "\CONTROL\"
			sSecure = ""
			bEnterpriseLicense = True

			log.CallingProcess = "helpdesk"
			adminlog.CallingProcess = "helpdesk"
			seldap.sInstallDir = "..\"
			seldap.bEnterpriseLicense = True
			' seldap is pointed at domain 1 here. authenticate and checkanswer call remoteldap
			' again for the user's domain.
			seldap.remoteldap("1")

			mydebug.message( "a", "main.Setting Up AdminAPI")
			admin.sInstallDir = "..\"
			admin.sDebugFile = "helpdesk.txt"
			admin.bDebug = mydebug.bDebug
			Dim retval As String = admin.Init()

			' admin.Init reports failure as a string beginning with ERR. In that case an error
			' page is shown and the rest of the request is skipped.
			If Left(retval, 3) = "ERR" Then
				mydebug.message( "a", "main.adminAPI init failed with " & retval)
				sHTML = secommon.GetMultiDomainTemplate(sTemplate, "error.htm", sUserID)
				sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "main.Failed to init AdminAPI " & retval)
				send_data(sHTML)
			Else
				Dim sLicInfo As String
				bIceEnabled = False
				' The license record is stored in a property of the LDAP admin user and is
				' decrypted with env.sKey only when it is present.
				sLicInfo = seldap.getoneproperty(seldap.sLdapAdminUser, seldap.sLdapAttribute)
				If Len(sLicInfo) > 0 Then
					sLicInfo = aes.DecryptASCII7(sLicInfo, env.sKey)
				End If

				mydebug.message("a", "main.Admin User Data=" & sLicInfo)

				' ICE is enabled only for license text longer than 29 characters that starts with
				' "SE" and has "1" at index 25.
				If Len(sLicInfo) > 29 Then
					If Left(sLicInfo, 2) = "SE" And sLicInfo.Substring(25, 1) = "1" Then
						bIceEnabled = True
					End If
				End If

				mydebug.message("a", "main.ICE Enabled=" & bIceEnabled)


				Dim postLin, postLen As Integer
				Dim iChar As Integer
				Dim postdata As String

				postLen = Environ("CONTENT_LENGTH")
				mydebug.message("a", "main.Content_Length=" & postLen)

				sRemote_IP = Environ("REMOTE_ADDR")
				mydebug.message("a", "main.All REMOTE_ADDR=" & sRemote_IP)
				' URL-encoding the address makes it comparable with the address field in the
				' cookie, which create_cookie writes from this same value.
				sRemote_IP = secommon.seURLEncode(sRemote_IP)

				' Get Standard Input (POST data)
				mydebug.message("a", "main.Getting Standard Input (POST data)")
				postdata = ""
				' The POST body is read one character at a time, for exactly CONTENT_LENGTH
				' characters.
				For postLin = 1 To postLen
					iChar = Console.Read
					postdata = postdata & Chr(iChar)
				Next postLin
				mydebug.message("a", "main.POST Data Length=" & Len(postdata))


				' A GET request carries its fields in QUERY_STRING. Otherwise the POST body is
				' parsed the same way, so both methods share one parser.
				If sQueryString = "" Then
					mydebug.message("a", "main.Query String is Empty, using Post data")
					sQueryString = postdata
				End If


				Dim sAction As String
				' The action is assumed to be the first pair. Mid from position 8 skips the seven
				' characters of "action=", so "action=UPDATE&DN=x" gives "UPDATE".
				If InStr(sQueryString, "&") Then
					Query = Split(sQueryString, "&")
					sAction = Mid(Query(0), 8)
					bActionOnly = False
				ElseIf InStr(sQueryString, "action=") Then
					sAction = Mid(sQueryString, 8)
					bActionOnly = True
				Else
					sAction = "DEFAULT"
				End If

				mydebug.message("a", "main.Action=" & sAction)
				mydebug.message("a", "main.bActionOnly=" & bActionOnly)
				Dim https As String = Environ("HTTPS")
				mydebug.message("a", "main.https=" & https)

				Dim surl As String = "https://" & Environ("SERVER_NAME") & "/sechelpdesk"
				mydebug.message("a", "main.Redirect URL=" & surl)

				' Unless env.bAllowhttp is set, plain HTTP gets only a redirect page to
				' /sechelpdesk on the same server over HTTPS, and the helpdesk cookie is expired.
				If https <> "on" And Not env.bAllowhttp Then
					mydebug.message("a", "main.http redirect required, sending redirect")
					sHTML = secommon.GetMultiDomainTemplate(sTemplate, "redirecthttps.htm", sUserID)
					sHTML = secommon.SafeHTMLReplace(sHTML, "$REDIRECT$", surl)
					mydebug.message("a", "main.Sending Redirecthttp.htm")
					send_data(sHTML, True)
				Else

					Dim bContinue As Boolean = False
					Dim Value As String
					Dim aCookies() As String
					Dim HTTP_COOKIE As String

					HTTP_COOKIE = Environ("HTTP_COOKIE")
					mydebug.message("a", "main.All Cookies=" & HTTP_COOKIE)

					' Load Cookie if it exists 
					If HTTP_COOKIE <> "" Then
						' Cookies are split on ";", so later cookies usually keep the space that
						' followed the separator. That is why both spellings of the name are
						' compared.
						aCookies = Split(HTTP_COOKIE, ";")
						For Each Value In aCookies
							If Value = "" Or Value = " " Then
							ElseIf Left(Value, InStr(Value, "=") - 1) = "LorviLinHelpDesk" Or Left(Value, InStr(Value, "=") - 1) = " LorviLinHelpDesk" Then
								' Read The Cookie!
								sCookie = Mid(Value, InStr(Value, "=") + 1)
								' create_cookie URL-encoded the stored value as a whole, so
								' decoding it once restores the colon-separated fields.
								sCookie = seURLDecode(sCookie)
								' This is the value of LorviLinHelpDesk!
								mydebug.message("a", "main.LorviLinHelpDesk cookie found")
							End If
						Next

					End If

					' Possible Cookies:-

					' 1, LorviLinHelpDesk=userid:answercheck
					'   Display Question

					' 2, LorviLinHelpDesk=userid:answer ok
					' display menu

					mydebug.message("a", "main.LorviLinHelpDesk Cookie=" & sCookie)

					If sCookie <> "" Then
						mydebug.message("a", "main.Checking Cookie")
						Dim chkret As String = check_cookie(sCookie, iInactive)

						' A valid cookie skips the login. SE_CHECK_ANSWER means the user passed
						' authentication but still owes the secret answer, which this request's
						' POST should carry.
						If chkret <> "False" Then
							' The Cookie Is Good
							If chkret = "SE_CHECK_ANSWER" Then
								'do not call authenticate as this is secret answer checking
								If checkanswer(postdata) = False Then
									' checkanswer has already sent the denial page, so nothing
									' more may be written.
									mydebug.message( "a", "main.checkanswer returned False, exitting")
									Exit Sub
								End If
								bContinue = True
							Else
								bContinue = True
							End If
						Else
							' A timed-out, moved or altered cookie is treated like no cookie at
							' all: the POST is handed to authenticate as a login form.
							mydebug.message("a", "main.LorviLinHelpDesk Cookie Bad, calling authenticate")
							' The Cookie Is Bad!
							sDN = authenticate(postdata)
							' authenticate returns "False" whenever it has already sent a page
							' itself, and returns the user's DN on success.
							If sDN = "False" Then
								bContinue = False
							Else
								bContinue = True
							End If
						End If
					Else
						mydebug.message( "a", "main.no LorviLinHelpDesk Cookie, calling authenticate")
						sDN = authenticate(postdata)
						If sDN = "False" Then
							bContinue = False
						Else
							bContinue = True
						End If
					End If

					' Only an explicit UPDATE action changes the account; every other
					' authenticated request shows the helpdesk form.
					If bContinue = True Then
						If sAction = "UPDATE" Then
							mydebug.message("a", "main.processing Action update")
							update()
						Else
							mydebug.message("a", "main.processing Action helpdesk")
							helpdesk()
						End If
					End If
				End If
			End If
		End If

		mydebug.message("c", "")
		Exit Sub
L1:

		' Normal flow exits above, so L1 is reached only after an error. Resume Next then
		' continues after the failing statement.
		If Err.Number <> 0 Then
			mydebug.message("a", "main.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			Resume Next
		End If
	End Sub
	Private Sub update()
		On Error GoTo L0
		Dim i As Short
		Dim sEmail As String = ""
		Dim sMobile As String = ""
		Dim sPin As String = ""
		Dim sTmpCode As String = ""
		Dim postLin As Long
		Dim retval As String
		Dim bModified As Boolean
		Dim bDoNotSend As Boolean
		Dim x As Long
		Dim iPos As Integer
		Dim sFirstChar, sSecondChar As Char
		' bTmpNotLost is reset first so that it is True only when this request includes a
		' TmpNotLost field.
		admin.bTmpNotLost = False
		' Fields are matched by prefix, so any name starting with PIN or DAYS is taken. Values
		' after "=" are URL-decoded, except DOMAIN and DAYS.
		For postLin = 1 To UBound(Query)
			mydebug.message("a", "update.Processing Query " & Query(postLin))
			' A posted DN is ignored; the DN is looked up below from the cookie's user ID.
			If Left(Query(postLin), 2) = "DN" Then
				mydebug.message("a", "update.Using UserID from Cookie to get sDN to prevent users crossing to other DN's")
			End If
			If Left(Query(postLin), 6) = "DOMAIN" Then
				sDomainNumber = Mid(Query(postLin), InStr(Query(postLin), "=") + 1)
				mydebug.message("a", "update.Domain=" & sDomainNumber)
			End If
			If Left(Query(postLin), 6) = "MOBILE" Then
				sMobile = Mid(Query(postLin), InStr(Query(postLin), "=") + 1)
				sMobile = seURLDecode(sMobile)
				mydebug.message("a", "update.Mobile=" & sMobile)
			End If
			If Left(Query(postLin), 5) = "EMAIL" Then
				sEmail = Mid(Query(postLin), InStr(Query(postLin), "=") + 1)
				sEmail = seURLDecode(sEmail)
				mydebug.message("a", "update.Email=" & sEmail)
			End If
			If Left(Query(postLin), 3) = "PIN" Then
				sPin = Mid(Query(postLin), InStr(Query(postLin), "=") + 1)
				sPin = seURLDecode(sPin)
				mydebug.message("a", "update.PIN Length=" & Len(sPin))
			End If
			If Left(Query(postLin), 7) = "TMPCODE" Then
				sTmpCode = Mid(Query(postLin), InStr(Query(postLin), "=") + 1)
				sTmpCode = seURLDecode(sTmpCode)
				mydebug.message("a", "update.Passcode Length=" & Len(sTmpCode))
			End If
			If Left(Query(postLin), 4) = "DAYS" Then
				' DAYS is converted into the Short i. With no DAYS field, i stays 0.
				i = Mid(Query(postLin), InStr(Query(postLin), "=") + 1)
				mydebug.message("a", "update.Number of Days=" & i)
			End If
			If Left(Query(postLin), 10) = "TmpNotLost" Then
				admin.bTmpNotLost = True
				mydebug.message("a", "update.TmpNotLost=True")
			End If
		Next
		Dim oUserAuth As New auth(envm)
		' The domain comes from the cookie's user ID and overrides any DOMAIN field. That domain's
		' settings and the user's DN are then loaded.
		sDomainNumber = oUserAuth.getusersdomain(sUserID, "1")
		mydebug.message("a", "update.Domain from UserID=" & sDomainNumber)
		envm.getconfig(sDomainNumber)
		SetupUserIDFQ()

		admin.sDomainNumber = sDomainNumber
		sDN = admin.getdn(sUserID)

		bDoNotSend = False
		' When mobile or email editing is allowed, an empty TMPCODE means only contact details
		' change. Otherwise a passcode is mandatory, and an empty one fails the length check.
		If envm.bHelpdesk_Allow_Mobile = True Or envm.bHelpdesk_Allow_Email = True Then
			If sTmpCode = "" Then
				' pressing the update button will still call this routine 
				' but since both text boxes are empty do nothing!
				bDoNotSend = True
				mydebug.message("a", "update.mobile number update only required")
			End If
		End If

		' Check The Tmp Code Has Been Entered Correctly
		If i > envm.iHelpdesk_Tmpcode_Max Then
			' The days limit is checked even when no passcode is sent. Every refusal sets sMessage
			' and re-renders the form through helpdesk.
			mydebug.message("a", "update.Number of days is higher than the maximum allowed")
			sMessage = "Number of days is higher than the maximum allowed"
			Call helpdesk()
			Exit Sub
		End If

		If bDoNotSend = False Then

			' The passcode must be exactly six characters, which the three pair loops below rely
			' on.
			If sTmpCode.Length <> 6 Then
				mydebug.message( "a", "update.passcode length must be 6")
				sMessage = "Passcode length must be 6"
				Call helpdesk()
				Exit Sub
			End If


			' Each loop compares the five neighbouring pairs, and the code is refused only when
			' all five match. "123456" gives 5 and is refused, while "123457" gives 4 and passes.
			x = 0
			For iPos = 0 To 4
				sFirstChar = sTmpCode.Substring(iPos, 1)
				sSecondChar = sTmpCode.Substring(iPos + 1, 1)
				mydebug.message("a", "update.checking " & sFirstChar & " and " & sSecondChar & " for raising sequence")
				If (Asc(sFirstChar) + 1) = Asc(sSecondChar) Then
					mydebug.message("a", "update.raising sequence found")
					x = x + 1
				End If
			Next

			If x = 5 Then
				mydebug.message( "a", "update.passcode must not be raising sequence")
				sMessage = "Passcode must not be a raising sequence, this is too weak"
				Call helpdesk()
				Exit Sub
			End If

			x = 0
			For iPos = 0 To 4
				sFirstChar = sTmpCode.Substring(iPos, 1)
				sSecondChar = sTmpCode.Substring(iPos + 1, 1)
				mydebug.message("a", "update.checking " & sFirstChar & " and " & sSecondChar & " for falling sequence")
				' Falling means each character code is one below the one before it, as in
				' "654321".
				If Asc(sFirstChar) = Asc(sSecondChar) + 1 Then
					mydebug.message("a", "update.falling sequence found")
					x = x + 1
				End If
			Next

			If x = 5 Then
				mydebug.message( "a", "update.passcode must not be a falling sequence")
				sMessage = "Passcode must not be a falling sequence, this is too weak"
				Call helpdesk()
				Exit Sub
			End If

			x = 0
			For iPos = 0 To 4
				sFirstChar = sTmpCode.Substring(iPos, 1)
				sSecondChar = sTmpCode.Substring(iPos + 1, 1)
				mydebug.message("a", "update.checking " & sFirstChar & " and " & sSecondChar & " for the same")
				' Same means each character equals its neighbour, as in "777777".
				If Asc(sFirstChar) = Asc(sSecondChar) Then
					mydebug.message("a", "update.same sequence found")
					x = x + 1
				End If
			Next

			If x = 5 Then
				mydebug.message( "a", "update.passcode must not use all the same characters")
				sMessage = "Passcode must not use all the same characters, this is too weak"
				Call helpdesk()
				Exit Sub
			End If
			mydebug.message("a", "update.passcode checked out OK")
		End If

		bModified = False
		' listuser loads the account's current values into admin, which the comparisons below and
		' edituser both work from. A reply that does not start with OK is shown as the message.
		retval = admin.listuser(sDN)

		If Left(retval, 2) <> "OK" Then
			sMessage = retval
			Call helpdesk()
			Exit Sub
		End If

		If envm.bHelpdesk_Allow_Mobile = True Then
			' The comparison uses whatever MOBILE held, so an absent field counts as empty and
			' differs from a stored number.
			If admin.sMobile <> sMobile Then
				admin.sMobile = sMobile
				admin.SendMode = admin.eSendMode.SMS
				admin.bHiddenMobile = True
				mydebug.message( "a", "update.Mobile Number Changed To " & sMobile)
				log.Add(log.MessageType.Information, sUserIDFQ, "Mobile Number Changed To " & sMobile, log.AlertType.HelpDesk)
				bModified = True
			End If
		End If

		If envm.bHelpdesk_Allow_Email = True Then
			If admin.sEmail <> sEmail Then
				admin.sEmail = sEmail
				mydebug.message("a", "update.Email Address Changed To " & sEmail)
				log.Add(log.MessageType.Information, sUserIDFQ, "Email Address Changed To " & sEmail, log.AlertType.HelpDesk)
				bModified = True
			End If
		End If
		' A passcode switches admin into TmpCode mode with the chosen number of days. edituser
		' below applies the change.
		If bDoNotSend = False Then
			admin.Mode = admin.eMode.TmpCode
			admin.sTmpPassword = sTmpCode
			admin.iTmpDays = i
			mydebug.message("a", "update.Tmp Code Enabled For " & i & " Days")
			log.Add(log.MessageType.Information, sUserIDFQ, "Tmp Code Enabled For " & i & " Days", log.AlertType.HelpDesk)
			bModified = True
		End If

		' A PIN is set here only when the PIN source is LORVILIN. For any other source a posted
		' PIN is ignored.
		If sPin <> "" And envm.bHelpdesk_Allow_Pin = True Then
			If envm.sPinSource = "LORVILIN" Then
				' The PIN must have exactly envm.iPinLength characters before its content is
				' checked.
				If sPin.Length <> envm.iPinLength Then
					mydebug.message("a", "pin.pin lenght is not " & envm.iPinLength)
					sMessage = "Error pin must be " & envm.iPinLength & " long"
					Call helpdesk()
					Exit Sub
				End If

				' Check The PIN Is the CORRECT COMPLEXITY
				Dim iPinPos As Integer
				Dim Char1, Char2 As Char

				' GOT TO CHECK THAT THE PIN CONTAINS upper AND LOWER CASE CHARACTERS IF REQUIRED
				If envm.iPinUpper > 0 Then
					x = 0
					For iPinPos = 0 To envm.iPinLength - 1
						Char1 = sPin.Substring(iPinPos, 1)
						mydebug.message("a", "pin.checking " & Char1 & " for upper case")
						' Only ASCII A to Z (codes 65 to 90) count as upper case, and only a to z
						' (97 to 122) as lower case. Other letters count as neither.
						If Asc(Char1) > 64 And Asc(Char1) < 91 Then
							'upper case letters A-Z
							mydebug.message( "a", "pin.Upper case found")
							x = x + 1
						End If
					Next

					If x < envm.iPinUpper Then
						mydebug.message( "a", "pin.only found " & x & " upper case characters")
						sMessage = "Pin must include " & envm.iPinUpper & " upper case characters"
						Call helpdesk()
						Exit Sub
					End If
				End If

				If envm.iPinLower > 0 Then
					x = 0
					For iPinPos = 0 To envm.iPinLength - 1
						Char1 = sPin.Substring(iPinPos, 1)
						mydebug.message("a", "pin.checking " & Char1 & " for lower case")
						If Asc(Char1) > 96 And Asc(Char1) < 123 Then
							'lower case letters a-z
							mydebug.message( "a", "pin.lower case found")
							x = x + 1
						End If
					Next

					If x < envm.iPinLower Then
						mydebug.message("a", "pin.only found " & x & " lower case characters")
						sMessage = "Pin must include " & envm.iPinLower & " lower case characters"
						Call helpdesk()
						Exit Sub
					End If
				End If

				' LOOK FOR RAISING/FALLING/SAME SEQUENCE IN PIN
				x = 0
				' As with the passcode, a PIN is refused only when all iPinLength-1 pairs follow
				' one rule. With a length of 4, "abcd" gives 3 rising pairs and is refused.
				For iPinPos = 0 To envm.iPinLength - 2
					Char1 = sPin.Substring(iPinPos, 1)
					Char2 = sPin.Substring(iPinPos + 1, 1)
					mydebug.message("a", "pin.checking " & Char1 & " and " & Char2 & " for raising sequence")
					If (Asc(Char1) + 1) = Asc(Char2) Then
						mydebug.message( "a", "pin.raising sequence found")
						x = x + 1
					End If
				Next

				If x = envm.iPinLength - 1 Then
					mydebug.message("a", "pin.pin must not be raising sequence")
					sMessage = "Pin must not be a raising sequence, this is too weak"
					Call helpdesk()
					Exit Sub
				End If

				x = 0
				For iPinPos = 0 To envm.iPinLength - 2
					Char1 = sPin.Substring(iPinPos, 1)
					Char2 = sPin.Substring(iPinPos + 1, 1)
					mydebug.message("a", "pin.checking " & Char1 & " and " & Char2 & " for falling sequence")
					If Asc(Char1) = Asc(Char2) + 1 Then
						mydebug.message( "a", "pin.falling sequence found")
						x = x + 1
					End If
				Next

				If x = envm.iPinLength - 1 Then
					mydebug.message("a", "pin.pin must not be a falling sequence")
					sMessage = "Pin must not be a falling sequence, this is too weak"
					Call helpdesk()
					Exit Sub
				End If

				x = 0
				For iPinPos = 0 To envm.iPinLength - 2
					Char1 = sPin.Substring(iPinPos, 1)
					Char2 = sPin.Substring(iPinPos + 1, 1)
					mydebug.message("a", "pin.checking " & Char1 & " and " & Char2 & " for the same")
					If Asc(Char1) = Asc(Char2) Then
						mydebug.message( "a", "pin.same sequence found")
						x = x + 1
					End If
				Next

				If x = envm.iPinLength - 1 Then
					mydebug.message( "a", "pin.pin must not use all the same characters")
					sMessage = "Pin must not use all the same characters, this is too weak"
					Call helpdesk()
					Exit Sub
				End If

				admin.sPin = sPin
				mydebug.message("a", "update.PIN updated")
				log.Add(log.MessageType.Information, sUserIDFQ, "PIN Changed", log.AlertType.HelpDesk)
				bModified = True

			Else
				'GENERATE TOKENPIN SO NOT ALLOWED HAS TO CHANGE IT
			End If
		End If

		' Only edit the user or try to send success message if
		' we have made changes!
		If bModified = True Then
			' All changes collected above are written in one edituser call. On success
			' complete.htm is shown and the cookie is expired, which ends the session.
			retval = admin.edituser()
			If Left(retval, 2) <> "OK" Then
				mydebug.message( "a", "update.adminAPI returned error " & retval)
				sMessage = retval
				Call helpdesk()
				Exit Sub
			End If

			sHTML = secommon.GetMultiDomainTemplate(sTemplate, "complete.htm", sUserID)
            sHTML = secommon.SafeHTMLReplace(sHTML, "$HELPDESKDAY$", envm.iHelpdesk_Days_Between_logon)
            send_data(sHTML, True)
        Else
            mydebug.message( "a", "update.Nothing To Do!")
            ' Reached when nothing was changed at all, so the message says what the user must
            ' enter.
            If envm.bHelpdesk_Allow_Mobile = True Then
                sMessage = "You Must Enter a Passcode or a Different Mobile Number"
            Else
                sMessage = "You Must Enter a Passcode"
            End If
            Call helpdesk()
            Exit Sub

        End If
        Exit Sub
        
L0:
        If Err.Number <> 0 Then
            mydebug.message( "a", "update.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
    End Sub
    Private Sub helpdesk()
        On Error GoTo L0
        Dim i As Integer
        Dim sDropDown As String

        ' Renders the update form with the current sMessage, so validation failures in update
        ' reappear here with their text.
        sHTML = secommon.GetMultiDomainTemplate(sTemplate, "helpdesk.htm", sUserID)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", sMessage)
        sHTML = secommon.SafeHTMLReplace(sHTML, "$DOMAIN$", sDomainNumber)
        mydebug.message( "a", "helpdesk.Replacing DOMAIN with " & sDomainNumber)

        sDropDown = ""
        ' Offers day counts from 2 up to iHelpdesk_Tmpcode_Max. A maximum of 5 gives options 2, 3,
        ' 4 and 5, and a maximum below 2 gives none.
        For i = 2 To envm.iHelpdesk_Tmpcode_Max
            sDropDown = sDropDown & "<OPTION value=""" & i & """>" & i & "</OPTION>" & Chr(13) & Chr(10)
        Next

        sHTML = Replace(sHTML, "$TMPCODEDAYS$", sDropDown)
        admin.sDomainNumber = sDomainNumber
        If envm.bHelpdesk_Allow_Mobile = True Then
            Dim sHTMLmobile As String
            sHTMLmobile = secommon.GetMultiDomainTemplate(sTemplate, "mobile.htm", sUserID)
            ' listuser fills admin.sMobile and admin.sEmail for the stored DN so the form shows
            ' the current values. It runs once for each section that is shown.
            admin.listuser(sDN)
            sHTMLmobile = secommon.SafeHTMLReplace(sHTMLmobile, "$MOBILE$", admin.sMobile)
            sHTML = Replace(sHTML, "$MOBILE$", sHTMLmobile)
        Else
            sHTML = Replace(sHTML, "$MOBILE$", "")
        End If


        If envm.bHelpdesk_Allow_Email = True Then
            Dim sHTMLemail As String
            sHTMLemail = secommon.GetMultiDomainTemplate(sTemplate, "email.htm", sUserID)
            admin.listuser(sDN)
            sHTMLemail = secommon.SafeHTMLReplace(sHTMLemail, "$EMAIL$", admin.sEmail)
            sHTML = Replace(sHTML, "$EMAIL$", sHTMLemail)
        Else
            sHTML = Replace(sHTML, "$EMAIL$", "")
        End If

        ' The PIN section appears only for a LORVILIN PIN source, the same rule that update
        ' applies.
        If envm.bHelpdesk_Allow_Pin = True And envm.sPinSource = "LORVILIN" Then
            Dim sHTMLpin As String
            sHTMLpin = secommon.GetMultiDomainTemplate(sTemplate, "pin.htm", sUserID)
            sHTML = Replace(sHTML, "$PIN$", sHTMLpin)

        Else
            sHTML = Replace(sHTML, "$PIN$", "")
        End If

        ' The TmpNotLost placeholder is removed together with the space before it.
        sHTML = Replace(sHTML, " $TMPNOTLOST$", "")

        ' bSecretQuestionOK True makes send_data write a cookie whose answer flag is True, so
        ' later requests skip the secret question.
        send_data(sHTML, False, True)
        Exit Sub
L0:
        If Err.Number <> 0 Then
            mydebug.message( "a", "helpdesk.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
    End Sub
    Private Sub SetupUserIDFQ()
        On Error GoTo L0
        Dim sDefaultDomain As String

        ' Builds user@domain using the name of sDomainNumber's domain. "CORP\jo" gives "jo@" plus
        ' that name, "jo@other" is kept as typed, and "jo" gets "@" plus that name.
        sDefaultDomain = seldap.getdomainname(sDomainNumber)

        If InStr(sUserID, "\") > 0 Then
            sUserIDFQ = Mid(sUserID, InStr(sUserID, "\") + 1) & "@" & sDefaultDomain
        ElseIf InStr(sUserID, "@") > 0 Then
            sUserIDFQ = sUserID
        Else
            sUserIDFQ = sUserID & "@" & sDefaultDomain
        End If
        mydebug.message("a", "helpdesk.SetupUserIDFQ.UserIDFQ=" & sUserIDFQ)
        Exit Sub
L0:
        If Err.Number <> 0 Then
            mydebug.message( "a", "helpdesk.SetupUserIDFQ.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the user's DN when the login and the helpdesk rules pass. Every other outcome
    ''' returns "False" after a page has been sent.
    ''' </summary>
    Private Function authenticate(ByVal sPost As String) As String
        On Error GoTo L3
        Dim Value As String
        Dim aValues() As String
        Dim sPasscode As String = ""
        Dim sStep As String = ""
        Dim retval As String
        Dim auth As auth
        Dim chr As Char
        Dim bDenied As Boolean = False
        authenticate = "False"

        ' An empty POST means a first visit: the user ID form is sent and any old cookie is
        ' expired.
        If sPost.Length = 0 Then
            mydebug.message("a", "authenticate.first authenticate phase, sending auth.htm")
            sHTML = secommon.GetMultiDomainTemplate(sTemplate, "\auth.htm", sUserID)
            send_data(sHTML, True)
            Return "False"
        End If

		' The user ID is cleared so that a value left over from the cookie is never used for a
		' fresh login.
		sUserID = ""

		' Let's Deal With the Query String!

        If sPost.Length > 0 Then
            ' A body without "&" is still treated as a single name=value pair.
            If InStr(sPost, "&") > 0 Then
                'more than one QueryString
                mydebug.message( "a", "authenticate.Splitting POST data by &")
                aValues = Split(sPost, "&")
            Else
                'one queryString
                mydebug.message("a", "authenticate.Setting Array To One Item")
                ReDim aValues(0)
                aValues(0) = sPost
            End If
            For Each Value In aValues
                If Value = "" Or Value = " " Then
                Else
                    If Left(Value, InStr(Value, "=") - 1) = "userid" Then
                        sUserID = Mid(Value, InStr(Value, "=") + 1)
                        sUserID = seURLDecode(sUserID)
                    End If
                    If Left(Value, InStr(Value, "=") - 1) = "step" Then
                        sStep = Mid(Value, InStr(Value, "=") + 1)
                    End If
                    If Left(Value, InStr(Value, "=") - 1) = "PASSWORD" Then
                        sPassword = Mid(Value, InStr(Value, "=") + 1)
                        sPassword = seURLDecode(sPassword)
                    End If
                    If Left(Value, InStr(Value, "=") - 1) = "PASSCODE" Then
                        sPasscode = Mid(Value, InStr(Value, "=") + 1)
                        sPasscode = seURLDecode(sPasscode)
                    End If
                End If
            Next
        End If

        ' We Have The Username, Password and Passcode

        mydebug.message("a", "authenticate.UserID=" & sUserID)
		mydebug.message("a", "authenticate.Step=" & sStep)
		mydebug.message("a", "authenticate.Password Length=" & Len(sPassword))
        mydebug.message("a", "authenticate.Passcode Length=" & Len(sPasscode))

        ' No Username!
        If sUserID = "" Then
            ' Every refusal below falls through the End If to AccessDenied, which sends the denial
            ' page with whatever sMessage holds.
            mydebug.message("a", "authenticate.No UserID Entered")
            log.Add(log.MessageType.Warning, "", "No UserID Entered", log.AlertType.None)
            sMessage = "UserID Required"
        ElseIf sUserID.Length > 50 Then
            mydebug.message("a", "authenticate.userID too long, max is 50")
            log.Add(log.MessageType.AccessDeniad, "", "UserID is too long maximum is 50", log.AlertType.None)
            sUserID = ""
        Else
            ' Any character listed in env.sUserIDMustNotInclude refuses the user ID before it
            ' reaches the directory.
            For Each chr In env.sUserIDMustNotInclude
                If InStr(sUserID, chr) > 0 Then
                    mydebug.message("a", "auth.auth.userID must not contain " & chr)
                    log.Add(log.MessageType.AccessDeniad, "", "UserID must not contain " & chr, log.AlertType.None)
                    sUserID = ""
                    GoTo AccessDenied
                End If
            Next
            auth = New auth(envm)
            ' The domain is derived from the user ID, and its settings are loaded before any
            ' helpdesk option is read.
            sDomainNumber = auth.getusersdomain(sUserID, "1")
            envm.getconfig(sDomainNumber)
            SetupUserIDFQ()

			If envm.bHelpdesk_Enabled = False Then
				mydebug.message( "a", "authenticate.Helpdesk Disabled")
				sMessage = "Helpdesk is Disabled"
			ElseIf sStep = "1" Then
				' Step 1 answers with the second form, which asks for a password or PIN and a
				' passcode only as the domain's settings require. It then returns without checking
				' anything.
				sHTML = secommon.GetMultiDomainTemplate(sTemplate, "\auth2.htm", sUserID)
				sHTML = secommon.SafeHTMLReplace(sHTML, "$USERID$", sUserID)

				' No password prompt appears when PIN editing is allowed or no password is
				' required. The same test decides below whether a password is checked.
				If envm.bHelpdesk_Allow_Pin = True Or envm.bHelpdesk_Require_Password = False Then
					sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPTPASSWORD$", "")
				Else
					sHTML = Replace(sHTML, "$PROMPTPASSWORD$", sHTMLPassword)
					If envm.sPinSource = "WINDOWS" Then
						sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPT$", "Password:")
					Else
						sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPT$", "LorviLin Pin:")
					End If
				End If

				If envm.bHelpdesk_Require_Passcode = False Then
					sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPTPASSCODE$", "")
				Else
					sHTML = Replace(sHTML, "$PROMPTPASSCODE$", sHTMLPasscode)
				End If

				send_data(sHTML, True)
				authenticate = "False"
				Exit Function
			ElseIf sPassword.Length > 20 Then
				' Passwords over 20 characters are refused without any directory call.
				mydebug.message("a", "authenticate.password too long, max is 20")
				log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Password is too long maximum is 20", log.AlertType.None)
				sPasscode = ""
			Else
				seldap.sDomainNumber = sDomainNumber
				If seldap.remoteldap(sDomainNumber) = False Then
					sMessage = "Error Setting Up Multi-Domain For Authentication, Check LorviLin Log"
				Else
					seldap.sUserID = sUserID
					' The code treats the first character of the returned record as a status
					' digit; anything other than 0 to 5 is an unknown user. sDN is then taken from
					' seldap.
					Dim sLdapInfo As String = seldap.getldapuser()
					sDN = seldap.sDN

					If Left(sLdapInfo, 1) <> "1" AndAlso Left(sLdapInfo, 1) <> "0" AndAlso Left(sLdapInfo, 1) <> "2" AndAlso Left(sLdapInfo, 1) <> "3" AndAlso Left(sLdapInfo, 1) <> "4" AndAlso Left(sLdapInfo, 1) <> "5" Then
						'LorviLin is disabled or this user is unknown to the system
						mydebug.message("a", "authenticate.Unknown User")
						log.Add(log.MessageType.Information, sUserID, "Unknown User", log.AlertType.None)
					Else
						If envm.bHelpdesk_Require_Passcode = False Then
							'skip passcode check as each auth method below needs it just log user in if not required
						Else
							auth.sPinSource = "NONE"
							auth.sDefaultDomain = seldap.getdomainname(sDomainNumber)
							auth.sUserID = sUserID
							auth.sPasscode = sPasscode
							auth.bDebug = mydebug.bDebug
							auth.log_CallingProcess = log.CallingProcess
                            auth.sInstallDir = "..\"
                            ' auth.Authenticate is called with PIN source NONE and the typed
                            ' passcode. Any reply not beginning with "OK,AUTHOK" counts as a
                            ' failure and raises the failed count.
                            retval = auth.Authenticate()
							If Left(retval, 9) <> "OK,AUTHOK" Then
								' Invalid Passcode
								log.Add(log.MessageType.Information, sUserIDFQ, "Access Denied", log.AlertType.None)
								failedcount(sUserID)

								' Reject The User
								GoTo AccessDenied
							Else
								' The Passcode Is OK!
								mydebug.message("a", "authenticate.Passcode OK")
								' checklastauth returns True when the helpdesk was used less than
								' iHelpdesk_Days_Between_logon days ago, and that refuses this
								' visit.
								If checklastauth(sDN) = True Then
									log.Add(log.MessageType.Information, sUserIDFQ, "Access Denied Help Desk Has Already Been Used Within The Allowed Period", log.AlertType.None)
									sMessage = "You can only use this help desk once every " & secommon.webdisplay(envm.iHelpdesk_Days_Between_logon) & " days <br />"
									sMessage = sMessage & "You last used the help desk on the " & secommon.webdisplay(tLastAuthDate.Date)
									GoTo AccessDenied
								End If
							End If
						End If 'bHelpdesk_Require_Passcode

						If envm.bHelpdesk_Allow_Pin = True Or envm.bHelpdesk_Require_Password = False Then
							'skip password check
						ElseIf envm.sPinSource = "WINDOWS" And seldap.sLdapType <> "ADAM" Then
							' Check The Windows Password
							retval = seldap.authldapuser(sPassword)
							' The directory must answer OK for the Windows password. The account
							' must then have status 1, or status 2 when ICE is enabled.
							If Left(retval, 2) = "OK" Then
								mydebug.message("a", "authenticate.Password OK")
								If Left(sLdapInfo, 1) <> "1" And (Not (Left(sLdapInfo, 1) = "2" And bIceEnabled)) Then
									' Disabled User
									mydebug.message("a", "authenticate.User Disabled")
									log.Add(log.MessageType.Information, sUserIDFQ, "User Disabled", log.AlertType.None)
									sMessage = "Your Account Is Disabled, Contact Your Administrator"
									GoTo AccessDenied
								Else

									' Reject The User
									mydebug.message( "a", "authenticate.Sending Access-Reject")
									If checklastauth(sDN) = True Then
										log.Add(log.MessageType.Information, sUserIDFQ, "Access Denied Help Desk Has Already Been Used Within The Allowed Period", log.AlertType.None)
										sMessage = "You can only use this help desk once every " & secommon.webdisplay(envm.iHelpdesk_Days_Between_logon) & " days <br />"
										sMessage = sMessage & "You last used the help desk on the " & secommon.webdisplay(tLastAuthDate.Date)
										GoTo AccessDenied
									Else
										'OK Continue										
									End If
								End If
							Else
								log.Add(log.MessageType.Information, sUserIDFQ, "Access Denied", log.AlertType.None)
								failedcount(sUserID)
								GoTo AccessDenied
							End If
						ElseIf envm.sPinSource = "LORVILIN" Or seldap.sLdapType = "ADAM" Then
							' Check The Passcode
							If sLdapInfo.Substring(2, envm.iPinLength) = sPassword Then
								' For a LORVILIN source or an ADAM directory, the PIN is the
								' iPinLength characters starting at index 2 of the stored record.
								' Here the PIN matched; statuses 1, 2 and 4 count as active.
								mydebug.message("a", "authenticate.Pin OK")
								If Left(sLdapInfo, 1) <> "1" And Left(sLdapInfo, 1) <> "2" And Left(sLdapInfo, 1) <> "4" Then
									' Disabled User
									mydebug.message("a", "authenticate.User Disabled")
									log.Add(log.MessageType.Information, sUserIDFQ, "User Disabled", log.AlertType.None)
									sMessage = "Your Account Is Disabled, Contact Your Administrator"
									GoTo AccessDenied
								End If
								If checklastauth(sDN) = True Then
									log.Add(log.MessageType.Information, sUserIDFQ, "Access Denied Help Desk Has Already Been Used Within The Allowed Period", log.AlertType.None)
									sMessage = "You Can Only Use This HelpDesk Once every " & secommon.webdisplay(envm.iHelpdesk_Days_Between_logon) & " Days <br />"
									sMessage = sMessage & "You Last Used the Helpdesk on the " & secommon.webdisplay(tLastAuthDate.Date)
									GoTo AccessDenied
								End If
							Else
								log.Add(log.MessageType.Information, sUserIDFQ, "Access Denied", log.AlertType.None)
								failedcount(sUserID)
								GoTo AccessDenied
							End If
						Else
							'PIN source is not supported
							log.Add(log.MessageType.Information, sUserIDFQ, "PIN Souces " & envm.sPinSource & " is not supported in helpdesk", log.AlertType.None)
							GoTo AccessDenied
						End If

						If envm.bHelpdesk_Require_SecretQuestion = True Then
							' With a secret question, the question page goes out with a cookie
							' whose answer flag is False. check_cookie then returns
							' SE_CHECK_ANSWER on the next request, and checkanswer handles the
							' reply.
							sHTML = secommon.GetMultiDomainTemplate(sTemplate, "\secretquestion.htm", sUserID)
							If getquestion(sDN) = False Then
								GoTo AccessDenied
							Else
								sHTML = secommon.SafeHTMLReplace(sHTML, "$QUESTION$", sQuestion)
								sHTML = secommon.SafeHTMLReplace(sHTML, "$DOMAIN$", sDomainNumber)
								send_data(sHTML)
								Return "False"
							End If
						Else
							' Without a secret question, this visit is recorded as the latest use
							' and the DN goes back to Main, which then shows the helpdesk form.
							updatectrl(sDN)
							Return sDN
						End If
					End If
				End If
			End If
		End If
' Every refusal ends here. The denial page repeats the login prompts configured for the domain,
' and the cookie is expired.
AccessDenied:
		bDenied = True
		sHTML = secommon.GetMultiDomainTemplate(sTemplate, "accessdenied.htm", sUserID)
		sHTML = secommon.SafeHTMLReplace(sHTML, "$USERID$", sUserID)
		If envm.bHelpdesk_Allow_Pin = True Or envm.bHelpdesk_Require_Password = False Then
			sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPTPASSWORD$", "")
		Else
			sHTML = Replace(sHTML, "$PROMPTPASSWORD$", sHTMLPassword)
			If envm.sPinSource = "WINDOWS" Then
				sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPT$", "Windows Password:")
			Else
				sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPT$", "LorviLin Pin:")
			End If
		End If
		If envm.bHelpdesk_Require_Passcode = False Then
			sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPTPASSCODE$", "")
		Else
			sHTML = Replace(sHTML, "$PROMPTPASSCODE$", sHTMLPasscode)
		End If

		' $MESSAGE$ is filled with plain Replace, so sMessage may carry markup such as the <br />
		' in the once-per-period message.
		sHTML = Replace(sHTML, "$MESSAGE$", sMessage)
		send_data(sHTML, True)

L3:
		' An error before the denial page jumps to that page. An error while sending it resumes at
		' the next statement, so the handler does not loop.
		If Err.Number <> 0 Then
			mydebug.message( "a", "authenticate.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			If bDenied Then
				Resume Next
			Else
				Resume AccessDenied
			End If
		End If


	End Function
	''' <summary>
	''' Loads sQuestion and sAnswer for sDn and returns True. On any failure it returns False,
	''' possibly with sMessage set.
	''' </summary>
	Private Function getquestion(ByVal sDn As String) As Boolean
		On Error GoTo L0
		Dim sDataControl As String
		Dim iQuestionControlLoc As Integer
		Dim iSpace As Integer
		Dim sAnswerData As String
		Dim sData As String
		Dim Questions() As String
		Dim retval As String
		Dim tempiq As Short

		getquestion = False

		' possible return values
		'NO_PROPERTY 
		'BAD 
		'USER_ATTRIBUTE_NULL

		retval = seldap.getonepropertymulti(sDn, seldap.sLdapAttribute2, 3, True)

		' Value 3 of sLdapAttribute2 is the control data: six date digits, as updatectrl writes
		' them, followed by a digit naming which value holds the current question.
		If retval <> "OK" Then
			mydebug.message("a", "getquestion.getonepropertymulti returned " & retval)
			log.Add(log.MessageType.Warning, sUserIDFQ, retval, log.AlertType.None)
			Exit Function
		End If

        sDataControl = seldap.LDAPValue
        mydebug.message("a", "getquestion.Question control=" & sDataControl)

        If sDataControl = "" Then
            ' the user hasnt enrolled properly as they dont have the control info
            ' dont check for bkupcred2 as that is not done during enrol
            ' the user must now redo enrolment
            mydebug.message("a", "getquestion.user has no enrol control data")
            log.Add(log.MessageType.Warning, sUserIDFQ, "User Has Not Answered Secret Questions and Must First Enrol", log.AlertType.None)
            sMessage = "You Must First Enrol And Answer Your Secret Questions <BR> Contact Your Administrator"
            Exit Function
		End If

		' When three questions are enabled, value 6 must also be filled, or the user is sent back
		' to enrol.
		If envm.bEnrolThreeSecretQuestions = True Then
			seldap.LDAPValue = ""
			retval = seldap.getonepropertymulti(sDn, seldap.sLdapAttribute2, 6, True)
			If retval <> "OK" Then
				mydebug.message("a", "getquestion.getonepropertymulti returned " & retval)
				log.Add(log.MessageType.Warning, sUserIDFQ, retval, log.AlertType.None)
				Exit Function
			End If
			If seldap.LDAPValue = "" Then
				' the user hasnt enrolled properly as they dont have the control info
				' dont check for bkupcred2 as that is not done during enrol
				' the user must now redo enrolment
				mydebug.message( "a", "getquestion.user has no answer for secret question 3")
				log.Add(log.MessageType.Warning, sUserIDFQ, "User Has Not Answered Secret Question Number Three and Must Re-Enrol", log.AlertType.None)
				sMessage = "You Must First Enrol And Answer Your Third Secret Question <BR> Contact Your Administrator"
				Exit Function
			End If
		End If

		' Index 6 of the control data selects the value to read; updatectrl keeps it at 4, 5 or 6.
		iQuestionControlLoc = sDataControl.Substring(6, 1)
		mydebug.message( "a", "getquestion.current question location is SE" & iQuestionControlLoc)

		tempiq = iQuestionControlLoc
		retval = seldap.getonepropertymulti(sDn, seldap.sLdapAttribute2, tempiq, True)
		iQuestionControlLoc = tempiq

		If retval <> "OK" Then
			mydebug.message( "a", "getquestion.getonepropertymulti returned " & retval)
			log.Add(log.MessageType.Warning, sUserIDFQ, retval, log.AlertType.None)
			Exit Function
		End If

		sAnswerData = seldap.LDAPValue
		mydebug.message( "a", "getquestion.current answer data length=" & Len(sAnswerData))

		iSpace = sAnswerData.Substring(0, 1)
		sAnswer = sAnswerData.Substring(1)
		sData = getfile(sEnrolTemplateDir & "questions.txt")
		Questions = Split(sData, vbCrLf)
		sQuestion = Questions(iSpace - 1)
		getquestion = True
		Exit Function
L0:
		If Err.Number <> 0 Then
			mydebug.message( "a", "getquestion.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			Resume Next
		End If
	End Function
	''' <summary>
	''' Returns True when the posted ANSWER matches the stored answer. When it returns False, the
	''' denial page has already been sent.
	''' </summary>
	Private Function checkanswer(ByVal sPost As String) As Boolean
		On Error GoTo L1
		Dim Value As String
		Dim aValues() As String
		Dim sUserAnswer As String = ""
		Dim bDenied As Boolean = False
		' Cleared so the denial page carries no earlier message unless getquestion sets one.
		sMessage = ""

		' Let's Deal With the Query String!
		If sPost.Length > 0 And InStr(sPost, "&") > 0 Then
			' Fields are read only when the body has more than one pair. DOMAIN picks the domain,
			' and the user comes from the cookie through sUserID.
			aValues = Split(sPost, "&")
			For Each Value In aValues
				If Value = "" Or Value = " " Then
				Else
					If Left(Value, InStr(Value, "=") - 1) = "DOMAIN" Then
						sDomainNumber = Mid(Value, InStr(Value, "=") + 1)
					End If
					' no need to get USERID as this is already set from cookie
					If Left(Value, InStr(Value, "=") - 1) = "ANSWER" Then
						sUserAnswer = Mid(Value, InStr(Value, "=") + 1)
						sUserAnswer = seURLDecode(sUserAnswer)
					End If
				End If
			Next
		End If

		mydebug.message("a", "checkanswer.Domain Number=" & sDomainNumber)
		mydebug.message("a", "checkanswer.Entered Answer Length=" & Len(sUserAnswer))

		' The directory and settings must be set up for the posted domain before the DN and the
		' question can be read.
		If seldap.remoteldap(sDomainNumber) = False Then
			mydebug.message("a", "checkanswer.error setting up multi-domain")
			GoTo L0
		End If

		envm.getconfig(sDomainNumber)

		admin.sDomainNumber = sDomainNumber
		SetupUserIDFQ()

		sDN = ""
		sDN = admin.getdn(sUserID)

		mydebug.message("a", "checkanswer.DN=" & sDN)

		If getquestion(sDN) = False Then GoTo L0

		mydebug.message("a", "checkanswer.Stored Answer Length=" & Len(sAnswer))

		If sAnswer = "" Then
			mydebug.message("a", "checkanswer.failed to get stored answer")
		ElseIf sAnswer.Length < 3 Then
			' A missing stored answer, or one shorter than 3 characters, is never accepted.
			mydebug.message("a", "checkanswer.stored answer is smaller that 3 char's this is not allowed")
		Else

			' The answer is compared without regard to case, so "Blue" matches "blue".
			If sUserAnswer.ToLower = sAnswer.ToLower Then
				' answer OK

				checkanswer = True
				' Success clears the failed count and moves to the next question through
				' updatectrl, so the next visit asks a different one.
				resetfailedcount(sUserID)
				updatectrl(sDN)
				log.Add(log.MessageType.PasscodeOK, sUserIDFQ, "Emergency Helpdesk Access Accepted", log.AlertType.None)
				Exit Function
			End If
		End If
' Reached on any mismatch or lookup failure. The failed count rises and the cookie is expired.
L0:
		bDenied = True
		log.Add(log.MessageType.AccessDeniad, sUserIDFQ, "Access Denied Secret Answer Incorrect", log.AlertType.None)
		failedcount(sUserID)
		sHTML = secommon.GetMultiDomainTemplate(sTemplate, "accessdenied.htm", sUserID)
		sHTML = secommon.SafeHTMLReplace(sHTML, "$USERID$", sUserID)
		If envm.bHelpdesk_Allow_Pin = True Or envm.bHelpdesk_Require_Password = False Then
			sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPTPASSWORD$", "")
		Else
			sHTML = Replace(sHTML, "$PROMPTPASSWORD$", sHTMLPassword)
			If envm.sPinSource = "WINDOWS" Then
				sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPT$", "Password:")
			Else
				sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPT$", "LorviLin Pin:")
			End If
		End If
		If envm.bHelpdesk_Require_Passcode = False Then
			sHTML = secommon.SafeHTMLReplace(sHTML, "$PROMPTPASSCODE$", "")
		Else
			sHTML = Replace(sHTML, "$PROMPTPASSCODE$", sHTMLPasscode)
		End If

		sHTML = Replace(sHTML, "$MESSAGE$", sMessage)

		send_data(sHTML, True)
		Return False
L1:
		If Err.Number <> 0 Then
			mydebug.message( "a", "checkanswer.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			If bDenied Then
				Resume Next
			Else
				Resume L0
			End If
		End If
	End Function
	''' <summary>
	''' Raises the failed-login count kept in the user's stored record, and disables the account
	''' when the limit is reached.
	''' </summary>
	Private Sub failedcount(ByVal sUserID As String)
		On Error GoTo L0
		Dim sMinute As String
		Dim sLdapInfo As String
		Dim sData As String
		Dim iOldCount As Short

		seldap.sUserID = sUserID
		sLdapInfo = seldap.getldapuser()

		If sLdapInfo <> "" Then
			' Update The Failed Count
			iOldCount = Left(Mid(sLdapInfo, 11), 1)
			mydebug.message( "a", "failedcount.current count=" & iOldCount)
			iOldCount = iOldCount + 1
			' At the limit, a status of 1 becomes 0, which disables the account. The count is then
			' stored as the limit, capped at 9 to fit one digit; with a limit of 3, a count of 2
			' becomes 3 and the user is disabled.
			If iOldCount >= envm.iMaxFailedLogin Then
				If sLdapInfo.Substring(0, 1) = "1" Then
					mydebug.message("a", "failedcount.updateuser.Disable this user")
					log.Add(log.MessageType.Information, sUserIDFQ, "Too Many Failed Authentications User Disabled", log.AlertType.None)
					sLdapInfo = 0 & Mid(sLdapInfo, 2)
				End If
				If envm.iMaxFailedLogin > 9 Then
					iOldCount = 9
				Else
					iOldCount = envm.iMaxFailedLogin
				End If
			End If
			mydebug.message( "a", "failedcount.updateuser.Updating Failed Auth Count to " & iOldCount)
			sMinute = Left(sLdapInfo, 10)
			' The record is rebuilt around the new digit: its first 10 characters, then the count,
			' then everything from position 12 on.
			sLdapInfo = sMinute & iOldCount & Mid(sLdapInfo, 12)

			mydebug.message( "a", "failedcount.updateuser.Updating LDAP")
			' Encrpyt The Data
			sData = aes.EncryptASCII7(sLdapInfo, env.sKey)

			' Only the first 64 characters of the encrypted text are written with setldap.
			sData = Left(sData, 64)

			mydebug.message("a", "failedcount.updateuser.Encryped LDAP data=" & sData)
			seldap.setldap(sData)
			' Save It - Update AD
		End If
L0:
		If Err.Number <> 0 Then
			mydebug.message("a", "failedcount.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			Resume Next
		End If
	End Sub
	Private Sub resetfailedcount(ByVal sUserID As String)
		On Error GoTo L0
		Dim sMinute As String
		Dim sLdapInfo As String
		Dim sData As String

		seldap.sUserID = sUserID
		sLdapInfo = seldap.getldapuser()

		If sLdapInfo <> "" Then
			' Update The Failed Count

			mydebug.message("a", "resetfailedcount.updateuser.Resetting Failed Auth Count to 0")
			' Writes 0 into the same digit at index 10 that failedcount raises.
			sMinute = Left(sLdapInfo, 10)
			sLdapInfo = sMinute & 0 & Mid(sLdapInfo, 12)

			mydebug.message( "a", "resetfailedcount.updateuser.Updating LDAP")
			' Encrpyt The Data
			sData = aes.EncryptASCII7(sLdapInfo, env.sKey)

			sData = Left(sData, 64)

			mydebug.message("a", "resetfailedcount.updateuser.Encryped LDAP data=" & sData)
			seldap.setldap(sData)
			' Save It - Update AD
		End If
L0:
		If Err.Number <> 0 Then
			mydebug.message( "a", "resetfailedcount.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			Resume Next
		End If
	End Sub
	''' <summary>
	''' Returns True when the helpdesk was last used less than iHelpdesk_Days_Between_logon days
	''' ago, and sets tLastAuthDate for the refusal message.
	''' </summary>
	Private Function checklastauth(ByRef sDN As String) As Boolean
		On Error GoTo L0
		Dim sDataControl As String
		Dim tCurrentDateTime As DateTime
		Dim retval As String

		'possible retval values
		'NO_PROPERTY 
		'BAD 
		'USER_ATTRIBUTE_NULL

		retval = seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 3, True)

		' If the control value cannot be read, the function exits with its default of False, so
		' this check does not refuse.
		If retval <> "OK" Then
			mydebug.message("a", "checklastauth.getonepropertymulti returned " & retval)
			log.Add(log.MessageType.Warning, sUserIDFQ, retval, log.AlertType.None)
			Exit Function
		End If
		sDataControl = seldap.LDAPValue
		' A user with no control data gets "010100", which parses as day 1, month 1 of the year
		' 2000, far in the past.
		If sDataControl = "" Then
			sDataControl = "010100"
		End If

		tCurrentDateTime = Date.Now
		mydebug.message( "a", "checklastauth.Current Time=" & tCurrentDateTime.ToString)

		Dim tDateTime As Date
        Dim tOffsetDateTime As Date

		' The first six characters are read as ddmmyy, and the century is fixed by prefixing "20".
		tDateTime = New Date("20" & sDataControl.Substring(4, 2), sDataControl.Substring(2, 2), sDataControl.Substring(0, 2))
		tLastAuthDate = tDateTime
		mydebug.message( "a", "checklastauth.Last Login Date=" & tDateTime.ToString)
		'Add number of days specified by enterprise admin setting to the last login date
		tOffsetDateTime = tDateTime.AddDays(envm.iHelpdesk_Days_Between_logon)
		mydebug.message( "a", "checklastauth.Last Login Plus HelpdeskDaysBetweenLogon=" & tOffsetDateTime.ToString)

		'If the offset date is still in the future the helpdesk was used within the allowed period
		If tOffsetDateTime > tCurrentDateTime Then
			' The refusal lasts until the last use plus the configured days. With 30 days, a use
			' 29 days ago still refuses, and one 31 days ago does not.
			mydebug.message("a", "checklastauth.user has already used the helpdesk, returning True")
			checklastauth = True
		Else
			mydebug.message("a", "checklastauth.user has NOT used the helpdesk, returning False")
			checklastauth = False
		End If
L0:
		If Err.Number <> 0 Then
			mydebug.message("a", "checklastauth.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			Resume Next
		End If
	End Function
	''' <summary>
	''' Stamps today's date into the control data and moves on to the next secret question.
	''' </summary>
	Private Sub updatectrl(ByRef sDN As String)
		On Error GoTo L0
		Dim sData As String
		Dim tNow As Date
		Dim sMonth As String
		Dim sDay As String
		Dim iCtrl As Integer
		Dim sNewData As String
		Dim retval As String

		' possible return values
		'NO_PROPERTY 
		'BAD 
		'USER_ATTRIBUTE_NULL

		retval = seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 3, True)

		If retval <> "OK" Then
			mydebug.message("a", "updatectrl.getonepropertymulti returned " & retval)
			log.Add(log.MessageType.Warning, sUserIDFQ, retval, log.AlertType.None)
			Exit Sub
		End If

		sData = seldap.LDAPValue
		' A user who never enrolled secret questions has no control data, which stays empty.
		If sData = "" Then Exit Sub
		tNow = Date.Now
		sMonth = tNow.Month
		If sMonth < 10 Then
			sMonth = "0" & sMonth
		End If
		sDay = tNow.Day
		If sDay < 10 Then
			sDay = "0" & sDay
		End If
		' Builds ddmmyy with zero padding, so day 7 of month 3 gives "0703" followed by the last
		' two digits of the year.
		sDate = sDay & sMonth & tNow.Year.ToString.Substring(2, 2)

		mydebug.message( "a", "updatectrl.Date=" & sDate)

		iCtrl = sData.Substring(6, 1)
		mydebug.message( "a", "updatectrl.current question location is SE" & iCtrl)

		' The question moves from 4 to 5, from 5 to 6 only when three questions are enrolled, and
		' from anything else back to 4. Users with two questions therefore alternate between 4 and
		' 5.
		If iCtrl = 4 Then
			iCtrl = 5
		ElseIf iCtrl = 5 And envm.bEnrolThreeSecretQuestions = True Then
			iCtrl = 6
		Else
			iCtrl = 4
		End If

		' The new control value is seven characters: six date digits and the location digit that
		' getquestion reads at index 6.
		sNewData = sDate & iCtrl

		mydebug.message( "a", "updatectrl.Updated control data=" & sNewData)

		' The write targets seldap.sDN rather than the sDN argument, so seldap must already hold
		' this user's DN from an earlier lookup.
		retval = seldap.setonepropertymulti(seldap.sDN, seldap.sLdapAttribute2, 3, sNewData, True)

		If retval <> "OK" Then
			mydebug.message("a", "updatectrl.setonepropertymulti returned " & retval)
			log.Add(log.MessageType.Warning, sUserIDFQ, retval, log.AlertType.None)
		End If
L0:
		If Err.Number <> 0 Then
			mydebug.message("a", "updatectrl.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
			Resume Next
		End If
	End Sub
	''' <summary>
	''' Has no error handler, so a missing file raises the error to the caller's On Error handler.
	''' </summary>
	Private Function getfile(ByRef sFile As String) As String
		Dim r As System.IO.StreamReader
		r = New System.IO.StreamReader(sFile)
		Dim sHTML As String
		mydebug.message( "a", "getfile.opening file " & sFile)
		sHTML = r.ReadToEnd
		r.Close()
		Return sHTML
	End Function
	''' <summary>
	''' Every HTML page goes through here: a cookie header, the other headers and a blank line, then
	''' the body in env.sStringEncoding.
	''' </summary>
	Public Sub send_data(ByRef sHTML As String, Optional bDelCookie As Boolean = False, Optional bSecretQuestionOK As Boolean = False)
		Dim encoding As System.Text.Encoding
		' bDelCookie sends an already expired cookie for /sechelpdesk. Otherwise a fresh cookie is
		' written with bSecretQuestionOK as its answer flag, which restarts the inactivity timer.
		If bDelCookie = True Then
			mydebug.message("a", "send_data.deleting Cookie")
			Console.Write("Set-cookie: LorviLinHelpDesk= ; path=/sechelpdesk ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf)
		Else
			mydebug.message("a", "send_data.Updating Cookie")
			create_cookie(sUserID, bSecretQuestionOK)
		End If
		Console.Write("X-Frame-Options: SAMEORIGIN" & vbCrLf)
		Console.Write("Content-Type: text/html; charset=" & env.sStringEncoding & vbCrLf)
		Console.Write("Cache-Control: no-store, no-cache, must-revalidate" & vbCrLf & vbCrLf)
		encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
		Dim writer As New System.IO.StreamWriter(Console.OpenStandardOutput(), encoding)
		writer.Write(sHTML)
		' Closing the writer also closes standard output, so nothing may be written after
		' send_data.
		writer.Close()
	End Sub
	Private Sub Senderror(ByRef sError As String)
		On Error GoTo L0
		sHTML = secommon.GetMultiDomainTemplate(sTemplate, "\error.htm", sUserID)
		' The placeholder here is "<!$ERROR$>", unlike the $MESSAGE$ used by the other error
		' pages.
		sHTML = secommon.SafeHTMLReplace(sHTML, "<!$ERROR$>", sError)

		send_data(sHTML, False, True)
		Exit Sub
L0:
		If Err.Number <> 0 Then
			mydebug.message( "a", "Senderror.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Sub
	''' <summary>
	''' Returns "False" for a missing, short, expired, moved or altered cookie, and
	''' "SE_CHECK_ANSWER" when the secret answer is still owed. Otherwise it returns the URL-decoded
	''' user ID.
	''' </summary>
	Private Function check_cookie(ByVal sLorviLin As String, ByVal iInactive As Integer) As String
		On Error GoTo L0

		Dim sHash As String
		Dim Values() As String

		mydebug.message("a", "check_cookie.Running check_cookie Function")
		check_cookie = "False"
		If sLorviLin <> "" Then

			' Check The User Is Still Authenticated
			Values = Split(sLorviLin, ":")

			Dim sCookieUserID As String
			sCookieUserID = Values(0)

			' A valid cookie has six colon-separated fields: user ID, time as hhmmss, date as
			' ddmmyyyy, answer flag, client address and hash.
			If UBound(Values) = 5 Then

				Dim tCurrentDateTime As DateTime
				tCurrentDateTime = Date.Now
				mydebug.message( "a", "Check_cookie.Current Time=" & tCurrentDateTime.ToString)

				Dim tCookieDateTime As Date
				' The date and time fields are rebuilt into one value. Time "090500" with a
				' ddmmyyyy date gives 09:05:00 on that day.
				tCookieDateTime = New Date(Values(2).Substring(4, 4), Values(2).Substring(2, 2), Values(2).Substring(0, 2), Values(1).Substring(0, 2), Values(1).Substring(2, 2), Values(1).Substring(4, 2))

				mydebug.message( "a", "Check_cookie.Cookie Time=" & tCookieDateTime.ToString)


				'Add number of minutes specified by enterprise admin setting to CookieTime					
				Dim tOffsetDateTime As Date
				' The cookie expires iInactive minutes after it was written. Because create_cookie
				' stores seconds as 00, a cookie written at 09:05:40 with 5 minutes lasts until
				' 09:10:00.
				tOffsetDateTime = tCookieDateTime.AddMinutes(iInactive)

				mydebug.message( "a", "Check_cookie.Cookie Time Plus Timeout=" & tOffsetDateTime.ToString)

				'Now offset cookie time greater than current date/time then there are still minutes left before the
				'enterprise administrator time limit has been reached and the cookie has not expired
				If tCurrentDateTime < tOffsetDateTime Then
					mydebug.message("a", "Check_cookie.Session cookie hasn't timed out")

					' Check The IP Address of the user Is the same
					' At The Moment We Need To See Why The IP Doesnt Always Work
					mydebug.message("a", "Check_cookie.RemoteIP in cookie=" & secommon.seURLDecode(Values(4)))
					mydebug.message("a", "Check_cookie.RemoteIP from IIS=" & secommon.seURLDecode(sRemote_IP))
					mydebug.message("a", "Check_cookie.env.bSkipHostCheck=" & env.bSkipHostCheck)
					' The address field must equal the current URL-encoded address, unless
					' env.bSkipHostCheck is set.
					If Values(4) = sRemote_IP Or env.bSkipHostCheck = True Then
						' The IP Address Is OK
						mydebug.message("a", "Check_cookie.RemoteIP Address is OK")
						mydebug.message( "a", "Check_cookie.Data to ReHash=" & Values(0) & ":" & Values(1) & ":" & Values(2) & ":" & Values(3) & ":" & Values(4))
						' The hash covers the first five fields joined by colons plus env.sKey, so
						' a field changed without the key fails the match.
						sHash = oCrypt.HashSha1(Values(0) & ":" & Values(1) & ":" & Values(2) & ":" & Values(3) & ":" & Values(4) & env.sKey)
						mydebug.message("a", "Check_cookie.Rehash=" & sHash)
						If sHash = Values(5) Then
							mydebug.message("a", "Check_cookie.Hash checked out OK")
							' A good cookie sets sUserID, which update, helpdesk and the next
							' cookie all use.
							sUserID = Values(0)
							' An answer flag of "False" marks a user who still owes the secret
							' answer.
							If Values(3) = "False" Then
								check_cookie = "SE_CHECK_ANSWER"
							Else
								check_cookie = Values(0)
								check_cookie = seURLDecode(check_cookie)
							End If
						Else
							'its a bad cookie!
							mydebug.message( "a", "check_cookie.Hash failed!, cookie has been changed!")
							log.Add(log.MessageType.AccessDeniad, sCookieUserID, "LorviLin Cookie Has Been Tampered With!", log.AlertType.None)
							check_cookie = "False"
						End If
					Else
						mydebug.message("a", "Check_cookie.IP Address changed, cookie has been stolen!")
						log.Add(log.MessageType.AccessDeniad, sCookieUserID, "LorviLin Cookie Has Been Stolen!", log.AlertType.None)
						check_cookie = "False"
					End If
				Else ' tCurrentDateTime > tOffsetDateTime  'Cookie has expired				
					mydebug.message( "a", "check_cookie.Session cookie timed out!")
					log.Add(log.MessageType.AccessDeniad, sCookieUserID, "LorviLin Cookie Timed Out", log.AlertType.None)
					check_cookie = "False"
				End If
	        Else
	            mydebug.message( "a", "check_cookie.Cookie has been Truncated, there should be 4 fields")
	            log.Add(log.MessageType.AccessDeniad, sCookieUserID, "LorviLin Cookie Truncated", log.AlertType.None)
	            check_cookie = "False"

	        End If
		End If
		mydebug.message( "a", "check_cookie.Returning " & check_cookie)

		Exit Function
L0:
		If Err.Number <> 0 Then
			mydebug.message( "a", "check_cookie.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Function
	''' <summary>
	''' Writes a Set-cookie header for the signed LorviLinHelpDesk cookie that check_cookie
	''' verifies.
	''' </summary>
	Private Sub create_cookie(ByVal sUserID As String, ByVal bAnswerOK As Boolean)
		On Error GoTo L0
		Dim sCookieFields As String
		Dim sHash As String
		Dim t As DateTime
		Dim sTime As String
		Dim sDate As String
		Dim sHour As String
		Dim sMinute As String
		Dim sMonth As String
		Dim sDay As String
		Dim sEncCookie As String

		' With no user ID given, the user is taken from the old cookie value, up to its first
		' colon.
		If sUserID = "" Then
			mydebug.message( "a", "create_cookie.cookie=" & sCookie)
			If InStr(sCookie, ":") > 0 Then
				sUserID = Left(sCookie, InStr(sCookie, ":") - 1)
			End If
		End If

		sCookie = ""

		mydebug.message( "a", "create_cookie.UserID=" & sUserID)

		' Get Time in Hours and Minutes
		t = Date.Now
		sTime = ""
		sDate = ""
		sHour = t.Hour
		If sHour < 10 Then
			sHour = "0" & sHour
		End If
		sMinute = t.Minute
		If sMinute < 10 Then
			sMinute = "0" & sMinute
		End If
		' Seconds are always 00, so 9:05 gives "090500".
		sTime = sHour & sMinute & "00"
		mydebug.message( "a", "create_cookie.Time=" & sTime)

		' Get Date and Month (Year Will be current year for validity reasons)
		sMonth = t.Month
		If sMonth < 10 Then
			sMonth = "0" & sMonth
		End If
		sDay = t.Day
		If sDay < 10 Then
			sDay = "0" & sDay
		End If
		' The date is ddmmyyyy with a four-digit year, so day 7 of month 3 gives "0703" followed
		' by the year.
		sDate = sDay & sMonth & t.Year
		mydebug.message( "a", "create_cookie.Date=" & sDate)

		' bAnswerOK becomes "True" or "False", which check_cookie compares with "False".
		sCookieFields = sUserID & ":" & sTime & ":" & sDate & ":" & bAnswerOK & ":" & sRemote_IP
		mydebug.message( "a", "create_cookie.Cookie Data=" & sCookieFields)
		sHash = oCrypt.HashSha1(sCookieFields & env.sKey)
		' The hash is appended as a sixth field and the whole string is URL-encoded, so the colons
		' survive in the cookie value.
		sEncCookie = seURLEncode(sCookieFields & ":" & sHash)

		' Only an HTTPS value of exactly "off" drops the secure flag; an unset variable still adds
		' it.
		If Environ("HTTPS") = "off" Then
			sSecure = ""
		Else
			sSecure = " secure"
		End If

		sCookie = "LorviLinHelpDesk=" & sEncCookie & "; path=/sechelpdesk; HttpOnly; " & sSecure
		mydebug.message( "a", "create_cookie.Cookie=" & sCookie)
		Console.Write("Set-cookie:" & sCookie & vbCrLf)
L0:
		If Err.Number <> 0 Then
			mydebug.message( "a", "create_cookie.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Sub
	''' <summary>
	''' Formats a passcode, chooses an SMS or email text for it, and queues the text through
	''' secommon.writesmsid.
	''' </summary>
	Private Sub sendpasscodes(ByVal sPasscode As String, ByVal bOffline As Boolean, ByVal sMobile As String)

		On Error GoTo L0

		Dim sMessage As String
		Dim sSpacingChar As String
		Dim sTaxPasscode As String
		sSpacingChar = env.sPasscodeSpacingChar

		If sSpacingChar = "" Then
			sSpacingChar = " "
		End If
		' Spacing 2 groups a six-character passcode in pairs, so "123456" becomes "12 34 56" with
		' the default space. Spacing 1 separates every character, and any other value leaves the
		' passcode unchanged.
		If env.iPasscodeSpacing = 2 Then
			sPasscode = sPasscode.Substring(0, 2) & sSpacingChar & sPasscode.Substring(2, 2) & sSpacingChar & sPasscode.Substring(4, 2)
		ElseIf env.iPasscodeSpacing = 1 Then
			sPasscode = sPasscode.Substring(0, 1) & sSpacingChar & sPasscode.Substring(1, 1) & sSpacingChar & sPasscode.Substring(2, 1) & sSpacingChar & sPasscode.Substring(3, 1) & sSpacingChar & sPasscode.Substring(4, 1) & sSpacingChar & sPasscode.Substring(5, 1)
		End If

		sTaxPasscode = ""
		If bOffline = True Then
			' Offline mode also fetches the previous offline code, which fills $PASSCODE2$.
			sTaxPasscode = offlinecode(sDN, sPasscode)
		End If

		' Send The Passcode - look for raising/falling passcode as well as normal ones
		If bOffline = True Then
			' A destination starting with "EMAIL" selects the via-email templates.
			If Left(sMobile, 5) = "EMAIL" Then
				sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscodeviaemailoffline.txt", sUserID)
			Else
				sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscodeoffline.txt", sUserID)
			End If
		Else
			If Left(sMobile, 5) = "EMAIL" Then
				sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscodeviaemail.txt", sUserID)
			Else
				sMessage = secommon.GetMultiDomainTemplate(sTemplate, "smspasscode.txt", sUserID)
			End If

		End If

		sMessage = secommon.SafeHTMLReplace(sMessage, "$CUSTOMER$", env.sCustomerName)
		sMessage = secommon.SafeHTMLReplace(sMessage, "$PASSCODE$", sPasscode)
		sMessage = secommon.SafeHTMLReplace(sMessage, "$PASSCODE2$", sTaxPasscode)
		sMessage = secommon.SafeHTMLReplace(sMessage, "$USERID$", sUserID)

		Dim sToWrite As String
		' The queued job is four lines, FLAG, MOBILE_NUMBER, MESSAGE and SENDER, each name
		' followed by a space and its value.
		sToWrite = "FLAG AUTH" & vbCrLf
		sToWrite = sToWrite & "MOBILE_NUMBER " & sMobile & vbCrLf
		sToWrite = sToWrite & "MESSAGE " & sMessage & vbCrLf
		sToWrite = sToWrite & "SENDER " & sUserID & vbCrLf
		Dim fname As String
		fname = secommon.writesmsid(sToWrite)
		' writesmsid reports failure as "ERROR", which is only logged.
		If fname = "ERROR" Then
			mydebug.message( "a", "sendpasscodes.writesmsid returned ERROR")
		End If
L0:
		If Err.Number <> 0 Then
			mydebug.message("a", "sendpasscodes.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Sub
	''' <summary>
	''' Returns the offline code the user should currently hold, and stores the new passcode behind
	''' it.
	''' </summary>
	Private Function offlinecode(ByVal sDN As String, ByVal sNewPasscode As String) As String
		On Error GoTo L0
		mydebug.message("a", "main.offlinecode.calling getldap")
		Dim retval As String
		Dim sOfflineCode As String
		Dim sOfflineDate As String
		Dim sDate1 As String
		Dim sNewOfflineData As String
		Dim tNow As Date
		Dim sMonth As String
		Dim sDay As String
		Dim sHour As String
		Dim sMin As String
		Dim sNewDateTime As String
		Dim sNewPasscodeData As String

		' Value 0 of sLdapAttribute2 holds two ten-digit ddmmyyhhmm times, last login first and
		' last passcode sent second. Value 1 holds two six-character codes.
		retval = seldap.gettwopropertymulti(sDN, seldap.sLdapAttribute2, 0, False, 1, True)
		If Left(retval, 3) = "ERR" Then sOfflineCode = "UNKNOWN"
		sOfflineDate = seldap.LDAPValue
		sOfflineCode = seldap.LDAPValue2

		mydebug.message("a", "main.offlinecode.Dates=" & sOfflineDate)
		mydebug.message("a", "main.offlinecode.Passcodes Length=" & Len(sOfflineCode))

		If sOfflineDate <> "" Then

			' Ten zeros mean the time is unknown, and then no code is offered.
			If sOfflineDate.Substring(0, 10) = "0000000000" Then
				mydebug.message("a", "main.offlinecode.Last Login Time Unknown")
				sOfflineCode = "UNKNOWN"
			Else
				' Get The Last Time The User Logged In
				Dim sLastAuthTime As DateTime
				' The two-digit year is used as it stands, which is enough to compare the two
				' stored times with each other.
				sLastAuthTime = New Date(sOfflineDate.Substring(4, 2), sOfflineDate.Substring(2, 2), sOfflineDate.Substring(0, 2), sOfflineDate.Substring(6, 2), sOfflineDate.Substring(8, 2), 0)
				mydebug.message("a", "sendauthcode.Last Login Time=" & sLastAuthTime.ToString)

				If sOfflineDate.Substring(10, 10) = "0000000000" Then
					mydebug.message("a", "main.offlinecode.Last Sent Passcode Time Unknown")
					sOfflineCode = "UNKNOWN"
				Else

					' Get The Last Time The Tokencode Was Sent
					Dim sLastTokenTime As DateTime
					sLastTokenTime = New Date(sOfflineDate.Substring(14, 2), sOfflineDate.Substring(12, 2), sOfflineDate.Substring(10, 2), sOfflineDate.Substring(16, 2), sOfflineDate.Substring(18, 2), 0)
					mydebug.message("a", "adminAPI.offlinecode.Last Send Passcode Time=" & sLastTokenTime.ToString)
					mydebug.message("a", "adminAPI.offlinecode.Last Two Passcodes=" & sOfflineDate)

					' If the user logged in after the last send, they have moved on to the second
					' stored code; otherwise the first is still current. With codes "111111222222"
					' and a later login, "222222" is returned.
					If sLastAuthTime > sLastTokenTime Then sOfflineCode = sOfflineCode.Substring(6, 6) : mydebug.message("a", "adminAPI.offlinecode.user is upto date, using " & sOfflineCode) Else sOfflineCode = sOfflineCode.Substring(0, 6) : mydebug.message("a", "adminAPI.offlinecode.user is NOT up to date, using " & sOfflineCode)
					' "######" is the placeholder written for an unknown code.
					If sOfflineCode = "######" Then sOfflineCode = "UNKNOWN"
				End If
			End If
			sDate1 = sOfflineDate.Substring(0, 10)
		Else
			sOfflineCode = "UNKNOWN"
			sDate1 = "0000000000"

		End If
		mydebug.message("a", "main.offlinecode.Offline Code=" & sOfflineCode)

		' Now Construct The New Offline Date Details

		tNow = Date.UtcNow
		' The new send time is in UTC, formatted as ddmmyyhhmm, and the old login time is kept in
		' front of it.
		sMonth = tNow.Month.ToString

		If Len(sMonth) = 1 Then
			sMonth = "0" & sMonth
		End If
		sDay = tNow.Day.ToString
		If Len(sDay) = 1 Then
			sDay = "0" & sDay
		End If
		sHour = tNow.Hour.ToString
		If Len(sHour) = 1 Then
			sHour = "0" & sHour
		End If
		sMin = tNow.Minute.ToString
		If Len(sMin) = 1 Then
			sMin = "0" & sMin
		End If
		sNewDateTime = sDay & sMonth & Right(tNow.Year, 2) & sHour & sMin
		sNewOfflineData = sDate1 & sNewDateTime

		mydebug.message("a", "main.offlinecode.New Offline Date Info=" & sNewOfflineData)

		' The stored codes become the code returned here, or "######", followed by the new
		' passcode, which is second in the pair.
		sNewPasscodeData = sOfflineCode
		If sNewPasscodeData = "UNKNOWN" Then
			sNewPasscodeData = "######"
		End If

		mydebug.message("a", "main.offlinecode.New Offline Passcode Data Length=" & Len(sNewPasscodeData & sNewPasscode))
		seldap.settwopropertymulti(sDN, seldap.sLdapAttribute2, 0, sNewOfflineData, False, 1, sNewPasscodeData & sNewPasscode, True)

		Return sOfflineCode
L0:
		If Err.Number <> 0 Then
			mydebug.message("a", "main.offlinecode.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Function
	''' <summary>
	''' Decodes with the configured encoding, so "+" becomes a space.
	''' </summary>
	Function seURLDecode(ByRef StringToDecode As String) As String
		Dim encoding As System.Text.Encoding
		On Error GoTo L0
		encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
		seURLDecode = HttpUtility.UrlDecode(StringToDecode, encoding)
		Exit Function
L0:
		If Err.Number <> 0 Then
			mydebug.message("a", "seURLDecode.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Function
	''' <summary>
	''' Encodes with the configured encoding, turning spaces into "+" and colons into %3a.
	''' </summary>
	Public Function seURLEncode(ByRef StringToEncode As String) As String
		Dim encoding As System.Text.Encoding
		On Error GoTo L0
		encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
		seURLEncode = HttpUtility.UrlEncode(StringToEncode, encoding)
		Exit Function
L0:
		If Err.Number <> 0 Then
			mydebug.message("a", "seURLEncode.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Function
	''' <summary>
	''' Decrypts a license string and accepts it only when it has "D" at index 0, "P" at index 5 and
	''' "T" at index 8. Otherwise a fixed default string is returned.
	''' </summary>
	Private Function getlicinfo(ByVal sLicense As String) As String
		On Error GoTo L0

		Dim lickey As New key
		Dim lickey1, sdecrypted As String

		lickey1 = lickey.getkey("YOUR_LICENSE_KEY_SEED")
		sdecrypted = aes.DecryptASCII7(sLicense, lickey1)

		mydebug.message("a", "GetLicInfo.Decrypted License=" & sdecrypted)

		If sdecrypted.Substring(0, 1) <> "D" Or sdecrypted.Substring(5, 1) <> "P" Or sdecrypted.Substring(8, 1) <> "T" Then
			mydebug.message( "a", "adminAPI.GetLicInfo.Failed to decrypt correctly, returning default license D0100P00T1U10CunknownI0Z0END")
			getlicinfo = "D0100P10T1U10CunknownI0Z0END"
		Else
			getlicinfo = sdecrypted
		End If


		Exit Function
L0:

		If Err.Number <> 0 Then
			mydebug.message("a", "GetLicInfo.---------- WARNING ERROR " & Err.Description)
			Resume Next
		End If
	End Function
	''' <summary>
	''' Serves an embedded resource named by the filepath query field, with a long public cache
	''' time. An unknown path gets a 404 status and no body.
	''' </summary>
	Public Sub GetResource()
		Dim FilePath As String = ""
		FilePath = HttpUtility.ParseQueryString(sQueryString).Get("filepath")
		Dim resource As secommon.Resource = secommon.GetResource(FilePath)
		If resource Is Nothing Then
			Console.Write("Status: 404 Not Found" & vbCrLf & vbCrLf)
			Exit Sub
		End If

		Console.Write("Content-Type: " & resource.MimeType & vbCrLf)
		Console.Write("Cache-Control: public, max-age=3600000, post-check=3600000, pre-check=3600000" & vbCrLf)
		' Content-Length is the resource's byte count, and the bytes are copied raw to standard
		' output without any text encoding.
		Console.Write("Content-Length: " & resource.Data.Length & vbCrLf & vbCrLf)
		Dim stream2 As New System.IO.MemoryStream(resource.Data)
		Using stream1 As System.IO.Stream = Console.OpenStandardOutput()
			secommon.StreamCopy(stream1, stream2)
		End Using
	End Sub
End Module
