' Runs a directory search for user entries and fills placeholder tokens in a user-defaults HTML
' page template, for an admin console module. search reads the connection, scope and attribute
' settings from seldap and AppEnvironment, then stores the result set in the module-level Users
' collection. It returns only a status text with the count, so callers that need the entries must
' read Users after the call. userdefaults builds HTML fragments from the envm, admin and
' AppEnvironment settings and swaps them into sHTML token by token. Both functions log through
' mydebug and, on an unexpected error, log it and resume at the next statement instead of failing.
Imports System
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.DirectoryServices
Imports System.Data.Odbc
Imports System.Web
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports System.Web.HttpUtility
Imports adminAPI
Imports System.Web.Script.Serialization

Partial Module Main
#Region "Commands"
#End Region
    ''' <summary>
    ''' Builds a DirectorySearcher over the configured server and base, runs FindAll into Users, and
    ''' returns "Found N Users". It returns "Found 0 Users" if the search raises an error, and keeps
    ''' its initial "Error, Unknown Error" text only if an earlier step fails and the handler skips
    ''' past the return.
    ''' </summary>
    Private Function search(ByVal sFilter As String) As String
        ' Errors raised before FindAll are logged by the handler below, which resumes at the
        ' following statement, so the setup continues with whatever values it already has.
        On Error GoTo hell
        search = "Error, Unknown Error"
        ' ServerBind is the default. Only a server string whose last three characters are "636"
        ' switches to Encryption, so "host:636" turns it on, and any other string ending in those
        ' digits does too.
        Dim dsa As AuthenticationTypes = AuthenticationTypes.ServerBind
        If Right(seldap.sLdapActiveServer, 3) = "636" Then
            dsa = AuthenticationTypes.Encryption
        End If
        Dim sbase As String = ""
        If seldap.sLdapType = "AD" Or seldap.sLdapType = "eDirectory" Then
            sbase = ""
        Else
            sbase = "/" & seldap.sLdapBase
        End If
        mydebug.message("a", "Setting Search Base To " & sbase, "")
        mydebug.message("a", "search.Binding to LDAP with LDAP://" & seldap.sLdapActiveServer & sbase & " with Admin User " & seldap.sLdapAdminUser, "")
        Dim output As DirectoryServices.DirectoryEntry = New DirectoryServices.DirectoryEntry("LDAP://" & seldap.sLdapActiveServer & sbase, seldap.sLdapAdminUser, seldap.sLdapAdminPassword, dsa)
        Dim source As DirectoryServices.DirectorySearcher = New DirectoryServices.DirectorySearcher(output)
        ' The comparisons are case-sensitive, and any value other than exactly "base" or "sub",
        ' including an empty one, falls through to OneLevel.
        If seldap.sLdapSearchScope = "base" Then
            mydebug.message("a", ".search.LDAP Setting Scope to base", "")
            source.SearchScope = DirectoryServices.SearchScope.Base
        ElseIf seldap.sLdapSearchScope = "sub" Then
            mydebug.message("a", "search.LDAP Setting Scope to sub", "")
            source.SearchScope = DirectoryServices.SearchScope.Subtree
        Else
            mydebug.message("a", "search.LDAP Setting Scope to one", "")
            source.SearchScope = DirectoryServices.SearchScope.OneLevel
        End If
        ' The properties loaded are limited to objectClass, cn, distinguishedname and the five
        ' configured attribute names, so other code reading Users only finds these on each result.
        source.CacheResults = True
        source.PropertiesToLoad.Add("objectClass")
        source.PropertiesToLoad.Add("cn")
        source.PropertiesToLoad.Add(seldap.sLdapMobileAttribute)
        source.PropertiesToLoad.Add(seldap.sLdapMailAttribute)
        source.PropertiesToLoad.Add(seldap.sLdapUserIDAttribute)
        source.PropertiesToLoad.Add(seldap.sLdapAttribute)
        source.PropertiesToLoad.Add(seldap.sLdapAttribute2)
        source.PropertiesToLoad.Add("distinguishedname")
        source.Filter = sFilter
        mydebug.message("a", "search.filter=" & sFilter, "")
        ' With chasing on, referrals returned by the server are followed to other servers. With it
        ' off, only the bound server answers.
        If AppEnvironment.bLdapReferralChasing Then
            source.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            source.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If
        ' Left(…, 2) matches "AD", "ADAM" and any type starting with those letters. These get
        ' paged retrieval, 1000 entries per page, so result sets larger than one page are still
        ' returned in full, sorted ascending by cn on the server.
        If Left(seldap.sLdapType, 2) = "AD" Then
            source.PageSize = 1000
            Dim sop As DirectoryServices.SortOption = New DirectoryServices.SortOption()
            sop.Direction = DirectoryServices.SortDirection.Ascending
            sop.PropertyName = "cn"
            source.Sort = sop
        End If
        ' Switches to inline error checking for FindAll alone, so its failure can be inspected
        ' here instead of jumping to the handler.
        On Error Resume Next
        Users = source.FindAll()
        ' Description and Number are copied at once because later statements can reset Err.
        Dim sErr As String = Err.Description
        Dim iNum As Integer = Err.Number
        If Err.Number <> 0 Then
            ' These two codes only log a different message. Both branches return "Found 0 Users"
            ' and leave Users unchanged from whatever assignment happened.
            If iNum = -2147016646 Or iNum = -2147016689 Then
                mydebug.message("a", "search.LDAP Server failed to respond", "")
                search = "Found 0 Users"
                Return search
            Else
                mydebug.message("a", "search.searchldapuserthread.LDAP Error " & sErr & " " & iNum, "")
                search = "Found 0 Users"
                Return search
            End If
        End If
        ' Restores the jump-to-handler mode for the remaining statements.
        On Error GoTo hell
        mydebug.message("a", "search.Found " & Users.Count & " Users", "")
        Dim iCount As Long = 0
        ' The count comes from the Users collection just assigned. The text, not the entries, is
        ' the return value.
        search = "Found " & Users.Count & " Users"
        Return search
