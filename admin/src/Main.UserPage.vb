' Builds and sends the user-edit page for one directory user, chosen by the dn and domain query
' values or passed in as an already-loaded admin object. goUSER first checks the caller's admin
' rights and domain scope, then loads the user.html template, applies licensing, the menu bar and
' domain setup, and fills it by replacing $NAME$ placeholders. When the user is not found, the
' form gets default values taken from EnvironmentConfig. Otherwise it shows the stored settings.
' Placeholders are filled in a fixed order, and some appear in several branches, so the first
' replacement that reaches a token decides what the page shows. The finished page is wrapped in
' the users frame template and sent with send_data.
Imports System.Web
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.DirectoryServices
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Security.Principal
Imports System.Threading
Imports SerialNET
Imports System.Management
Imports System.Web.Script.Serialization
Imports lorvilin
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports FENDANIX.SMS.SmppClient

Partial Module Main
    ''' <summary>
    ''' Renders the page into the shared PageHtml. When usr is supplied, it replaces the
    ''' module-level admin and no directory lookup runs. Because sMode then stays Nothing,
    ''' Left(sMode, 4) returns an empty string and a supplied user always takes the known-user
    ''' branch. Any runtime error jumps to err_handler, which logs it and resumes at the next
    ''' statement, so rendering carries on with whatever PageHtml holds at that point.
    ''' </summary>
    Private Sub goUSER(Optional usr As lorvilin.admin = Nothing)
        On Error GoTo err_handler
        Dim sMode As String
        Dim bGotUser As Boolean
        Dim sError As String
        Dim bSecond As Boolean
        Dim sLoginID As String
        mydebug.message("a", "############ goUSER.Called ##############", "")
        Dim sCreateUserButton As String = "<button type=""submit"" alt=""Create User"" name=""btnSource"" value=""createuser"" class=""btn btn-primary"">Create User</button>"
        ' This markup contains the $MBHIDDEN$ token. It must go into the page before the later
        ' $MBHIDDEN$ fills run, or the checkbox would keep the raw token.
        Dim sPrivateMobileNumber As String = "<span>Private</span><INPUT id=mbhidden type=checkbox name=mbhidden $MBHIDDEN$>" & _
            "&nbsp;&nbsp;<td><INPUT id=UserCreateMobile type=image src=""images/buttons/user_create_mobile.png"" name=UserCreateMobile></td>"

        ' This variant has a pre-checked hidden field and no $MBHIDDEN$ token, so the later
        ' private-mobile fills find nothing to change when this markup is used.
        Dim sPrivateMobileNumber2 As String = "<input id=mbhidden type=hidden name=mbhidden checked>" & _
            "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<td><INPUT id=UserCreateMobile type=image src=""images/buttons/user_create_mobile.png"" name=UserCreateMobile></td>"

        ' Only full admins and help desk admins may open this page. Every other role gets an error
        ' page and nothing else runs.
        If bFullAdmin = True Or bHelpDeskAdmin = True Then
            mydebug.message("a", "goUSER.user menu is allowed", "")
        Else
            mydebug.message("a", "goUSER.user menu is blocked sending error", "")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If


        bGotUser = False
        sError = ""
        bSecond = False
        sLoginID = ""
        Dim sDaysCount As String
        Dim sDN As String = ""
        Dim sDomain As String = ""

        ' dn and domain are optional. A missing or blank value leaves an empty string, which is
        ' then passed to the directory calls below.
        If IsNullOrBlank(nvQuery, "dn") = False Then
            sDN = seURLDecode(nvQuery.Item("dn"))
        End If

        If IsNullOrBlank(nvQuery, "domain") = False Then
            sDomain = seURLDecode(nvQuery.Item("domain"))
        End If
        mydebug.message("a", "goUSER.DN=" & sDN, "")
        mydebug.message("a", "goUSER.Domain Number=" & sDomain, "")

        ' Selects the directory connection for the requested domain number before the DN is
        ' validated against it. GetSafeDN signals rejection with a result that starts with "ERR",
        ' and the request stops there.
        seldap.remoteldap(sDomain)
        sDN = seldap.GetSafeDN(sDN)
        If sDN.StartsWith("ERR") Then
            Senderror("Access Denied, this user is not a member of your domain", False)
            Exit Sub
        End If

        mydebug.message("a", "goUSER.sDN=" & sDN, "")

        ' Help desk admins are limited to their own domain unless multi-domain help desk access is
        ' enabled. Full admins skip this block entirely.
        If AppEnvironment.bAllow_Helpdesk_MultiDomain = False And bHelpDeskAdmin = True Then 'restrict the help desk admin if bAllow_Helpdesk_MultiDomain=not checked
            If sHelpdeskAdmin_DomainNumber <> sDomain Then
                Senderror("Access Denied, this user is not a member of your domain", False)
                Exit Sub
            Else
                mydebug.message("a", "goUSER.Helpdesk user detected, setting domain number to " & sHelpdeskAdmin_DomainNumber, "")
                sDomain = sHelpdeskAdmin_DomainNumber

                'Helpdesk user group check done here
                seldap.sUserID = sAdministrator
                seldap.getldapuser()
                seldap.getgroup()
                If seldap.sGroupFilter <> "" Then
                    seldap.sDN = sDN
                    Dim sGotError As String = seldap.checkgroup
                    mydebug.message("a", "goUSER.checkgroup returned " & sGotError, "")
                    If sGotError <> "OK,True" Then
                        Senderror("Access Denied, this user is not a member of your allowed group", False)
                        Exit Sub
                    End If
                End If
            End If

        End If
        ' The template can differ per domain and per administrator. A result of exactly "ERROR"
        ' from dolicense ends the request without further output from this method.
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "user.html", sAdministrator)

        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then
            Exit Sub
        End If
        PageHtml = menubar(PageHtml, "user")
        ' The name is resolved from the requested number, and sSelectedDomainNumber is then
        ' derived back from that name. Both shared values are set before domainsetup fills the
        ' domain parts of the page.
        Dim sDomainName As String = getdomainname(sDomain)
        sSelectedDomain = sDomainName
        sSelectedDomainNumber = domainnumber(sSelectedDomain)
        PageHtml = domainsetup(PageHtml, sDomainName, False, False)
        ' Without a supplied user, the admin object is pointed at the requested domain and the
        ' user is loaded by DN. listuser's result is kept in sMode: a value starting with "ERR,"
        ' means the user could not be loaded.
        If usr Is Nothing Then
            admin.sDomainNumber = sDomain
            EnvironmentConfig.SwitchDomain(sDomain)

            sMode = ""
            sMode = admin.listuser(sDN)
        Else
            admin = usr
        End If

        PageHtml = userdefaults(PageHtml)
        ' The create-user button appears only when sConfigs contains the LdapType marker tested
        ' here or when OpenLDAP user editing is enabled. Otherwise the placeholder is cleared.
        If InStr(AppEnvironment.sConfigs, "LdapType=ADAM") > 0 Or AppEnvironment.bOpenLdapUserEdit = True Then
            PageHtml = Replace(PageHtml, "$CREATEUSERBUTTON$", sCreateUserButton)
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$CREATEUSERBUTTON$", "")
        End If

        If EnvironmentConfig.bPrivateMobileGUI = True Then
            PageHtml = Replace(PageHtml, "$PRIVATEMOBILENUMBER$", sPrivateMobileNumber2)
        Else
            PageHtml = Replace(PageHtml, "$PRIVATEMOBILENUMBER$", sPrivateMobileNumber)
        End If
        ' Unknown-user branch: it fills a complete set of defaults. The status is unmanaged, no
        ' admin role is set, offline and help desk enrolment are checked, the failed-login count
        ' is zero, and PIN, static password and key serials are empty.
        If Left(sMode, 4) = "ERR," Then
            mydebug.message("a", "goUSER.UNKNOWN USER, setting defaults", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEENABLED$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEICE$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEUNMANAGED$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDISABLED$", "")


            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINFULL$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINCONFIG$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINLOG$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINHELPDESK$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINNONE$", "selected")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ADMIN$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OFFLINE$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPDESK$", "checked")

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PIN$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FAILEDLOGIN$", "0")

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICPW$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYSERIAL$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYNEWSERIAL$", "")

            ' The default authentication mode follows a priority chain over the configuration
            ' flags. One-time preload wins, then three codes, then real-time codes, then soft
            ' token, then voice call. For example, with both preload and three codes allowed, the
            ' passcode is checked and three codes stays unchecked.
            If EnvironmentConfig.bOneTimePreLoadAllowed = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")

                If EnvironmentConfig.bRealTimeDefault = True Then
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIME$", "checked")
                Else
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIME$", "")
                End If
            ElseIf EnvironmentConfig.bOneTimeThreeCodesAllowed = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                ' Real-time is pre-selected only when it is both the default and enabled. Any
                ' other combination selects three codes instead.
                If EnvironmentConfig.bRealTimeDefault = True And EnvironmentConfig.bRealTimeCodes = True Then
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIME$", "checked")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                Else
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIME$", "")
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "checked")
                End If

            ElseIf EnvironmentConfig.bRealTimeCodes = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIME$", "checked")
            ElseIf EnvironmentConfig.bSoftTokenAllowed = True Then
                admin.Mode = admin.eMode.SoftToken

            ElseIf EnvironmentConfig.bVoiceCallAllowed = True Then
                admin.Mode = admin.eMode.VoiceCall

            End If

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODENONE$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LASTLOGINDATE$", "")

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$WEEKEND$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$METHOD1$", "checked")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$METHOD2$", "")
            ' A new user's private-mobile box follows the enrolment default. This is filled before
            ' the later $MBHIDDEN$ fill, so that later fill has nothing left to change here.
            If EnvironmentConfig.bEnrolMobilePrivate = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MBHIDDEN$", "checked")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MBHIDDEN$", "")
            End If
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SELECTEDHELPDESKGROUP$", " ")


            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EXPIREDAYS$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDONTEXPIRE$", "selected")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEEXPIRE$", "")

            If admin.bSimpleSMS = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SIMPLESMS$", "checked")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SIMPLESMS$", "")
            End If

            'set these to defaults cause they are needed for temp user code to work. otherwise it errors
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            ' Start and end of the temporary-user window are both set to the current moment. For
            ' example, at 14:05 both hour fields show 14.
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTMONTH$", Now.ToString("MMM"))
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTDAY$", Now.Day)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTYEAR$", Now.Year)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTHOUR$", Now.Hour)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDMONTH$", Now.ToString("MMM"))
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDDAY$", Now.Day)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDYEAR$", Now.Year)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDHOUR$", Now.Hour)


            ' "ERR, Unknown User" is the expected not-found reply and shows no message. Any other
            ' ERR reply is kept in sError and shown through $OK$ at the end.
            If sMode <> "ERR, Unknown User" Then
                mydebug.message("a", "goUSER Error returned " & sMode, "")
                sError = sMode
            End If

            ' bGotUser is only set on this not-found path. Further down it decides whether an
            ' empty mobile is filled with the configured default number.
            bGotUser = True
        Else
            ' Known-user branch: Enabled shows as enabled. Ice shows only while sIceMaxUsers isn't
            ' "0", so an Ice user on a system with sIceMaxUsers "0" shows as Disabled, as does
            ' every other value.
            If admin.Enabled = admin.eEnabled.Enabled Then
                mydebug.message("a", "goUSER.Selecting Enabled", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEENABLED$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEICE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDISABLED$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEUNMANAGED$", "")
            ElseIf admin.Enabled = admin.eEnabled.Ice And sIceMaxUsers <> "0" Then 'if password is ice mode
                mydebug.message("a", "goUSER.Selecting ICE", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEENABLED$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEICE$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDISABLED$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEUNMANAGED$", "")
            Else
                mydebug.message("a", "goUSER.Selecting Disabled", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEENABLED$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEICE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDISABLED$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEUNMANAGED$", "")
            End If
            ' A temporary user gets the expire option selected and its day count. For other users
            ' $EXPIREDAYS$ stays in the page until the offline fill below.
            If admin.bTempUser = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDONTEXPIRE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEEXPIRE$", "selected")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EXPIREDAYS$", admin.iTempUserDays)
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDONTEXPIRE$", "selected")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEEXPIRE$", "")
            End If
            ' The window dates come from the stored user. Any hour or day formatting follows the
            ' thread culture in force at this point.
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTMONTH$", admin.dTempUserStartDate.ToString("MMM"))
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTDAY$", admin.dTempUserStartDate.Day)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTYEAR$", admin.dTempUserStartDate.Year)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERSTARTHOUR$", admin.dTempUserStartDate.Hour)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDMONTH$", admin.dTempUserEndDate.ToString("MMM"))
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDDAY$", admin.dTempUserEndDate.Day)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDYEAR$", admin.dTempUserEndDate.Year)
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TEMPUSERENDHOUR$", admin.dTempUserEndDate.Hour)


            ' Sets the admin-role select. The help desk group value appears only for help desk and
            ' log admins, and every other role gets a single space.
            If admin.Admin = admin.eAdmin.Full Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINFULL$", "selected")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINHELPDESK$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINLOG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINCONFIG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINNONE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SELECTEDHELPDESKGROUP$", " ")
            ElseIf admin.Admin = admin.eAdmin.HelpDeskAdmin Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINFULL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINHELPDESK$", "selected")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINLOG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINCONFIG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINNONE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SELECTEDHELPDESKGROUP$", admin.sHelpDeskGroup)

            ElseIf admin.Admin = admin.eAdmin.LogAdmin Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINFULL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINHELPDESK$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINLOG$", "selected")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINCONFIG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINNONE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SELECTEDHELPDESKGROUP$", admin.sHelpDeskGroup)

            ElseIf admin.Admin = admin.eAdmin.Config Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINFULL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINHELPDESK$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINLOG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINCONFIG$", "selected")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINNONE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SELECTEDHELPDESKGROUP$", " ")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINFULL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINHELPDESK$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINLOG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINCONFIG$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEADMINNONE$", "selected")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SELECTEDHELPDESKGROUP$", " ")
            End If

            ' For temporary users $EXPIREDAYS$ was already filled above, so these fills only touch
            ' the day count for non-temporary users. Offline users get a space there, and other
            ' users get an empty string.
            If admin.bOffline = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OFFLINE$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EXPIREDAYS$", " ")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OFFLINE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EXPIREDAYS$", "")
            End If
            If admin.bHelpdesk_Enrol = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPDESK$", "checked")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPDESK$", "")
            End If

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PIN$", admin.sPin)
            ' Only SendMode Email selects the second method. Every other value, including unset,
            ' selects the first.
            If admin.SendMode = lorvilin.admin.eSendMode.Email Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$METHOD1$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$METHOD2$", "checked")
            Else

                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$METHOD1$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$METHOD2$", "")
            End If
            If admin.bSimpleSMS = True Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SIMPLESMS$", "checked")
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SIMPLESMS$", "")
            End If
            ' Fills the failed-login count from the stored user. The later $FAILEDLOGIN$ fill then
            ' only applies where the token is still present.
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FAILEDLOGIN$", admin.sFailed)

            mydebug.message("a", "goUSER.User mode = " & admin.Mode.ToString, "")
            ' Selects the user's stored mode. Each branch checks one mode radio, clears the
            ' others, and clears the fields that belong to other modes. Any mode not listed here
            ' falls to the one-time passcode default.
            If admin.Mode = admin.eMode.StaticPW Then ''if user is static password mode
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESOFTTOKEN$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                ' The static password is written as a complete value attribute after webdisplay
                ' processing, so the template must hold the token where an attribute is expected.
                PageHtml = Replace(PageHtml, "$STATICPW$", "value=""" & secommon.webdisplay(admin.sPassword) & """")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPDAYS$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPPASSWORD$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYONLY$", "")

            ElseIf admin.Mode = admin.eMode.SoftToken Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESOFTTOKEN$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPDAYS$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPPASSWORD$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$WEEKEND$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYONLY$", "")
            ElseIf admin.Mode = admin.eMode.VoiceCall Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESOFTTOKEN$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPDAYS$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPPASSWORD$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$WEEKEND$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                ' The hash-only option is filled only in this branch, so other modes leave the
                ' $VOICECALLHASHONLY$ token untouched here.
                If admin.bVoiceCall_HashOnly = True Then
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VOICECALLHASHONLY$", "checked")
                Else
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$VOICECALLHASHONLY$", "")
                End If
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYONLY$", "")

            ElseIf admin.Mode = admin.eMode.TempPass Then ''if user is temporary password mode
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESOFTTOKEN$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                ' The day count goes in as an unquoted value attribute, while the temporary
                ' password is quoted, and both pass through webdisplay.
                PageHtml = Replace(PageHtml, "$TMPDAYS$", "value=" & secommon.webdisplay(admin.iTmpDays))
                PageHtml = Replace(PageHtml, "$TMPPASSWORD$", "value=""" & secommon.webdisplay(admin.sTmpPassword) & """")
                If admin.bTmpNotLost = True Then
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$NOTLOST$", "checked")
                Else
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$NOTLOST$", "")
                End If
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYONLY$", "")

            ElseIf admin.Mode = admin.eMode.dayCodes Then ''if user is a Day Codes mode
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESOFTTOKEN$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                ' Day-code users show their own day count here. For everyone else the configured
                ' sDays fills $DAYS$ near the end.
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DAYS$", admin.iNumDays)
                If admin.bWeekend = True Then
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$WEEKEND$", "checked")
                Else
                    PageHtml = secommon.SafeHTMLReplace(PageHtml, "$WEEKEND$", "")
                End If
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPDAYS$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPPASSWORD$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYONLY$", "")
            ElseIf admin.Mode = admin.eMode.YubikeyOnly Then ''if user is Yubikey Only mode
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESOFTTOKEN$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPDAYS$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPPASSWORD$", "")
                ' Key-only users get the key-chosen box checked here, ahead of the serial-based
                ' fill further down.
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYCHOSEN$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYONLY$", "checked")

            Else ''default to a one time passcode
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEPASSCODE$", "checked")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESOFTTOKEN$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODETMPPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEDAYCODE$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODESTATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MODEVOICECALL$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$STATICPW$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPDAYS$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$TMPPASSWORD$", "")
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYONLY$", "")
            End If

            If admin.sYubikeyEnrol Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYNEWSERIAL$", admin.sYubikeyEnrol)
            Else
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYNEWSERIAL$", "")
            End If


        End If
        ' The push type is filled for both known and unknown users from whatever the admin object
        ' holds.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PUSHTYPE$", admin.sOneSwipePushType)


        ' These run after both branches. Where $REALTIME$ or $THREECODES$ was already filled
        ' above, such as the unknown-user defaults, the page keeps that earlier value.
        If admin.Mode = admin.eMode.Realtime Then ''is user is a Real time Passcode user
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIME$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$REALTIME$", "")
        End If
        If admin.Mode = admin.eMode.ThreeCodes Then ''is user is a three codes user
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$THREECODES$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LOGINID$", admin.sUserID)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USER$", admin.sDN)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DOMAIN$", sDomain)
        ' Builds a display form of the DN by turning commas into spaces and dropping backslashes.
        ' For example, CN=A\,B,OU=X becomes CN=A B OU=X.
        sDaysCount = secommon.SafeHTMLReplace(admin.sDN, ",", " ")
        sDaysCount = secommon.SafeHTMLReplace(sDaysCount, "\", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$USER2$", sDaysCount)
        ' Both spellings of the PIN length token receive the same configured length, so templates
        ' using either one are filled.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINLENTGH$", EnvironmentConfig.iPinLength)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINMESSAGE$", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PINLENGTH$", EnvironmentConfig.iPinLength)
        Dim sMB As String
        ' sMB is empty in both branches, so the mobile written below is the stored value
        ' unchanged.
        If admin.bHiddenMobile = True Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MBHIDDEN$", "checked")
            sMB = ""

        Else

            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MBHIDDEN$", "")
            sMB = ""
        End If
        ' "DELETE" is treated as no mobile. An empty mobile gets the configured default number
        ' only for a user that was not found, and for known users the field is left without a
        ' value.
        If admin.sMobile = "DELETE" Then admin.sMobile = ""
        If admin.sMobile = "" Then
            If bGotUser = True Then
                mydebug.message("a", "goUSER.setting default mobile number to " & EnvironmentConfig.sMobileNumberDefault, "")
                PageHtml = Replace(PageHtml, "$MOBILE$", "value=""" & secommon.webdisplay(EnvironmentConfig.sMobileNumberDefault) & """")


            Else
                PageHtml = Replace(PageHtml, "$MOBILE$", "")
            End If

        ElseIf admin.sMobile = "User Enrol" Or Left(admin.sMobile, 1) = 0 Then
            PageHtml = Replace(PageHtml, "$MOBILE$", "value=""" & secommon.webdisplay(admin.sMobile) & """")
        Else
            PageHtml = Replace(PageHtml, "$MOBILE$", "value=""" & secommon.webdisplay(sMB & admin.sMobile) & """")
        End If
        If admin.sEmail = "" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EMAIL$", "")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EMAIL$", admin.sEmail)
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FAILEDLOGIN$", admin.sFailed)
        ' Fallback fills for placeholders a branch may have left. Where a branch already filled
        ' $DAYS$ or $WEEKEND$, these calls leave the page unchanged.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DAYS$", EnvironmentConfig.sDays)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$WEEKEND$", "")
        ' The password length hint depends on the PIN source. "WINDOWS" gives 6 digits, and any
        ' other source gives the longer limit.
        If EnvironmentConfig.sPinSource = "WINDOWS" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAX$", "must be 6 digits long")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PWLENGTH", "6")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAX$", "upto 14 long")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PWLENGTH", "13")
        End If

        Dim sLastLogin As String = ""
        ' Strips the "User last logged in" prefix and surrounding spaces, so only the remaining
        ' date text is shown. An unknown user already had this token emptied earlier.
        sLastLogin = admin.sLastLogInDate.Replace("User last logged in", "").Trim()
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LASTLOGINDATE$", sLastLogin)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYSERIAL$", admin.sYubikeySerialNumber)
        ' A stored key serial pre-checks the key option. Without a serial the box stays unchecked
        ' unless the key-only branch checked it earlier.
        If admin.sYubikeySerialNumber <> "" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYCHOSEN$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$YUBIKEYCHOSEN$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RESEND$", "")
        ' $OK$ shows any unexpected listuser error. It is empty for known users and for a plain
        ' unknown user.
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OK$", sError)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RESENDMESSAGE$", "")

        ' The filled page becomes the $CONTENT$ of the users frame template, and the combined HTML
        ' is what gets sent.
        Dim sMenubar As String = GetTemplate("users", True)
        PageHtml = sMenubar.Replace("$CONTENT$", PageHtml)

        Call send_data(PageHtml, "")
        Exit Sub
err_handler:
        ' Any nonzero error number is logged, and execution resumes after the failing statement,
        ' so a single failed fill does not stop the page from being sent.
        If (Err.Number) Then
            mydebug.message("a", "goUSER.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub
End Module
