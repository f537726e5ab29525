Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web
Imports HtmlAgilityPack
Imports System.Runtime.InteropServices
Partial Module getmessage
	'global routines
	'global variable

	Private Sub goMAIL()
		On Error GoTo errorhandler
		' The nonce posted with the form must equal the nonce from the cookie; otherwise nothing
		' is processed.
		If sCookieNonce <> sNonce Then
			mydebug.message("a", "goDELETE.The posted nonce and cookie nonce did not match!")
			send_error("Error: Possible CSRF attack detected, please try again.")
			Exit Sub
		End If

		' This page refreshes immediately to the upload page. It is only sent when the attach
		' button was pressed.
		Dim sHTMLRedirect As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">" & vbCrLf
		sHTMLRedirect = sHTMLRedirect & "<html><head><title>LorviLin SecurMail</title>"
		sHTMLRedirect = sHTMLRedirect & "<meta http-equiv=""REFRESH"" content=""0;url=../secupload/upload.aspx"">" & "</HEAD><BODY></BODY></HTML>"


		mydebug.message("a", "goMAIL.----- Processing Action mail ------------")
		'Parse Command Line
		Dim arrArgs() As String = Split(sQueryString, "&")
		Dim idx As Long
		' The loop starts at index 1, so the first "&" segment of the query string is never
		' examined. Keys are matched by prefix only.
		For idx = 1 To UBound(arrArgs)
			mydebug.message("a", "update.Processing Query " & arrArgs(idx))
			' The "sender" parameter fills sRecipient and "recipient" fills sSender. Later steps
			' rely on this mapping, for example SENDER:sSender in the server headers.
			If Left(arrArgs(idx), 6) = "sender" Then
				sRecipient = Mid(arrArgs(idx), InStr(arrArgs(idx), "=") + 1)
				sRecipient = MyURLDecode(sRecipient)
				mydebug.message("a", "main.Recipient(Sender)=" & sRecipient)
			End If
			If Left(arrArgs(idx), 7) = "subject" Then
				sSubject = Mid(arrArgs(idx), InStr(arrArgs(idx), "=") + 1)
				sSubject = MyURLDecode(sSubject)
				mydebug.message("a", "main.Subject=" & sSubject)
			End If
			If Left(arrArgs(idx), 9) = "recipient" Then
				sSender = Mid(arrArgs(idx), InStr(arrArgs(idx), "=") + 1)
				sSender = MyURLDecode(sSender)
				mydebug.message("a", "main.Sender=" & sSender)
			End If
			If Left(arrArgs(idx), 4) = "body" Then
				sBody = Mid(arrArgs(idx), InStr(arrArgs(idx), "=") + 1)
				sBody = MyURLDecode(sBody)
				mydebug.message("a", "main.Body=" & sBody)
			End If

		Next

		' The posted form fields are used for Subject and Body only when the query string did not
		' supply them.
		Dim params As Specialized.NameValueCollection = HttpUtility.ParseQueryString(sPostData)

		If String.IsNullOrEmpty(sSubject) Then
			sSubject = params("Subject")
			mydebug.message("a", "main.Subject=" & sSubject)
		End If

		If String.IsNullOrEmpty(sBody) Then
			sBody = params("Body")
			mydebug.message("a", "main.Body=" & sBody)
		End If

		' The current message id is sLorviLin3 after its first colon; for example, "box42:1234"
		' gives 1234.
		sCurrentMessageID = Mid(sLorviLin3, InStr(sLorviLin3, ":") + 1)
		mydebug.message("a", "goMAIL.MessageID Of Current Message=" & sCurrentMessageID)
		If CheckID(sCurrentMessageID) = False Then
			On Error GoTo errorhandler
			Call message_missing(sCurrentMessageID)
			Exit Sub
		End If

		lReturn = aes.DecryptFile(sMessageDir & "\" & sCurrentMessageID & "\BODY", sMessageDir & "\" & sCurrentMessageID & "\BODYtmplorvilin", env.sKey)
		mydebug.message("a", "goMail.--- DecryptFile returned " & lReturn.ToString)
		' The original message body is appended after an <hr>, so the reply quotes it below the
		' new text.
		sBody = sBody & "<hr>" & getfile(sMessageDir & "\" & sCurrentMessageID & "\BODYtmplorvilin")
		secommon.WipeFile(sMessageDir & "\" & sCurrentMessageID & "\BODYtmplorvilin")


		'if sMessageIDReply is equal 0 then get it from the LorviLinReply
		'this is when reading on a mobile device where cookies are disabled but not reading on phone
		If sMessageIDReply = "" OrElse Not IsMessageSubDir(sMessageIDReply) Then
			sHTML = getfile(sHtmlDir & "\messageerror.htm")
			sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGEID$", "From Cookie LorviLinReply")
		Else

			'must have populated sMessageIDReply from cookie so we are chatting continuing chat
			Dim filename As String = env.sDirData & "\MESSAGES\" & sMessageIDReply & "\SUBJECT"
			Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
			' SUBJECT and BODY are opened for appending in the configured encoding, and each file
			' is passed to aes.EncryptFile as soon as it is closed.
			Dim writer As New System.IO.StreamWriter(filename, True, encoding)
			writer.Write(sSubject & vbCrLf)
			writer.Close()

			Call aes.EncryptFile(filename, env.sKey)

			filename = env.sDirData & "\MESSAGES\" & sMessageIDReply & "\BODY"
			writer = New System.IO.StreamWriter(filename, True, encoding)
			writer.Write(sBody & vbCrLf)
			writer.Close()
			Call aes.EncryptFile(filename, env.sKey)

			'now check to see if any attachments need to be encrypted
			mydebug.message("a", "goMAIL.sPostData=" & sPostData)
			' The attach button is recognised either from the raw text "AttachFile" in the post
			' data or from the image-button field AttachFile.x. In that case the reply is saved,
			' not sent.
			If InStr(sPostData, "AttachFile") > 0 Or (params IsNot Nothing AndAlso params("AttachFile.x") IsNot Nothing) Then
				mydebug.message("a", "goMAIL.========== Attach button pressed sending redirect to url ../secupload/upload.aspx")
				'we need to redirect back to the source we came from as the secure upload program will redirect back 
				'thus resetting any cookies (which will then be lost as the upload program uses a method=post
				sHTML = sHTMLRedirect
				sCookie = "LorviLinReply=" & sMessageIDReply
				mydebug.message("a", "goMAIL.Updating LorviLinReply Cookie with " & sCookie)
				Console.Write("Set-cookie:" & sCookie & "; path=/; " & sSecure & vbCrLf)

				'rewrite the cookie 
				create_cookie(sMailBoxID)
				send_data(sHTML)
				Exit Sub
			End If
			mydebug.message("a", "goMAIL.Setting up to send email")
			sHTML = getfile(sHtmlDir & "\mailsent.htm")
			' In hosted mode without SMTP, the reply goes through up to three POSTs to the control
			' server: GETINFO or GETID for a new message id, MOVE to transfer the reply folder to
			' it, then the final send. Each step runs only when the previous one returned status
			' OK and no "ERR" prefix.
			If env.bHostedService And env.sMailReply <> "SMTP" Then
				mydebug.message("a", "goMAIL.Sending Reply via SecurMail")
				mydebug.message("a", "goMAIL.Creating Object WinHTTPRequest")
				Dim http As New web

				mydebug.message("a", "goMAIL.WinHTTPRequest Version=5.1")

				mydebug.message("a", "goMAIL.Setting WinHTTPRequest Timeouts to 60 seconds")

				http.lTimeout = 60

				sGetinfo = ""

				If env.sMailReply = "STORE" Then
					mydebug.message("a", "goMAIL.sMailReply set to STORE, Requesting Recipient Address status")
					' STORE mode also sends the recipient list so the server can report address
					' status; the other modes ask only for an id.
					sHeader = "FLAG:GETINFO" & vbCrLf
					sHeader = sHeader & "VERSION:1.0" & vbCrLf
					sHeader = sHeader & "SENDER:" & StripLineBreaks(sSender) & vbCrLf
					sHeader = sHeader & "RECIPIENT_LIST:" & StripLineBreaks(sRecipient)
				Else
					mydebug.message("a", "goMAIL.sFlag NOT set to STORE, Requesting MessageID Only")
					sHeader = "FLAG:GETID" & vbCrLf
					sHeader = sHeader & "VERSION:1.0" & vbCrLf
					sHeader = sHeader & "SENDER:" & StripLineBreaks(sSender)
				End If

				http.sGetPost = "POST"
				http.sURL = env.sURLSecCtrl & "/dratavan.exe"
				http.sContentType = "text"
				sWebStatusText = ""
				iWebStatus = 0

				mydebug.message("a", "goMAIL.Connecting to " & env.sURLSecCtrl)

				mydebug.message("a", "goMAIL.Sending the following:" & vbCrLf & sHeader)
				http.sData = sHeader
				sGetinfo = http.send()


				If http.sStatus <> "OK" Then
					mydebug.message("a", "goMAIL.Error connecting to Secure Mail Server " & sWebStatusText)
					sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Error connecting to SecServer " & sWebStatusText)
				Else
					mydebug.message("a", "goMAIL.Webserver returned:" & sGetinfo)
					' Replies are comma-separated, and a first field of ERR means failure. A reply
					' with no comma makes Left receive -1, which raises an error and ends in
					' send_error.
					If Left(sGetinfo, InStr(sGetinfo, ",") - 1) = "ERR" Then
						mydebug.message("a", "goMAIL.Error, Secure Mail Server returned " & Mid(sGetinfo, InStr(sGetinfo, ",") + 1))
						sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Error, Secure Mail Server returned " & Mid(sGetinfo, InStr(sGetinfo, ",") + 1))
					Else
						mydebug.message("a", "goMAIL.Webserver returned:" & sGetinfo)
						' The new id is the third field in STORE mode and the second otherwise,
						' and it must be followed by a comma. For example, "OK,x,5678,..." gives
						' 5678 in STORE mode, and "OK,5678," gives 5678 for GETID.
						If env.sMailReply = "STORE" Then
							sTmp = Mid(sGetinfo, InStr(sGetinfo, ",") + 1)
							sTmp = Mid(sTmp, InStr(sTmp, ",") + 1)
							sMessageID2 = Left(sTmp, InStr(sTmp, ",") - 1)
						Else
							sTmp = Mid(sGetinfo, InStr(sGetinfo, ",") + 1)
							sMessageID2 = Left(sTmp, InStr(sTmp, ",") - 1)
						End If
						'now move all files from sMessageIDReply to sMessageID2
						mydebug.message("a", "goMAIL.MessageID Of reply=" & sMessageID2)

						mydebug.message("a", "goMAIL.Moving BODY and Attachments")
						sHeader = ""
						sHeader = "FLAG:MOVE" & vbCrLf
						sHeader = sHeader & "VERSION:1.0" & vbCrLf
						' GetFileName reduces the folder path to its last segment, which is the
						' reply id itself.
						sHeader = sHeader & "FROMMESSAGEID:" & System.IO.Path.GetFileName(env.sDirData & "\MESSAGES\" & sMessageIDReply) & vbCrLf
						sHeader = sHeader & "TOMESSAGEID:" & sMessageID2 & vbCrLf
						' HASH is computed over the exact header text built so far plus env.sKey,
						' so the lines above must not change after this point.
						sHeader = sHeader & "HASH:" & oCrypt.HashSha1(sHeader & env.sKey)



						sWebStatusText = "Connection Timed Out"
						iWebStatus = 0

						mydebug.message("a", "goMAIL.Connecting to Secure Mail WebServer")

						mydebug.message("a", "goMAIL.Sending the Following:" & vbCrLf & sHeader)

						http.sData = sHeader
						sGetinfo = http.send()
						If http.sStatus <> "OK" Then
							mydebug.message("a", "goMAIL.Error connecting to Secure Mail Server" & sWebStatusText)
							sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Error connecting to Secure Mail Server " & sWebStatusText)
						Else
							mydebug.message("a", "goMAIL.Webserver returned:" & sGetinfo)
							If Left(sGetinfo, 3) = "ERR" Then
								mydebug.message("a", "goMAIL.Error, Secure Mail Server returned " & Mid(sGetinfo, InStr(sGetinfo, ",") + 1))
								sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Error, Secure Mail Server returned " & Mid(sGetinfo, InStr(sGetinfo, ",") + 1))
							Else
								Dim readText As String = getfile(sMessageDir & "\" & sCurrentMessageID & "\CONTROL")
								sFileBuffer = readText

								sFileBuffer = oCrypt.Decrypt(sFileBuffer, env.sKey)
								FileLine = Split(sFileBuffer, vbCrLf)
								If Mid(FileLine(0), InStr(FileLine(0), ":") + 1) = "ONETIME" Then
									sRecipients = Mid(FileLine(1), 16)
									mydebug.message("a", "goMAIL.RECIPIENT_LIST=" & sRecipients)

									Recipient = Split(sRecipients, " ")
									For x = 0 To UBound(Recipient) - 1
										sTmp = Mid(Recipient(x), InStr(Recipient(x), ":") + 1)
										sTmp = Left(sTmp, InStr(sTmp, ":") - 1)
										If sTmp = sMailBoxID Then
											bFound = True
											Exit For
										End If
									Next
									mydebug.message("a", "goMAIL.Recipient=" & Recipient(x))

									'Recipient(X) now contains the line in the CONTROL file of the Recipient
									Repcontrol = Split(Recipient(x), ":")
									' In the chosen entry, field 4 gives the sender mobile value.
									' When it reads PASSWORD, field 2 is appended after
									' "PASSWORD:".
									If Repcontrol(4) = "PASSWORD" Then
										sSenderMobile = "PASSWORD:" & Repcontrol(2)
									Else
										sSenderMobile = Repcontrol(4)
									End If
								Else

									readText = getfile(sMailBoxDir & "\" & sMailBoxID & "_CTL")
									sFileBuffer2 = readText
									sFileBuffer2 = oCrypt.Decrypt(sFileBuffer2, env.sKey)
									FileLine2 = Split(sFileBuffer2, vbCrLf)
									If Mid(FileLine2(1), 15) = "PASSWORD" Then
										sSenderMobile = "PASSWORD:" & Mid(FileLine2(2), 10)
									Else
										sSenderMobile = Mid(FileLine2(1), 15)
									End If
								End If
								mydebug.message("a", "goMAIL.Sender Mobile=" & sSenderMobile)

								'we now need to send the missing w/ the Recipients Mobile Number and Security Protocoll
								mydebug.message("a", "goMAIL.Sending ONETIME or STORE")
								sHeader = ""

								sHeader = "FLAG:" & env.sMailReply & vbCrLf
								sHeader = sHeader & "VERSION:1.0" & vbCrLf
								sHeader = sHeader & "RECIPIENT_MOBILE_LIST:SMTP=" & StripLineBreaks(sRecipient) & ":MOBILE=" & Mid(FileLine(6), InStr(FileLine(6), ":") + 1) & vbCrLf
								sHeader = sHeader & "SENDER:" & StripLineBreaks(sSender) & vbCrLf
								sHeader = sHeader & "RECORDED_DELEVERY:False" & vbCrLf
								sHeader = sHeader & "SUBJECT:" & StripLineBreaks(sSubject) & vbCrLf
								sHeader = sHeader & "MESSAGEID:" & sMessageID2 & vbCrLf
								sHeader = sHeader & "SENDERMOBILE:" & sSenderMobile & vbCrLf
								sHeader = sHeader & "REPLY:True"


								sWebStatusText = "Connection Timed Out"
								iWebStatus = 0

								mydebug.message("a", "goMAIL.Connecting to Secure Mail WebServer")


								mydebug.message("a", "goMAIL.Sending the Following:" & vbCrLf & sHeader)

								http.sData = sHeader
								sGetinfo = http.send()
								If http.sStatus <> "OK" Then
									mydebug.message("a", "goMAIL.Error connecting to Secure Mail Server" & sWebStatusText)
									sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Error connecting to Secure Mail Server " & sWebStatusText)
								Else
									mydebug.message("a", "goMAIL.Webserver returned:" & sGetinfo)
									If Left(sGetinfo, 3) = "ERR" Then
										mydebug.message("a", "goMAIL.Error, Secure Mail Server returned " & Mid(sGetinfo, InStr(sGetinfo, ",") + 1))
										sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Error, Secure Mail Server returned " & Mid(sGetinfo, InStr(sGetinfo, ",") + 1))
									Else
										mydebug.message("a", "goMAIL.Email Sent OK")
										sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Email Sent OK")
									End If
								End If
							End If
						End If
					End If
				End If
			Else

				'now if SMTP sent

				mydebug.message("a", "goMAIL.Mail.Sending Reply via SMTP")
				Dim sAttachments As String = ""

				mydebug.message("a", "goMAIL.checking for attachments in " & env.sDirData & "\MESSAGES\" & sMessageIDReply)

				' In SMTP mode, attachments in the reply folder are decrypted onto the same path
				' and collected as a CRLF-separated list of full paths.
				sTemp = FileSystem.Dir(env.sDirData & "\MESSAGES\" & sMessageIDReply & "\", FileAttribute.Directory)
				Do While Len(sTemp) <> 0
					If IsAttachment(sTemp) = True Then
						mydebug.message("a", "goREPLY.  Attachment: " & sTemp)
						If sTemp.EndsWith("_SECRYPT") Then
							sTemp = sTemp.Replace("_SECRYPT", "")
							mydebug.message("a", "goREPLY.    updated to: " & sTemp)
						End If
						mydebug.message("a", "goMAIL.Decrypting " & env.sDirData & "\MESSAGES\" & sMessageIDReply & "\" & sTemp)
						aes.DecryptFile(env.sDirData & "\MESSAGES\" & sMessageIDReply & "\" & sTemp, env.sDirData & "\MESSAGES\" & sMessageIDReply & "\" & sTemp, env.sKey)

						mydebug.message("a", "goMAIL.Attaching " & env.sDirData & "\MESSAGES\" & sMessageIDReply & "\" & sTemp)

						sAttachments = sAttachments & env.sDirData & "\MESSAGES\" & sMessageIDReply & "\" & sTemp & vbCrLf
					End If
					sTemp = FileSystem.Dir()
				Loop

				' Nothing is passed when there are no attachments; otherwise the list is split
				' back into an array.
				Dim sStatus As String = secommon.SendEmailMessage(sSender, sRecipient, sSubject, sBody, If(sAttachments = "", Nothing, Split(sAttachments, vbCrLf)), True)
				If sStatus = "OK" Then
					mydebug.message("a", "goMAIL.eMail Sent OK")
					sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", "Email Sent OK")
				Else
					sError = "Error Sending eMail, " & sStatus
					mydebug.message("a", "goMAIL.---------- " & sError & " -----------")
					sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGE$", sError)
				End If
			End If
			mydebug.message("a", "goMAIL.Deleting reply folder: " & env.sDirData & "\MESSAGES\" & sMessageIDReply)
			'and delete the reply 
			secommon.WipeDir(env.sDirData & "\MESSAGES\" & sMessageIDReply)

			sHTML = Replace(sHTML, "$MAILBOXID$", secommon.webdisplay(sMailBoxID))
			mydebug.message("a", "goMAIL.MessageID from LorviLin3=" & Mid(sLorviLin3, InStr(sLorviLin3, ":") + 1))
			sHTML = secommon.SafeHTMLReplace(sHTML, "$MESSAGEID$", Mid(sLorviLin3, InStr(sLorviLin3, ":") + 1))
		End If

		mydebug.message("a", "goMAIL.Sending to Browser")
		'send out the updated cookie
		create_cookie(sMailBoxID)
		Console.Write("Set-cookie: LorviLinReply= ; path=/ ; expires=Fri, 1 Jan 1980 1:00:00" & vbCrLf) ' kill the secureenvoyreplycookie as were not replying anymore.
		send_data(sHTML)
' Unlike the other handlers, this one does not resume. Any error sends the generic error page and
' leaves the sub. A normal run reaches this label with Err.Number 0 and simply ends.
errorhandler:
		If Err.Number <> 0 Then
			mydebug.message("a", "goMAIL.---------- WARNING ERROR " & Err.Description)
			send_error("Error: The mail could not be processed, please try again.")
			Exit Sub
		End If
	End Sub

	Private Function StripLineBreaks(ByVal s As String) As String
		If s Is Nothing Then Return s
		' Removing CR and LF keeps each value on its single header line in the newline-delimited
		' messages sent to the server; for example, "a" CR LF "FLAG:X" becomes "aFLAG:X". Nothing
		' is returned unchanged.
		Return s.Replace(vbCr, "").Replace(vbLf, "")
	End Function

	Private Function IsMessageSubDir(ByVal sID As String) As Boolean
		Try
			' GetFullPath resolves "." and ".." segments before the comparison, and the trailing
			' separator is trimmed so the result matches GetDirectoryName output.
			Dim sBase As String = System.IO.Path.GetFullPath(env.sDirData & "\MESSAGES\").TrimEnd("\"c, "/"c)
			Dim sFull As String = System.IO.Path.GetFullPath(env.sDirData & "\MESSAGES\" & sID)
			' The parent of the resolved id path must equal MESSAGES, compared case-insensitively.
			' For example, 1234 passes, while ..\CONTROL (parent sDirData) and a\b (parent
			' MESSAGES\a) fail.
			Return String.Equals(System.IO.Path.GetDirectoryName(sFull), sBase, StringComparison.OrdinalIgnoreCase)
		Catch
			Return False
		End Try
	End Function
End Module