hell:
        ' Resume Next continues at the statement after the failing one, so a failure in setup
        ' still lets later steps, including FindAll, run.
        If (Err.Number <> 0) Then
            mydebug.message("a", "search.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
        Return search
    End Function
    ''' <summary>
    ''' Takes the page template sHTML, replaces each feature token with an HTML fragment or with an
    ''' empty string depending on the settings, and returns the result. Fragments are built first
    ''' and substituted afterwards. Tokens inside a fragment, such as $MODEPASSCODE$ or $DAYS$,
    ''' survive into the output unless a later Replace in this function fills them.
    ''' </summary>
    Private Function userdefaults(ByVal sHTML As String) As String
        On Error GoTo hell
        Dim sPushGUI As String = ""
        ' The real-time and three-codes checkboxes exist only when their settings are on. Their
        ' empty or non-empty state then decides how the one-time block is closed below.
        If envm.bRealTimeCodes Then
            sPushGUI = "<div class=""checkbox""><label><input type=""checkbox"" name=""realtime"" $REALTIME$/><span></span>Use Real Time Not Preload</label></div>"
        End If
        Dim sThreeCodesGUI As String = ""
        If envm.bOneTimeThreeCodesAllowed Then
            sThreeCodesGUI = "<div class=""checkbox""><label><input type=""checkbox"" name=""threecodes"" $THREECODES$/><span></span>Three Codes</label></div>"
        End If
        Dim sOneTimeGUI As String = "<div class=""radio""><label><input type=""radio"" $MODEPASSCODE$ name=""MODE"" value=""ONETIME""/><span></span>One Time Code</label>"
        ' When preload is off and real time is on, a hidden realtime=on field replaces the
        ' checkboxes, so the form always posts real-time mode. Every branch appends the closing
        ' tag for the outer radio div.
        If Not envm.bOneTimePreLoadAllowed AndAlso envm.bRealTimeCodes Then
            sOneTimeGUI += "<div class=""indent""><p>Real Time Only</p><input id=realtime type=hidden name=""realtime"" value=""on""></div></div>"
        Else
            ' Not (A And B) is true when at least one of the two checkbox fragments is non-empty,
            ' and only then is the indent block added.
            If Not (String.IsNullOrWhiteSpace(sPushGUI) And String.IsNullOrWhiteSpace(sThreeCodesGUI)) Then
                sOneTimeGUI &= "<div class=""indent"">" & sThreeCodesGUI & sPushGUI & "</div></div>"
            Else
                sOneTimeGUI &= "</div>"
            End If
        End If
        Dim sDayCodeGUI As String = "<div class=""radio""><label><input type=""radio"" name=""MODE"" value=""DAYCODE"" $MODEDAYCODE$/><span></span>Day Code</label>"
        ' The maximum shown comes from envm.sDayCodeMax and is display text only. Nothing here
        ' checks the numDays value against it.
        sDayCodeGUI &= "<div class=""indent""><label>Code every <input type=""text"" class=""form-control compact inline"" size=""2"" name=""numDays"" value=""$DAYS$"" style=""max-width: 50px;"" />&nbsp;Days<p class=""input-helper"">Max " & envm.sDayCodeMax & " days</p>"
        sDayCodeGUI &= "<div class=""checkbox inline""><label><input id=""weekend"" type=""checkbox"" name=""weekend"" $WEEKEND$/><span></span>Include Sat &amp; Sun</label></div></label></div></div>"

        Dim sSoftTokenGUI = "<div class=""radio""><label><input type=radio value=""SOFTTOKEN"" $MODESOFTTOKEN$ name=""MODE""/><span></span>Soft Token</label>"
        sSoftTokenGUI &= "<div class=""indent"">"
        ' The soft-token label text depends on two settings, and the first one takes precedence.
        ' $PUSHTYPE$ is only present when the second is on and the first is off.
        If envm.bSoftTokenGoogle Then
            sSoftTokenGUI &= "<label>LorviLin or Google"
        Else
            If envm.bOneSwipeAllowOnLine Then
                sSoftTokenGUI &= "<label>Registered Phone Type = $PUSHTYPE$"
            Else
                sSoftTokenGUI &= "<label>LorviLin Only"
            End If
        End If
        sSoftTokenGUI &= "<button type=""button"" class=""btn btn-primary"" style=""margin-left:20px;"" data-toggle=""collapse"" data-target=""#divResync"">Resync <span class=""icon icon-se-caretdown""></span></button></label>"
        ' The resync block is collapsed by default and is opened by the button above, whose
        ' data-target points at divResync. Its submit button posts btnSource=ResyncToken with the
        ' two entered codes.
        sSoftTokenGUI &= "<div class=""row collapse"" id=""divResync""><div class=""col-xs-3""><label>Code 1</label><input id=""resync1"" type=""text"" autocomplete=""off"" name=""resync1"" class=""form-control compact""/></div>"
        sSoftTokenGUI &= "<div class=""col-xs-3""><label>Code 2</label><input id=""resync2"" type=""text"" autocomplete=""off"" name=""resync2"" class=""form-control compact""/></div>"
        sSoftTokenGUI &= "<div class=""col-xs-3""><label>&nbsp;</label><button type=""submit"" class=""btn btn-primary"" name=""btnSource"" value=""ResyncToken"">Resync</button></div></div></div></div>"
        Dim sVoiceCallGUI As String = "<div class=""radio""><label><input type=""radio"" value=""VOICECALL"" $MODEVOICECALL$ name=""MODE""/><span></span>Voice Call</label><div class=""indent""><p>VOIP Call, landline or mobile</p></div></div>"
        Dim sYubikeyGUI As String = "<div class=""checkbox""><label><input id=""Yubikey"" type=""checkbox"" $YUBIKEYCHOSEN$ name=""Yubikey"" value=""true""><span></span>Yubikey</label>"
        sYubikeyGUI &= "<div class=""indent""><div class=""checkbox""><label><input type=""checkbox"" name=""yubikeyonly"" value=""true"" $YUBIKEYONLY$/><span></span>Use a Yubikey as the sole method of authentication</label></div>"
        sYubikeyGUI &= "<div class=""row""><div class=""col-xs-3""><label>Current Serial Number</label>$YUBIKEYSERIAL$</div>"
        sYubikeyGUI &= "<div class=""col-xs-3""><label>New Key</label><input type=""text"" name=""yubikeyNewSerial"" onkeypress=""suppress(event)"" class=""form-control compact"" value=""$YUBIKEYNEWSERIAL$""/></div></div></div></div>"
        Dim sNoneGUI As String = "<div class=""radio""><label><input type=""radio"" name=""MODE"" value=""NONE"" $MODENONE$/><span></span>None</label>"
        sNoneGUI &= "<div class=""indent""><p>Must Use Yubikey (below)</p></div></div>"
        Dim sTmpGUI As String = "<div class=""radio""><label><input type=""radio"" name=""MODE"" value=""TMPPW"" $MODETMPPW$/><span></span>Temp Code</label>"
        sTmpGUI &= "<div class=""indent""><div class=""row""><div class=""col-fluid""><label>Passcode</label><input type=""text"" name=""TmpPassword"" $TMPPASSWORD$ class=""form-control compact""/><p class=""input-helper"">&nbsp;</p></div>"
        sTmpGUI &= "<div class=""col-fluid""><label>Days</label><input type=""text"" name=""TmpDays"" $TMPDAYS$ class=""form-control compact"" style=""max-width:50px;""/><p class=""input-helper"">Max " & envm.iTmpCodeMaxDays & "</p></div>"
        sTmpGUI &= "<div class=""col-fluid""><div class=""checkbox"" style=""margin:30px;""><label><input type=""checkbox"" name=""notlost"" $NOTLOST$/><span></span>Device Not Lost</label></div></div></div></div></div>"
        Dim sStaticGUI As String = "<div class=""radio""><label><input type=""radio"" name=""MODE"" value=""STATICPW"" $MODESTATICPW$/><span></span>Static Code</label>"
        sStaticGUI &= "<div class=""indent""><label>Passcode</label><input type=""text"" name=""Password"" $STATICPW$ class=""form-control compact"" autocomplete=""off""/><p class=""input-helper"">$MAX$</p></div></div>"
        Dim sOffLineGUI As String = "<div class=""checkbox""><label><input type=""checkbox"" name=""Offline"" $OFFLINE$/><span></span>Off-Line Laptop</label></div><hr />"
        Dim sHelpDeskGUI As String = "<div class=""row""><div class=""col-sm-12""><label>$HELPDESKPASSWORD$&nbsp;</label>"
        sHelpDeskGUI &= "<div class=""checkbox""><label><input id=""helpdesk"" type=""checkbox"" name=""helpdesk"" $HELPDESK$><span></span>Enrol Secret Questions</label></div></div></div>"
        Dim sPinGUI As String = "<div class=""row""><div class=""col-xs-6"" style=""max-width:300px;""><label>$PINLENGTH$ Digit Pin</label>"
        sPinGUI &= "<input type=""text"" name=""Pin"" value=""$PIN$"" class=""form-control compact""/></div>"
        sPinGUI &= "<div class=""col-xs-6""><label>&nbsp;</label><button class=""btn btn-primary"" type=""button"" onclick=""RandomPIN();"">Create PIN</button>"
        sPinGUI &= "<button class=""btn btn-primary"" type=""button"" onclick=""UserCreatePIN();"">User Create PIN</button></div></div>"
        ' This variant shows only a label naming the directory type instead of a PIN entry field.
        Dim sPinGUIAD As String = "<label>PIN</label>"
        sPinGUIAD &= "<p>Using " & admin.sLdapType & " Password</p>"
        Dim sIce As String = "<div class=""radio""><label><input type=""radio"" name=""Enabled"" value=""ICE"" $MODEICE$/><span></span>In Case of Emergency</label></div>"
        Dim sAdminMode As String = "<label>Administrator Level</label>"
        sAdminMode &= "<div class=""styled-select""><select class=""form-control compact"" name=""Admin"">"
        sAdminMode &= "<option value=""None"" $MODEADMINNONE$>None</option>"
        sAdminMode &= "<option value=""HelpDesk"" $MODEADMINHELPDESK$>HelpDesk</option>"
        sAdminMode &= "<option value=""Config"" $MODEADMINCONFIG$>Config</option>"
        sAdminMode &= "<option value=""Log"" $MODEADMINLOG$>Log</option>"
        sAdminMode &= "<option value=""Full"" $MODEADMINFULL$>Full</option>"
        sAdminMode &= "</select></div>"
        ' The group section is built only when multi-domain help desk is off, which matches the
        ' condition used when substituting $HELPDESKGROUP$ below.
        Dim sHelpDeskGroup = ""
        If Not AppEnvironment.bAllow_Helpdesk_MultiDomain Then
            sHelpDeskGroup &= "<label>HelpDesk Group</label>"
            sHelpDeskGroup &= "<p>$SELECTEDHELPDESKGROUP$</p>"
            sHelpDeskGroup &= "<button class=""btn btn-primary"" id=""HELPDESKGROUP"" type=""submit"" name=""btnSource"" value=""HelpdeskGroup"">Change Group</button>"
        End If
        Dim strMSgADAM As String = "<label>Pin</label>"
        strMSgADAM &= "<p>is not managed by LorviLin</p>"
        Dim sEmailSend As String = "<div class=""radio""><label><input type=""radio"" name=""METHOD"" value=""EMAIL"" $METHOD2$/><span></span>Send Code to Email</label>"
        sEmailSend &= "<div class=""indent row""><input type=""text"" name=""Email"" value=""$EMAIL$"" class=""form-control compact""/></div></div>"
        Dim sEmail As String = "<label>Enrol Email</label><input type=""text"" name=""Email"" value=""$EMAIL$"" class=""form-control compact""/>"
        Dim sEmail2 As String = "<div class=""indent""><label>Email</label><input type=""text"" name=""Email"" value=""$EMAIL$"" class=""form-control compact""/></div>"
        Dim sMobileSend As String = "<div class=""radio""><label><input type=""radio"" name=""METHOD"" value=""MOBILE"" $METHOD1$/><span></span>Send Code to Mobile</label>"
        sMobileSend &= "<div class=""indent row""><div class=""col-fluid""><input type=""text"" name=""mobile"" $MOBILE$ class=""form-control compact""/><button type=""button"" onclick=""UserCreateMobile();"" class=""btn btn-primary inline"" style=""margin-top:6px;"">User Enrol</button>"
        If envm.bPrivateMobileGUI Then
            sMobileSend &= "<input type=""hidden"" name=""mbhidden"" checked/>"
        Else
            sMobileSend &= "<div class=""checkbox inline""><label><input type=""checkbox"" name=""mbhidden"" $MBHIDDEN$/><span></span>Private</label></div>"
        End If
        sMobileSend &= "$SENDSIMPLESMS$</div></div></div>"
        ' Used when neither SMS nor voice is allowed. The number and METHOD=MOBILE are still
        ' posted, but through hidden fields.
        Dim sMobile As String = "<input type=""hidden"" name=""mobile"" $MOBILE$/><input type=""hidden"" name=""METHOD"" value=""MOBILE""/>"
        Dim sSendText As String = "<div class=""checkbox inline""><label><input type=""checkbox"" name=""simplesms"" $SIMPLESMS$/><span></span>Send Simple SMS Text<p class=""input-helper"">Some countries can't deliver dynamic sms texts</p></label></div>"
        ' The help link is derived from the request URL with a fixed path appended, and it is only
        ' inserted into the page when the radius attribute GUI is on.
        Dim sRadiusHelp As String = sRequestURL & "/sechelp/radius.txt"
        If InStr(sRadiusHelp, "https") > 0 Then
            sRadiusHelp = Replace(sRadiusHelp, "https", "http")
        End If
        ' The attributes template is fetched here unconditionally, before the check on
        ' bRadiusAttribGUI decides whether it is used.
        Dim sRadiusGUI As String = secommon.GetMultiDomainTemplate(sTemplate, "radius\attributes.html", sAdministrator)
        Dim sDeleteUnmanagedChoice = "Unmanaged"
        Dim sDeleteDeletedChoice = "Delete User"
        ' sIceMaxUsers is compared as a string, so only exactly "0" hides the emergency option.
        ' SaaS mode hides it regardless of the limit.
        If sIceMaxUsers = "0" Or AppEnvironment.bSAASEnabled Then
            sHTML = Replace(sHTML, "$ICE$", "")
        Else
            sHTML = Replace(sHTML, "$ICE$", sIce)
        End If
        ' Only a full administrator sees the administrator-level selector. For anyone else the
        ' token is removed.
        If bFullAdmin Then
            sHTML = Replace(sHTML, "$ADMINMODE$", sAdminMode)
        Else
            sHTML = Replace(sHTML, "$ADMINMODE$", "")
        End If
        If Not AppEnvironment.bAllow_Helpdesk_MultiDomain Then
            sHTML = Replace(sHTML, "$HELPDESKGROUP$", sHelpDeskGroup)
        Else
            sHTML = Replace(sHTML, "$HELPDESKGROUP$", "")
        End If
        ' The one-time block appears when either preload or real-time codes are allowed, and its
        ' inner content was already chosen above from the same two settings.
        If (envm.bOneTimePreLoadAllowed Or envm.bRealTimeCodes) Then
            mydebug.message("a", "userdefaults.adding ONE TIME GUI", "")
            sHTML = Replace(sHTML, "$ONETIMEGUI$", sOneTimeGUI)
        Else
            sHTML = Replace(sHTML, "$ONETIMEGUI$", "")
        End If
        If envm.bDayCodeAllowed Then
            mydebug.message("a", "userdefaults.adding DAY CODE GUI", "")
            sHTML = Replace(sHTML, "$DAYCODEGUI$", sDayCodeGUI)
        Else
            sHTML = Replace(sHTML, "$DAYCODEGUI$", "")
        End If
        If envm.bSoftTokenAllowed Then
            mydebug.message("a", "userdefaults.adding Soft Token GUI", "")
            sHTML = Replace(sHTML, "$SOFTTOKENGUI$", sSoftTokenGUI)
        Else
            sHTML = Replace(sHTML, "$SOFTTOKENGUI$", "")
        End If
        If envm.bAllowYubikey Then
            sHTML = Replace(sHTML, "$YUBIKEYGUI$", sYubikeyGUI)
        Else
            sHTML = Replace(sHTML, "$YUBIKEYGUI$", "")
        End If
        If envm.bVoiceCallAllowed Then
            mydebug.message("a", "userdefaults.adding Voice Call GUI", "")
            sHTML = Replace(sHTML, "$VOICECALLGUI$", sVoiceCallGUI)
        Else
            sHTML = Replace(sHTML, "$VOICECALLGUI$", "")
        End If
        ' Static codes are offered only when the current admin is not a help-desk admin and static
        ' codes are allowed. Both must hold.
        If Not bHelpDeskAdmin And envm.bStaticCodeAllowed Then
            mydebug.message("a", "userdefaults.adding static code", "")
            sHTML = Replace(sHTML, "$STATICCODEADMIN$", sStaticGUI)
        Else
            sHTML = Replace(sHTML, "$STATICCODEADMIN$", "")
        End If
        If envm.bTmpCodeAllowed Then
            mydebug.message("a", "userdefaults.adding tmp code", "")
            sHTML = Replace(sHTML, "$TMPCODEADMIN$", sTmpGUI)
        Else
            sHTML = Replace(sHTML, "$TMPCODEADMIN$", "")
        End If
        If envm.bOffLineAdminGUI Then
            mydebug.message("a", "userdefaults.adding Off-Line GUI", "")
            ' Replace is a single pass, so the $OFFLINE$ token inside the inserted fragment is
            ' left in place and not replaced again.
            sHTML = Replace(sHTML, "$OFFLINE$", sOffLineGUI)
        Else
            sHTML = Replace(sHTML, "$OFFLINE$", "")
        End If
        ' A help-desk setting takes precedence over password-with-secret-questions. Both branches
        ' insert the same fragment and differ only in the label placed in its $HELPDESKPASSWORD$
        ' token, which exists only after the $HELPDESK$ replacement on the line before.
        If envm.bHelpdesk_Enabled Then
            mydebug.message("a", "userdefaults.adding HelpDesk GUI", "")
            sHTML = Replace(sHTML, "$HELPDESK$", sHelpDeskGUI)
            sHTML = Replace(sHTML, "$HELPDESKPASSWORD$", "Self Help Desk")
        ElseIf envm.bPassword_Enabled And envm.bUse_Secret_Questions Then
            mydebug.message("a", "userdefaults.adding SecurPassword Secret Questions GUI", "")
            sHTML = Replace(sHTML, "$HELPDESK$", sHelpDeskGUI)
            sHTML = Replace(sHTML, "$HELPDESKPASSWORD$", "SecurPassword")
        Else
            sHTML = Replace(sHTML, "$HELPDESK$", "")
        End If
        mydebug.message("a", "userdefaults.sLdapType = " & admin.sLdapType, "")
        ' The ADAM check comes first and ignores sPinSource. All comparisons are case-sensitive,
        ' and any sPinSource other than "LORVILIN" or "NONE" shows the directory password message.
        If admin.sLdapType = "ADAM" Then
            If admin.bLdapPasscodeOnly Then
                sHTML = Replace(sHTML, "$PINGUI$", strMSgADAM)
            Else
                sHTML = Replace(sHTML, "$PINGUI$", sPinGUI)
            End If
        Else
            mydebug.message("a", "userdefaults.sLdapType = " & envm.sPinSource, "")
            If envm.sPinSource = "LORVILIN" Then
                sHTML = Replace(sHTML, "$PINGUI$", sPinGUI)
            ElseIf envm.sPinSource = "NONE" Then
                sHTML = Replace(sHTML, "$PINGUI$", strMSgADAM)
            Else
                sHTML = Replace(sHTML, "$PINGUI$", sPinGUIAD)
            End If
        End If

        ' The full mobile entry with its send radio is shown if SMS or voice calls are allowed.
        ' Otherwise the hidden-field variant keeps the mobile value in the form.
        If envm.bAllowPasscodeviaSMS Or envm.bVoiceCallAllowed Then
            sHTML = Replace(sHTML, "$MOBILEENTRY$", sMobileSend)
        Else
            sHTML = Replace(sHTML, "$MOBILEENTRY$", sMobile)
        End If
        ' Three layouts. Email allowed gives a send-to-email radio. Neither SMS nor email gives a
        ' plain enrol-email field. SMS without email gives an indented email field and pre-checks
        ' the mobile radio through $METHOD1$.
        If envm.bAllowPasscodeviaEmail Then
            sHTML = Replace(sHTML, "$EMAIL$", sEmailSend)
        Else
            If Not envm.bAllowPasscodeviaSMS And Not envm.bAllowPasscodeviaEmail Then
                sHTML = Replace(sHTML, "$EMAIL$", sEmail)
            Else
                sHTML = Replace(sHTML, "$EMAIL$", sEmail2)
                sHTML = Replace(sHTML, "$METHOD1$", "checked")
            End If
        End If
        ' This must run after $MOBILEENTRY$ is replaced, because the $SENDSIMPLESMS$ token only
        ' exists inside the mobile fragment inserted there.
        If envm.bAllowPasscodeviaSMS Then
            sHTML = Replace(sHTML, "$SENDSIMPLESMS$", sSendText)
        Else
            sHTML = Replace(sHTML, "$SENDSIMPLESMS$", "")
        End If
        If AppEnvironment.bRadiusAttribGUI Then
            mydebug.message("a", "userdefaults.adding Radius Attribute GUI", "")
            sHTML = Replace(sHTML, "$ATTRIBUTEGUI$", sRadiusGUI)
            ' $RADIUSHELPURL$ is filled right after the attributes fragment is inserted, since
            ' that fragment is where this token is expected to come from.
            sHTML = sHTML.Replace("$RADIUSHELPURL$", sRadiusHelp)
        Else
            sHTML = Replace(sHTML, "$ATTRIBUTEGUI$", "")
        End If
        ' The error token is always cleared here, so this function always produces a page with no
        ' create-user error text.
        sHTML = Replace(sHTML, "$CREATEUSERERR$", "")
        ' Directory type "ADAM" offers deleting the user as the removal choice. Every other type
        ' offers unmanaging, with the matching posted value.
        If admin.sLdapType = "ADAM" Then
            sHTML = Replace(sHTML, "$UNMANAGE_DELETE$", sDeleteDeletedChoice)
            sHTML = Replace(sHTML, "$VALUEUNMANAGED$", "DeleteUser")
        Else
            sHTML = Replace(sHTML, "$UNMANAGE_DELETE$", sDeleteUnmanagedChoice)
            sHTML = Replace(sHTML, "$VALUEUNMANAGED$", "Unmanage")
        End If
        Return sHTML
hell:
        ' An error in any step is logged and skipped, so the page is still returned with the
        ' remaining replacements applied.
        If (Err.Number <> 0) Then
            mydebug.message("a", "userdefaults.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
        Return userdefaults
    End Function
    ''' <summary>
    ''' Appends a fixed suffix to sKey and returns it. Because sKey is ByRef, the caller's variable
    ''' is changed as well, so calling it twice on the same variable appends the suffix twice.
    ''' </summary>
    Private Function obviscate(ByRef sKey As String) As String
        sKey = sKey & "KEY_SUFFIX_PLACEHOLDER"
        Return sKey
    End Function

End Module
