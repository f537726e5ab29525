' Admin page handlers for the SecurPassword settings of a selected directory domain: one renders
' the settings form from stored configuration, one saves the posted form, one sends a test email
' from posted mail settings, and one counts directory users for a group. They share module-level
' state: posted values in nvQuery, settings in env and envm, the directory connection in seldap
' with search results left in Users, and the INI writer inifile. Calls must follow a set order:
' seldap.remoteldap before any search, envm.getconfig before envm is read, and
' inifile.beginMultiUpdate before the batched writes, with endMultiUpdate after them.
Imports System.Web
Imports System.DirectoryServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.HttpWebRequest
Imports System.Runtime.InteropServices
Imports System.Net.ServicePointManager
Imports System.Text.RegularExpressions
Imports LorviLin.Common
Imports LorviLin
Imports System.Security.Cryptography
Imports System.IO
Imports System.Math
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Xml.Serialization
Partial Module Main


    ''' <summary>
    ''' Counts directory users for a group. Users with mail and without sLdapAttribute count as in
    ''' the group; when unmanaging is enabled, users outside the group that do have sLdapAttribute
    ''' are counted too. Only UnmanagedCount is assigned on the returned object.
    ''' </summary>
    Private Function GetUserCountForGroup(Domain As String, Group As String) As GroupCount
        Dim Count As GroupCount = New GroupCount
        ' Every search below runs against this domain's connection, so the connection must be
        ' opened before the group lookup.
        seldap.remoteldap(Domain)
        Dim bAllUsers As Boolean = False
        Dim sGroupMembers As String = ""
        Dim sGroupFilter As String = ""
        Dim sObjectClass As String
        Dim sFilter As String
        Dim sResult As String
        Dim lManaged As Long
        Dim lUnmanaged As Long

        ' The directory type selects the method. The all-users sentinel uses no group filter,
        ' "Mac" directories list their members, and other directories filter on memberof.
        If Group = "ALL USERS IN THIS DOMAIN" Then
            sGroupFilter = ""
            bAllUsers = True
        ElseIf Left(seldap.sLdapChangePasswordOnNextLogin, 3) = "Mac" Then
            mydebug.message("a", "goCONFIG.looking up users that are a member of group " & Group, "")
            seldap.getonepropertybinary("cn=" & Group & ",cn=groups," & seldap.sLdapBase, "memberUid")
            If seldap.LDAPValue IsNot Nothing Then
                Dim aMembers(UBound(seldap.LDAPValue, 1)) As Object
                Dim sMember As String = ""
                For Each sMember In seldap.LDAPValue
                    mydebug.message("a", "goCONFIG.found user " & sMember, "")
                    ' The members are stored as one CRLF-terminated string, for example "ann" and
                    ' "bob" become "ann<CRLF>bob<CRLF>". The exact-match check below relies on
                    ' this format.
                    sGroupMembers = sGroupMembers & sMember & vbCrLf
                Next
            Else
                mydebug.message("a", "goCONFIG.no users found in group " & Group, "")
                sGroupMembers = ""
            End If
        Else
            ' searchldapgroup resolves the group name to seldap.sGroupDN, which both filter forms
            ' below use.
            seldap.sGroupToFind = Group
            seldap.searchldapgroup()
            ' For AD with nesting enabled, the memberof test uses the matching-rule form, so
            ' members of nested groups also match. In all other cases only direct members match.
            If envm.bGroupDeployNested AndAlso Left(seldap.sLdapType, 2) = "AD" Then
                sGroupFilter = "memberof:1.2.840.113556.1.4.1941:=" & seldap.sGroupDN
                mydebug.message("a", "goCONFIG.nesting enabled, group filter set to " & sGroupFilter, "")
            Else
                sGroupFilter = "memberof=" & seldap.sGroupDN
                mydebug.message("a", "grCONFIG.nesting disabled, group filter set to " & sGroupFilter, "")
            End If
            bAllUsers = False
        End If

        ' The object class is chosen by prefix, so any type starting with "AD" searches "user"
        ' objects.
        If Left(seldap.sLdapType, 2) = "AD" Then
            sObjectClass = "user"
        Else
            sObjectClass = "inetorgperson"
        End If

        ' The group filter is wrapped in parentheses so it can be placed inside the compound
        ' filters below. An empty filter, used for all users, stays empty and adds nothing.
        If sGroupFilter <> "" Then
            If Not sGroupFilter.StartsWith("(") Then sGroupFilter = "(" & sGroupFilter
            If Not sGroupFilter.EndsWith(")") Then sGroupFilter &= ")"
        End If

        sFilter = ""
        sResult = ""
        ' Candidates must have a mail value and must not have sLdapAttribute set.
        sFilter = "(&(objectClass=" & sObjectClass & ")"
        ' This check is an exact match, so the computer exclusion applies only when the type is
        ' exactly "AD". Other AD-prefixed types fall through to the generic branch.
        If seldap.sLdapType = "AD" Then
            sFilter = sFilter & "(mail=*)" & sGroupFilter & "(!(" & seldap.sLdapAttribute & "=*))(!(objectClass=computer)))"
        ElseIf Left(seldap.sLdapChangePasswordOnNextLogin, 3) = "Mac" Then
            ' No group filter is used for "Mac" directories; membership is checked by hand after
            ' the search.
            sFilter = sFilter & "(mail=*)(!(" & seldap.sLdapAttribute & "=*)))"
        Else
            sFilter = sFilter & "(mail=*)" & sGroupFilter & "(!(" & seldap.sLdapAttribute & "=*)))"
        End If
        ' The returned string is not used afterwards; the matches are read from the Users
        ' collection that the search fills.
        sResult = search(sFilter)

        lManaged = 0
        lUnmanaged = 0

        Dim oResult As SearchResult
        Dim sUserID As String
        ' The member list was built only on the "Mac" path, so only that path filters by hand.
        If Left(seldap.sLdapChangePasswordOnNextLogin, 3) = "Mac" Then
            mydebug.message("a", "groupdeploy.manually checking if these users are a member of " & Group, "")
            For Each oResult In Users
                sUserID = CStr(oResult.Properties(seldap.sLdapUserIDAttribute)(0))
                ' Both the list and the ID are wrapped in CRLF so only whole IDs match. With list
                ' "<CRLF>ann<CRLF>bob<CRLF>", the ID "bob" matches but "bo" does not.
                If InStr(vbCrLf & sGroupMembers, vbCrLf & sUserID & vbCrLf) > 0 Then lManaged += 1
            Next
        Else
            ' On other directories the filter already limits results to the group, so every result
            ' counts.
            lManaged = Users.Count
        End If

        ' Skipped for all users, since no user falls outside the domain, and skipped when
        ' group-deploy unmanaging is off. UnmanagedCount then keeps the value it was created with.
        If Not bAllUsers And envm.bGroupDeployUnmanage Then
            sFilter = "(&(objectClass=" & sObjectClass & ")"
            If seldap.sLdapType = "AD" Then
                ' The group filter is negated here, so this counts users outside the group that
                ' already have sLdapAttribute set. Unlike the first search, there is no mail
                ' condition.
                sFilter = sFilter & "(!" & sGroupFilter & ")(&(" & seldap.sLdapAttribute & "=*)(!(objectClass=computer))))"
            ElseIf Left(seldap.sLdapChangePasswordOnNextLogin, 3) = "Mac" Then
                ' This finds every user with the attribute, and the loop below keeps only those
                ' whose ID is missing from the member list.
                sFilter = sFilter & "(&(" & seldap.sLdapAttribute & "=*)))"
            Else
                sFilter = sFilter & "(!" & sGroupFilter & ")(&(" & seldap.sLdapAttribute & "=*)))"
            End If
            sResult = search(sFilter)

            lUnmanaged = 0
            If Left(seldap.sLdapChangePasswordOnNextLogin, 3) = "Mac" Then
                mydebug.message("a", "groupdeploy.manually checking if these users are a member of " & Group, "")
                For Each oUnmanaged As SearchResult In Users
                    Dim sUnmanagedID As String = CStr(oUnmanaged.Properties(seldap.sLdapUserIDAttribute)(0))
                    ' The test is the reverse of the managed check: a count of 0 means the ID is
                    ' not a listed member.
                    If InStr(vbCrLf & sGroupMembers, vbCrLf & sUnmanagedID & vbCrLf) = 0 Then lUnmanaged += 1
                Next
            Else
                lUnmanaged = Users.Count
            End If
            ' The Long counter is narrowed to Integer on assignment.
            Count.UnmanagedCount = CInt(lUnmanaged)
        End If

        ' The managed count is computed above but this method never assigns it to the result.
        Return Count
    End Function

    ''' <summary>
    ''' Checks the posted mail settings, builds a mail environment from them, sends one test
    ''' message, and returns the result through send_ajax_data.
    ''' </summary>
    Private Sub goTestEmail()
        ' Any runtime error is logged by the handler and execution resumes at the next statement,
        ' so the method keeps going after a failure.
        On Error GoTo err_handler
        mydebug.message("a", "goTestEmail.Started", "")

        Dim sMessage As String = ""
        Dim sServerHost As String = ""
        Dim sKey As String = env.sKey
        Dim bUseAuth As Boolean = False
        Dim sUserID As String = ""
        Dim sPassword As String = ""
        Dim bUseSSL As Boolean = False
        Dim sAdminEmailAddress As String = ""
        Dim sSendMessageToAddress As String = ""
        Dim bError As Boolean = False

        ' Each failed check overwrites sMessage, so only the last failure is reported. For
        ' example, with the server and the recipient both blank, only the recipient error is
        ' shown.
        If Not IsNullOrBlank(nvQuery, "emailserver") Then
            sServerHost = nvQuery.Item("emailserver")
        Else
            sMessage = "Error: Email Server Host cannot be blank"
            bError = True
        End If

        If Not IsNullOrBlank(nvQuery, "adminemail") Then
            sAdminEmailAddress = nvQuery.Item("adminemail")
        Else
            sMessage = "Error: Admin Email Address cannot be blank"
            bError = True
        End If

        If Not IsNullOrBlank(nvQuery, "emailtest") Then
            sSendMessageToAddress = nvQuery.Item("emailtest")
        Else
            sMessage = "Error: Send Message To cannot be blank"
            bError = True
        End If

        ' A user ID switches on authentication and then requires a password.
        If Not IsNullOrBlank(nvQuery, "userid") Then
            bUseAuth = True
            sUserID = nvQuery.Item("userid")

            If Not IsNullOrBlank(nvQuery, "password") Then
                sPassword = nvQuery.Item("password")
            Else
                sMessage = "Error: Password cannot be blank"
                bError = True
            End If

        Else
            ' A password without a user ID is rejected, since it implies authentication was meant.
            If Not IsNullOrBlank(nvQuery, "password") Then
                sMessage = "Error: UserID cannot be blank if authentication is checked"
                bError = True
            End If
        End If

        ' When the emailtls field is missing, SSL stays off. When present, its text is converted
        ' with CBool.
        If nvQuery.Item("emailtls") IsNot Nothing Then
            If CBool(nvQuery.Item("emailtls")) Then
                bUseSSL = True
            Else
                bUseSSL = False
            End If
        End If

        ' The global env is replaced by a fresh environment that holds only the mail settings.
        ' sKey was captured earlier because the new object would otherwise lose it.
        env = New AppEnvironment
        env.sMailHost = sServerHost
        env.sMailTimeout = 60000
        env.sKey = sKey
        If bUseAuth Then
            env.sMailUserID = sUserID
            ' The password is stored encrypted with the same key used for env.sKey.
            env.sMailPasswordEnc = _aesCipher.EncryptStrStr(sPassword, sKey, True)
        Else
            env.sMailUserID = ""
            env.sMailPasswordEnc = ""
        End If
        env.bMailUseSSL = bUseSSL

        Dim Subject As String = "This is a test email from LorviLin"
        Dim Body As String = "This email has been sent to you to test the setting of LorviLin mail server configuration"

        ' Validation errors are reported only after env has been rebuilt, so the replaced env
        ' remains even when nothing is sent.
        If bError Then
            send_ajax_data(sMessage)
            Exit Sub
        End If

        ' The mailer is constructed from envm, not from the env built above.
        Dim seccommon As secommon = New secommon(envm)

        sMessage = seccommon.SendEmailMessage(sAdminEmailAddress, sSendMessageToAddress, Subject, Body, Nothing, False)

        ' Any reply other than "OK" is passed on unchanged as the error text.
        If sMessage <> "OK" Then
        Else
            ' The confirmation is appended to "OK", so the client receives "OKEmail Sent OK,
            ' please check <recipient> has received it".
            sMessage = sMessage & "Email Sent OK, please check " & sSendMessageToAddress & " has received it"
        End If

        send_ajax_data(sMessage)
        Exit Sub

' An Err.Number of zero ends the method without a response.
err_handler:
        If Err.Number Then
            mydebug.message("a", "goTestEmail.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Renders the SecurPassword settings form for the chosen domain by filling template
    ''' placeholders from the domain's stored settings.
    ''' </summary>
    Private Sub goSecurPassword()
        On Error GoTo err_handler
        mydebug.message("a", "goSECURPASSWORD.Started", "")
        Dim DomainName As String
        Dim sDomainNumber As String

        ' Licensing happens in the login phase, but to allow for polling to see that
        ' self registration is finished, we need to call it here too or the license
        ' resource is not seen to be consumed (and hence doesn't flip to in use)
        ' (badly named function)
        dolicense("", True, "1")

        ' The domain defaults to the primary domain and can be overridden by the posted
        ' domainname.
        DomainName = env.sLdapPrimaryDomain

        If Not IsNullOrBlank(nvQuery, "domainname") Then
            DomainName = nvQuery.Item("domainname")
        End If
        If bHelpDeskAdmin And env.bSAASEnabled Then
            ' Help-desk admins in SaaS mode always use the part after "@" in their admin name, for
            ' example "helper@sales" gives "sales". With no "@", InStr returns 0 and the whole
            ' name is used.
            DomainName = Mid(sAdministrator, InStr(sAdministrator, "@") + 1)
        End If

        mydebug.message("a", "goSECURPASSWORD.DomainName=" & DomainName, "")

        ' The domain number selects which configuration getconfig loads below.
        sDomainNumber = domainnumber(DomainName)

        ' Full and config admins always connect to domain 1, whatever domain was selected. A
        ' failed connection ends the request with an error.
        If bFullAdmin Or bConfigAdmin Then
            mydebug.message("a", "goSECURPASSWORD.config menu is allowed", "")
            mydebug.message("a", "goSECURPASSWORD.setting up for primary domain (1)", "")
            If Not seldap.remoteldap(1) Then
                Senderror("Multi Domain Setup Error, Check Log File For Details", False)
                Exit Sub
            End If
        ElseIf bHelpDeskAdmin AndAlso env.bCSPEnabled Then
            seldap.remoteldap(sDomainNumber)
        Else
            mydebug.message("a", "goSECURPASSWORD.config menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        ' Wipe out any group deployment so that the settings are read for the
        ' domain and not for a group that was configured before
        envm.sGroupDeployGroupName = ""

        ' This loads the selected domain's settings into envm, which every placeholder below
        ' reads.
        envm.getconfig(sDomainNumber)

        Dim sOutput As String = ""
        ' html added to seperate securpassword template from Password reset template
        sOutput = secommon.GetMultiDomainTemplate(sTemplate, "securpassword.html", sAdministrator)

        ' The three prompt and attribute rows contain their own $PROMPTn$ and $ATTRIBUTEn$
        ' placeholders. They must be inserted into the page before those placeholders are filled
        ' below.
        Dim AttributeRows As String = "<tr><td><label>Prompt</label><input id=""prompt1"" type=""text"" size=""20"" name=""prompt1"" value=""$PROMPT1$"" class=""form-control compact""/></td>"

        AttributeRows &= "<td><label>Attribute</label><input id=""attribute1"" type=""text"" size=""20"" name=""attribute1"" value=""$ATTRIBUTE1$"" class=""form-control compact""/></td></tr>"
        AttributeRows &= "<tr><td><label>Prompt</label><input id=""prompt2"" type=""text"" size=""20"" name=""prompt2"" value=""$PROMPT2$"" class=""form-control compact""/></td>"

        AttributeRows &= "<td><label>Attribute</label><input id=""attribute2"" type=""text"" size=""20"" name=""attribute2"" value=""$ATTRIBUTE2$"" class=""form-control compact""/></td></tr>"
        AttributeRows &= "<tr><td><label>Prompt</label><input id=""prompt3"" type=""text"" size=""20"" name=""prompt3"" value=""$PROMPT3$"" class=""form-control compact""/></td>"

        AttributeRows &= "<td><label>Attribute</label><input id=""attribute3"" type=""text"" size=""20"" name=""attribute3"" value=""$ATTRIBUTE3$"" class=""form-control compact""/></td></tr>"

        If envm.bPassword_Enabled Then
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDALLOW$", "checked")
        Else
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDALLOW$", "")
        End If
        'SecurPassword Expiry Warning
        If envm.bPassword_Expiry_Warning Then
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDWARNING$", "checked")
        Else
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDWARNING$", "")
        End If
        sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDDAYS$", envm.iPassword_Expiry_Notice)

        'Enable Secret Questions/Answers
        If envm.bUse_Secret_Questions Then
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECRETQUESTIONALLOW$", "checked")
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECRETQUESTIONDENY$", "")
        Else
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECRETQUESTIONALLOW$", "")
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECRETQUESTIONDENY$", "checked")
        End If

        ' A plain Replace is used here because the rows are markup.
        sOutput = Replace(sOutput, "$ATTRIBUTEHTML$", AttributeRows)

        'Personal question 1
        sOutput = secommon.SafeHTMLReplace(sOutput, "$ATTRIBUTE1$", envm.sPassword_Attribute)
        sOutput = secommon.SafeHTMLReplace(sOutput, "$PROMPT1$", envm.sPassword_Attribute_Prompt)

        'Personal question 2
        sOutput = secommon.SafeHTMLReplace(sOutput, "$ATTRIBUTE2$", envm.sPassword_Attribute2)
        sOutput = secommon.SafeHTMLReplace(sOutput, "$PROMPT2$", envm.sPassword_Attribute2_Prompt)

        'Personal question 3
        sOutput = secommon.SafeHTMLReplace(sOutput, "$ATTRIBUTE3$", envm.sPassword_Attribute3)
        sOutput = secommon.SafeHTMLReplace(sOutput, "$PROMPT3$", envm.sPassword_Attribute3_Prompt)

        'Allow lowercase in password
        If envm.bPassword_Complexity_Lower Then
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDLOWER$", "checked")
        Else
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDLOWER$", "")
        End If
        'Allow uppercase in password
        If envm.bPassword_Complexity_Upper Then
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDUPPER$", "checked")
        Else
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDUPPER$", "")
        End If
        'Allow numbers in password
        If envm.bPassword_Complexity_Number Then
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDNUMBER$", "checked")
        Else
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDNUMBER$", "")
        End If
        'Allow other characters in password
        If envm.bPassword_Complexity_Other Then
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDOTHER$", "checked")
        Else
            sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDOTHER$", "")
        End If
        'Minimum password length
        sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDMINLENGTH$", CStr(envm.iPassword_MinLength))
        'Password changed every
        sOutput = secommon.SafeHTMLReplace(sOutput, "$SECURPASSWORDAGE$", envm.iPassword_Age)

        ' Builds the domain selector; its options, disabled flag and replacement text fill three
        ' more placeholders.
        Dim objDomainOptions As DomainOptions = ConstructDomainOptions(DomainName, False, False, "all")
        sOutput = sOutput.Replace("$DOMAINOPTIONS$", String.Join("", objDomainOptions.Options))
        sOutput = sOutput.Replace("$DOMAINDISABLED$", objDomainOptions.DisabledString)
        sOutput = sOutput.Replace("$DOMAINREPLACEMENT$", objDomainOptions.DisabledReplacement)

        ' The filled form becomes the $CONTENT$ of the outer password page template.
        Dim template As String = GetTemplate("password", True)
        sOutput = template.Replace("$CONTENT$", sOutput)


        ' The page is not sent when the combined output is exactly "ERROR".
        If sOutput = "ERROR" Then
            Exit Sub
        End If

        send_data(sOutput, "")

        Exit Sub
err_handler:
        If Err.Number Then
            mydebug.message("a", "goSECURPASSWORD.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Saves the posted SecurPassword form into envm and the INI store for the chosen domain, then
    ''' redirects back to the settings page.
    ''' </summary>
    Private Sub goSecurPasswordUpdate()
        On Error GoTo err_handler
        Dim DomainName As String
        Dim iDomainNumber As Integer
        ' Licensing happens in the login phase, but to allow for polling to see that
        ' self registration is finished, we need to call it here too or the license
        ' resource is not seen to be consumed (and hence doesn't flip to in use)
        ' (badly named function)
        dolicense("", True, "1")

        ' This status message is set first and may be replaced by the SSL error below.
        If env.bSyncServerINI Then
            sMessage = "OK"
        Else
            sMessage = "OK, you need to copy server.ini to all replica servers"
        End If


        ' The access rule matches the view page, except that the help-desk connection is not
        ' opened here.
        If bFullAdmin Or bConfigAdmin Or (bHelpDeskAdmin AndAlso env.bCSPEnabled) Then
            mydebug.message("a", "goSecurPasswordUpdate.config menu is allowed", "")
        Else
            mydebug.message("a", "goSecurPasswordUpdate.config menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        DomainName = env.sLdapPrimaryDomain
        If Not IsNullOrBlank(nvQuery, "domainname") Then
            DomainName = nvQuery.Item("domainname")
        End If
        If bHelpDeskAdmin And env.bSAASEnabled Then
            DomainName = Mid(sAdministrator, InStr(sAdministrator, "@") + 1)
        End If


        mydebug.message("a", "goSecurPasswordUpdate.Domain=" & DomainName, "")

        ' The domain is resolved the same way as on the view page, so the save targets the domain
        ' that was shown.
        iDomainNumber = domainnumber(DomainName)

        ' The domain number is set before loading and writing, so INI updates target this domain.
        inifile.iDomainNumber = iDomainNumber
        envm.getconfig(iDomainNumber)

        ' reset all checkbox
        envm.bPassword_Enabled = False
        ' The checkbox flags are cleared so that a box missing from the post reads as unchecked.
        ' The updates below set a flag again only when its field is present.
        envm.bPassword_Expiry_Warning = False
        envm.bUse_Secret_Questions = False
        envm.bPassword_Complexity_Lower = False
        envm.bPassword_Complexity_Upper = False
        envm.bPassword_Complexity_Number = False
        envm.bPassword_Complexity_Other = False

        ' Writes are batched between beginMultiUpdate and endMultiUpdate. The error handler
        ' resumes execution, so endMultiUpdate is still reached after a failure.
        inifile.beginMultiUpdate()

        With envm
            TryUpdateConfigVariableAndINI(.iPassword_Expiry_Notice, "Password_Expiry_Notice", "SecurPasswordDays", False, False)
            TryUpdateConfigVariableAndINI(.iPassword_MinLength, "Password_MinLength", "SecurPasswordMinLength", False, False)
            TryUpdateConfigVariableAndINI(.iPassword_Age, "Password_Age", "SecurPasswordAge", False, False)
            TryUpdateConfigVariableAndINI(.sPassword_Attribute_Prompt, "Password_Attribute_Prompt", "prompt1", True, True)
            TryUpdateConfigVariableAndINI(.sPassword_Attribute2_Prompt, "Password_Attribute2_Prompt", "prompt2", True, True)
            TryUpdateConfigVariableAndINI(.sPassword_Attribute3_Prompt, "Password_Attribute3_Prompt", "prompt3", True, True)
            TryUpdateConfigVariableAndINI(.sPassword_Attribute, "Password_Attribute", "Attribute1", True, True)
            TryUpdateConfigVariableAndINI(.sPassword_Attribute2, "Password_Attribute2", "Attribute2", True, True)
            TryUpdateConfigVariableAndINI(.sPassword_Attribute3, "Password_Attribute3", "Attribute3", True, True)
            TryUpdateConfigVariableAndINI(.bPassword_Enabled, "Password_Enabled", "SecurPasswordAllow", False, False)

            ' These calls update only the envm values. Their INI entries are written below, and
            ' only while SecurPassword is enabled.
            TryUpdateConfigVariable(.bPassword_Complexity_Lower, "SecurPasswordLower", False)
            TryUpdateConfigVariable(.bPassword_Complexity_Upper, "SecurPasswordUpper", False)
            TryUpdateConfigVariable(.bPassword_Complexity_Number, "SecurPasswordNumber", False)
            TryUpdateConfigVariable(.bPassword_Complexity_Other, "SecurPasswordOther", False)
            TryUpdateConfigVariable(.bPassword_Expiry_Warning, "SecurPasswordWarning", False)
            TryUpdateConfigVariable(.bUse_Secret_Questions, "SecretQuestionAllow", False)
        End With

        If envm.bPassword_Enabled Then
            mydebug.message("a", "goSecurPasswordUpdate.SecurPassword Use Secret Questions=" & CStr(envm.bUse_Secret_Questions), "")
            ' With SecurPassword disabled, the secret-question, expiry-warning and complexity
            ' settings are not written to the INI store.
            inifile.update("Password_Use_Secret_Questions", CStr(envm.bUse_Secret_Questions), "")
            If envm.bUse_Secret_Questions Then
                ' Secret questions replace the personal attribute prompts, so the values just
                ' saved for them are blanked in the INI store.
                inifile.update("Password_Attribute", "", "")
                inifile.update("Password_Attribute2", "", "")
                inifile.update("Password_Attribute3", "", "")
                inifile.update("Password_Attribute_Prompt", "", "")
                inifile.update("Password_Attribute2_Prompt", "", "")
                inifile.update("Password_Attribute3_Prompt", "", "")
            End If
            mydebug.message("a", "goSecurPasswordUpdate.SecurPassword Use Exiry Warning=" & CStr(envm.bPassword_Expiry_Warning), "")
            inifile.update("Password_Expiry_Warning", CStr(envm.bPassword_Expiry_Warning), "")

            inifile.update("Password_Complexity_Lower", CStr(envm.bPassword_Complexity_Lower), "")
            inifile.update("Password_Complexity_Upper", CStr(envm.bPassword_Complexity_Upper), "")
            inifile.update("Password_Complexity_Number", CStr(envm.bPassword_Complexity_Number), "")
            inifile.update("Password_Complexity_Other", CStr(envm.bPassword_Complexity_Other), "")

        End If

        If envm.bPassword_Enabled Then

            seldap.remoteldap(iDomainNumber)
            ' The LDAP server address is checked only when SecurPassword is enabled.
            mydebug.message("a", "goSecurPasswordUpdate,seldap.sLdapServer1=" & seldap.sLdapServer1, "")
            ' Without an SSL connection, secure change password no longer functions
            If InStr(seldap.sLdapServer1, ":636") = 0 Then
                ' The error applies only when the server address lacks ":636". The settings are
                ' still saved and the redirect still happens.
                sMessage = "Error, LDAP connections must use SSL try running Advanced Config and selecting it in the Directory Server Details section"
            End If

        End If

        ' This commits every batched write from this request.
        inifile.endMultiUpdate()

        ' The redirect returns to the PASSWORD action for the same domain and carries the cookie
        ' nonce.
        Dim sURL As String = sAdminURL & "?action=PASSWORD&DomainName=" & DomainName & "&senonce=" & sCookieNonce

        mydebug.message("a", "goSecurPasswordUpdate.sending " & sURL & " as redirect location", "")

        send_data("", sURL)

        Exit Sub
' As with the other handlers, logged errors resume at the next statement, and an Err.Number of
' zero sends nothing.
err_handler:
        If Err.Number Then
            mydebug.message("a", "goSecurPasswordUpdate.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

End Module
