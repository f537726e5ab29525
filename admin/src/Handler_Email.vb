' Delivers a request's message by email, either straight to the request's destination address
' (EMAIL mode) or to a mail-to-SMS gateway address built from a configured template (MAILSMS
' mode). Settings are read key by key into three template strings and written back in the same
' order. do_init checks the address template in MAILSMS mode, do_test decides whether a request
' belongs to this handler, and do_send builds the recipient and passes it to emailpasscode.
' emailpasscode splits out a subject, applies the templates and sends. Results are strings: "OK"
' on success, otherwise an error text.
Option Explicit On

Friend Class Handler_Email : Inherits Handler

    ''' <summary>
    ''' The templates stay Nothing until a matching setting is read; MAILSMS sending dereferences
    ''' sAddressTemplate, which do_init checks only on the first attempt.
    ''' </summary>
    Friend sAddressTemplate As String = Nothing
    Friend sSubjectTemplate As String = Nothing
    Friend sBodyTemplate As String = Nothing


    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Prefixes each message with the handler mode so log lines from the two modes can be told
    ''' apart.
    ''' </summary>
    Protected Overloads Sub debug(ByRef s As String)
        If (type = HandlerType.MAILSMS) Then
            MyBase.debug("<MAILSMS> " & s) 'handled in base class
        Else
            MyBase.debug("<EMAIL>   " & s) 'handled in base class
        End If
    End Sub

    ''' <summary>
    ''' Keys other than the three template names are ignored without error.
    ''' </summary>
    Protected Overrides Function do_readsetting(ByVal key As String, ByVal value As String) As Boolean
        Select Case key
            Case "AddressTemplate"
                Me.sAddressTemplate = value
            Case "SubjectTemplate"
                Me.sSubjectTemplate = value
            Case "BodyTemplate"
                Me.sBodyTemplate = value
            Case Else
                'do nothing
        End Select
        Return False 'always false.
    End Function

    Protected Overrides Function do_writeconfig(ByRef buffer As String, ByVal prefix As String) As Boolean
        Me.writeline(buffer, prefix, "AddressTemplate", Me.sAddressTemplate)
        Me.writeline(buffer, prefix, "SubjectTemplate", Me.sSubjectTemplate)
        Me.writeline(buffer, prefix, "BodyTemplate", Me.sBodyTemplate)
        Return True
    End Function

    Protected Overrides Function do_init() As String
        Me.debug("do_init begin")
        If (Me.type = HandlerType.MAILSMS) Then
            ' The check runs only when init_attempts is zero, so later attempts return "OK"
            ' without checking again.
            If (Me.init_attempts = 0) Then
                ' The template passes only if it is non-empty and contains "@"; a missing template
                ' is reported as fatal and init fails.
                If ((Me.sAddressTemplate Is Nothing = False AndAlso Me.sAddressTemplate.Length <> 0) AndAlso Me.sAddressTemplate.Contains("@") = True) Then
                    'all OK
                Else
                    Me.debug("do_init address not found, or invalid")
                    Me.writelog(AuditLog.MessageType.Fatal, "System", "No address template configured", True)
                    Return "ERR AddressTemplate"
                End If
            End If
        End If
        Me.debug("do_init end")
        Return "OK"
    End Function

    ''' <summary>
    ''' MAILSMS accepts any request that is not flagged as email, voice call or push; EMAIL mode
    ''' accepts only email requests.
    ''' </summary>
    Protected Overrides Function do_test(ByVal request As GatewayConfig.Request) As Boolean
        Dim s As String

        If (Me.type = HandlerType.MAILSMS) Then
            If (request.bEmail) Then
                s = "test: NO (Reason: It's an email)"
                Me.debug(s)
                Return False
            End If
            If (request.bVoiceCall) Then
                s = "test: NO (Reason: It's a voicecall)"
                Me.debug(s)
                Return False
            End If
            If (request.bPush) Then
                s = "test: NO (Reason: It's a push)"
                Me.debug(s)
                Return False
            End If
            s = "test: YES"
            Me.debug(s)
            Return True
        End If

        If (request.bEmail = False) Then
            s = "test: NO (Reason: It's not an email)"
            Me.debug(s)
            Return False
        End If

        s = "test: YES"
        Me.debug(s)
        Return True

    End Function

    Protected Overrides Function do_send(ByVal request As GatewayConfig.Request) As String
        Dim result As String
        Dim recipient As String
        Dim s As String

        s = "do_send: begin:"
        Me.debug(s)

        recipient = ""

        If (Me.type = HandlerType.MAILSMS) Then
            'source: request.sDestination
            'source: request.sSender
            'source: request.sRecipient: *usersent* email address of the recipient
            'template: template MOBILENUMBER

            s = "do_send: mail to sms mode..."
            Me.debug(s)

            ' Default recipient: #MOBILENUMBER# replaced by the destination exactly as given.
            recipient = Me.sAddressTemplate.Replace("#MOBILENUMBER#", request.sDestination)

            'use LOCALNUMBER
            If (Me.sAddressTemplate.Contains("#MOBILENUMBERLOCAL#") = True) Then
                ' Example: if sCountryCode is "44" and the destination is "447700900123", the
                ' prefix is cut and "0" added, giving "07700900123"; other destinations are used
                ' unchanged.
                If (request.sDestination.StartsWith(AppEnvironment.sCountryCode) = True) Then
                    'valid international number
                    Dim sValidNumber As String = "0" & request.sDestination.Substring(AppEnvironment.sCountryCode.Length)
                    recipient = Me.sAddressTemplate.Replace("#MOBILENUMBERLOCAL#", sValidNumber)
                Else
                    recipient = Me.sAddressTemplate.Replace("#MOBILENUMBERLOCAL#", request.sDestination)
                End If
            End If

        Else
            'source: request.sDestination (an email address)
            'source: request.sRecipient: a name (not used), 
            'template: none


            If (request.sRecipient Is Nothing = True OrElse request.sRecipient.Length = 0) Then
                recipient = request.sDestination
            Else
                recipient = request.sDestination
            End If

        End If

        s = "do_send: using recipient address: " & recipient
        Me.debug(s)

        result = emailpasscode(request, recipient)

        s = "do_send: end: returning " & result
        Me.debug(s)

        Return result
    End Function

    Private Function emailpasscode(ByRef request As GatewayConfig.Request, ByVal sRecipient As String) As String
        On Error GoTo endsub

        Dim subject As String = ""  'default for email.

        Dim sLine As String
        Dim sTemp As String
        Dim sOut As String = ""
        ' A line starting with "[SUBJECT]" supplies the subject from character 10 onward, and the
        ' last such line wins. Every other line goes to the body with CrLf appended, so the body
        ' always ends in CrLf.
        Dim vLine() As String = Split(request.sMessage, vbCrLf)
        For Each sLine In vLine
            If (Left(sLine, 9) = "[SUBJECT]") Then
                subject = Mid(sLine, 10)
            Else
                sOut = sOut & sLine & vbCrLf
            End If
        Next

        ' In EMAIL mode with no [SUBJECT] line, the whole original message, line breaks included,
        ' becomes the subject.
        If (subject = "" And Me.type = HandlerType.EMAIL) Then
            subject = request.sMessage
        End If

        If (Me.type = HandlerType.MAILSMS) Then

            'apply subject template
            If (Me.sSubjectTemplate Is Nothing = False AndAlso Me.sSubjectTemplate.Length > 0) Then
                subject = Me.sSubjectTemplate.Replace("#SUBJECT#", subject)
                subject = subject.Replace("#BODY#", sOut)
                subject = subject.Replace("#MOBILENUMBER#", request.sDestination)
            End If

            'apply body template
            If (Me.sBodyTemplate Is Nothing = False AndAlso Me.sBodyTemplate.Length > 0) Then
                sOut = Me.sBodyTemplate.Replace("#BODY#", sOut)
                sOut = sOut.Replace("#MOBILENUMBER#", request.sDestination)
            End If

            Me.debug("emailpasscode:subject:" & subject)
            Me.debug("emailpasscode:body:" & sOut)
        End If

        ' Mail goes out from the configured admin address; any return other than "OK" counts as a
        ' failure and is logged as a warning under the request's user.
        sTemp = GatewayConfig.mysecommon.SendEmailMessage(AppEnvironment.sMailAdmin, sRecipient, subject, sOut, Nothing, False)

        If (sTemp <> "OK") Then
            Me.debug("emailpasscode.------- Error Sending eMail ------- " & sTemp & " -----------")
            Me.writelog(AuditLog.MessageType.Warning, request.sUserID, "Error Sending eMail " & sTemp, True)
            emailpasscode = sTemp
        Else
            Me.debug("emailpasscode.------- Notification eMail Sent OK -------")
            emailpasscode = "OK"
        End If
        Exit Function
' A runtime error anywhere above lands here and returns "ERR " followed by the error description.
endsub:
        If (Err.Number <> 0) Then
            Me.debug("emailpasscode.---------- WARNING ERROR " & Err.Description)
            emailpasscode = "ERR " & Err.Description
        End If
    End Function

    ''' <summary>
    ''' The cleanup, enable and disable hooks do nothing; the handler holds no state apart from its
    ''' template strings.
    ''' </summary>
    Protected Overrides Sub do_cleanup()
    End Sub

    Protected Overrides Sub on_enabled()
    End Sub

    Protected Overrides Sub on_disabled()
    End Sub

End Class
