' Runs a step-by-step wizard that finds directory users over LDAP and then enrols, re-enrols,
' unmanages or deletes them through the admin object, sending the enrolment by SMS, e-mail or
' voice call. A search step (find unmanaged users, find managed users, or import a user list from
' a file) fills the shared Users collection or sImportFile and sets bButton1. The find-mobiles and
' find-emails steps narrow that set and set bButton3 and bButton11, and the list, deploy and
' unmanage steps refuse to run until the matching flag is set. Before each directory operation,
' the domain chosen in ComboBox1 is mapped to a domain number and loaded into seldap, envm and
' admin. Long loops poll bStop between users and pump the message loop so the stop button can end
' them, and most handlers log errors and resume at the following statement instead of aborting.
Imports Microsoft.Win32

Public Class Form1
    Dim admin As New lorviLin.admin
    Dim mydebug As New mydebug
    Dim env As New AppSettings
    Dim envm As New ModeSettings
    Dim seldap As New lorvilin.seldap
    Dim aes As New AesCipher
    ''' <summary>
    ''' Result set of the most recent search call. Listing, deployment and unmanaging walk this
    ''' collection, so any later search replaces the users those steps act on.
    ''' </summary>
    Private Users As System.DirectoryServices.SearchResultCollection
    ''' <summary>
    ''' Suffix appended to the server in the LDAP path built by search: either empty or a slash
    ''' followed by a base DN.
    ''' </summary>
    Private sMyLdapBase As String
    ''' <summary>
    ''' Set once a working user set exists, either by one of the find routines or by a file import.
    ''' It gates the mobile, e-mail, list and unmanage steps, and it is Friend so it can also be set
    ''' from outside the form.
    ''' </summary>
    Friend bButton1 As Boolean
    ''' <summary>
    ''' Set by the find-mobiles step; gates the listing of users without mobiles, SMS deployment and
    ''' listusers(2).
    ''' </summary>
    Private bButton3 As Boolean
    ''' <summary>
    ''' Set by the find-emails step; gates e-mail deployment, the listing of users without e-mail
    ''' and listusers(3).
    ''' </summary>
    Private bButton11 As Boolean
    ''' <summary>
    ''' Cleared at the start of each long loop and set by the stop button; the loops test it after
    ''' every user.
    ''' </summary>
    Private bStop As Boolean
    ''' <summary>
    ''' Object class used in filters: user for directory types starting with AD, inetorgperson
    ''' otherwise. It is set by search and by the find routines, so the find-mobiles and find-emails
    ''' filters depend on a search having run first.
    ''' </summary>
    Private sObjectClass As String
    ''' <summary>
    ''' When set, search walks every result, decrypts the user's stored data and redeploys e-mail
    ''' enrolment to users whose data carries the selected markers.
    ''' </summary>
    Private bUncompletedEmailEnrol As Boolean = False
    ''' <summary>
    ''' Together with bUncompletedEmailEnrol, makes search only count matching users instead of
    ''' redeploying them, and makes listusers keep only matching users. It stays set until another
    ''' find button clears it.
    ''' </summary>
    Private bCountEmailEnrol As Boolean = False
    ''' <summary>
    ''' Import-mode lists, each made of CR LF terminated lines, one per user. The found lists hold
    ''' userid,value entries (the value is a mobile or an e-mail address, followed in ADAM files by
    ''' further fields). The missing lists hold userids without a value, sometimes tagged with the
    ''' reason.
    ''' </summary>
    Private sMissingMobiles As String
    Private sFoundMobiles As String
    Private sMissingEmails As String
    Private sFoundEmails As String
    ''' <summary>
    ''' Template path relative to env.sDirData; the link label opens it, and the method radio
    ''' buttons replace it.
    ''' </summary>
    Private sEmailTemplate As String
    ''' <summary>
    ''' Guard that stops the Three Codes and Real Time handlers from reacting to each other's
    ''' programmatic unchecking.
    ''' </summary>
    Private bChange As Boolean
    ''' <summary>
    ''' ServerBind by default; search switches it to Encryption when the active server string ends
    ''' in 636.
    ''' </summary>
    Private AuthType As DirectoryServices.AuthenticationTypes = DirectoryServices.AuthenticationTypes.ServerBind
    ''' <summary>
    ''' When set, the warnings for sending to more than 100 users and the unmanage confirmation are
    ''' skipped.
    ''' </summary>
    Friend bAuto As Boolean = False
    ''' <summary>
    ''' Read during load; True forces debug logging on whatever the configuration says.
    ''' </summary>
    Friend bDebug As Boolean
    ''' <summary>
    ''' Domain to select when the form loads; empty selects the primary domain.
    ''' </summary>
    Friend sDomain As String
    ''' <summary>
    ''' When non-empty, listusers writes its list straight to this path, overwriting it, instead of
    ''' asking through a save dialog.
    ''' </summary>
    Friend sListToFile As String
    ''' <summary>
    ''' Full text of the imported user file, one user per CR LF separated line.
    ''' </summary>
    Friend sImportFile As String
    ''' <summary>
    ''' True after a file import and False after a directory search. Steps read the import lists
    ''' when it is set and the Users collection otherwise.
    ''' </summary>
    Friend bImport As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any error here is logged and execution resumes at the statement after the failing one. A
        ' failed step, such as a missing header image, therefore does not stop the rest of the
        ' form from being set up. The other handlers use the same pattern.
        On Error GoTo enderror
        mydebug.sDebugFile = "deploy.txt"
        admin.sDebugFile = "deploy.txt"
        admin.bDebug = mydebug.bDebug
        Dim k As Object
        Dim sHome As String
        ' The install directory is read from the local machine registry, and without the key the
        ' load stops here, before any settings are read. The value is used as a prefix with no
        ' separator added, so it has to end in a path separator.
        k = Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Security Server", False)
        If Not (k Is Nothing) Then
            sHome = k.GetValue("InstallDir", 0)
            k.Close()
        Else
            MsgBox("Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server")
            Exit Sub
        End If
        ' Settings must be loaded before anything else. env supplies the data directory, domain
        ' lists, key and flags used throughout the form, and envm supplies the mode settings for
        ' domain 1.
        env.getconfig(AppSettings.DebugType.Debug_deploy, sHome, False)
        envm.getconfig("1")
        PictureBox7.Image = System.Drawing.Image.FromFile(sHome & "deploy\images\header.png")
        ' A caller can force debug logging by setting bDebug before the form loads; the resulting
        ' flag is then copied into mydebug and admin before admin is initialised.
        If bDebug Then
            env.bDebug = True
        End If
        mydebug.bDebug = env.bDebug
        mydebug.get_password_list()
        admin.bDebug = env.bDebug
        admin.Init()
        mydebug.message("a", "Form1_Load.sDomain=" & sDomain, "")
        ' Drops the link the label was created with, so Links(0) becomes the single link to the
        ' current template. The radio button handlers rely on there being exactly one link when
        ' they replace it.
        LinkLabel1.Links.Remove(LinkLabel1.Links(0))
        ' The template is picked from the first allowed method in this order: one-time or
        ' real-time codes, then soft token, then voice call. If none is allowed it falls back to
        ' the mobile number template.
        If envm.bOneTimePreLoadAllowed Or envm.bOneTimeThreeCodesAllowed Or envm.bRealTimeCodes Then
            sEmailTemplate = "\MAILTEMPLATE\mobilenumberenrol.txt"
        ElseIf envm.bSoftTokenAllowed Then
            sEmailTemplate = "\MAILTEMPLATE\softtokenenrol.txt"
        ElseIf envm.bVoiceCallAllowed Then
            sEmailTemplate = "\MAILTEMPLATE\voicecallenrol.txt"
        Else
            sEmailTemplate = "\MAILTEMPLATE\mobilenumberenrol.txt"
        End If
        LinkLabel1.Links.Add(0, LinkLabel1.Text.Length, env.sDirData & sEmailTemplate)
        ComboBox1.Items.Add(env.sLdapPrimaryDomain)
        Dim sOutput As String
        Dim dApart As String
        Dim sPart() As String
        sOutput = ""
        ' sLdapMultiDomain is a comma list of number=name pairs, and each number adds one name:
        ' the first entry for a number wins. For example, 2=corp,3=lab,2=old adds corp and lab,
        ' and skips old because sOutput already reads 2,3,.
        sPart = Split(env.sLdapMultiDomain, ",")
        For Each dApart In sPart
            If dApart <> "" Then
                Dim sKey As String
                sKey = Strings.Left(dApart, InStr(dApart, "=") - 1)
                Dim sOutputPart() As String
                Dim sApart As String
                Dim bFound As Boolean = False
                ' sOutput holds the domain numbers seen so far. Splitting it and comparing whole
                ' items keeps numbers such as 2 and 20 distinct.
                sOutputPart = Split(sOutput, ",")
                For Each sApart In sOutputPart
                    If sApart = sKey Then
                        bFound = True
                        Exit For
                    End If
                Next
                If Not bFound Then
                    ComboBox1.Items.Add(Mid$(dApart, InStr(dApart, "=") + 1))
                    sOutput = sOutput & sKey & ","
                End If
            End If
        Next
        ' Setting the selection raises SelectedIndexChanged, which loads that domain into seldap,
        ' envm and admin and sets the import format labels.
        If sDomain = "" Then
            ComboBox1.SelectedItem = env.sLdapPrimaryDomain
        Else
            ComboBox1.SelectedItem = sDomain
        End If
        ' The Real Time and Three Codes options are shown only when the mode settings allow them;
        ' otherwise they keep their designer visibility.
        If envm.bRealTimeCodes Then
            RealTime.Visible = True
            RealTime.Checked = envm.bRealTimeDefault
        End If
        If envm.bOneTimeThreeCodesAllowed Then
            ThreeCodes.Visible = True
        End If
        Days.Text = envm.sDays
        TextBox3.Focus()
        ' Points seldap at domain 1. Later directory actions resolve the domain again from the
        ' combo selection before they use it.
        seldap.remoteldap("1")
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Form1_Load.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error GoTo enderror
        ' Clears both enrolment flags, so search returns a plain result count and a later listing
        ' includes every user.
        bUncompletedEmailEnrol = False
        bCountEmailEnrol = False
        findunmanagedusers()
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button1_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error GoTo enderror
        ' Lists every user from the last search, or the import header, to a file.
        listusers(1)
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button2_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        On Error GoTo enderror
        TextBox2.Text = ""
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button7_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        On Error GoTo enderror
        ' Needs a user set from a search or an import first.
        If Not bButton1 Then
            TextBox4.Text = TextBox4.Text & "You must press ""Find unmanaged users"" or ""Import users from list""  first" & vbCrLf
            Exit Sub
        End If
        TextBox2.Text = ""
        TextBox4.Text = ""
        '
        ' Find Mobiles
        '
        Dim sError As String
        Dim sFilter As String
        Dim iCountTripCount As Long
        Dim dApart As String
        Dim sPart() As String
        ' Directory mode searches for users that have a mobile attribute but no managed attribute,
        ' within the extra filter from TextBox3. The computer exclusion is added only when the
        ' type is exactly AD, so ADAM uses the plain form. Users is replaced by this narrower set,
        ' which SMS deployment then walks.
        If Not bImport Then
            sFilter = "(&(objectClass=" & sObjectClass & ")"
            If seldap.sLdapType = "AD" Then
                sFilter = sFilter & "(" & seldap.sLdapMobileAttribute & "=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*))(!(objectClass=computer)))"
            Else
                sFilter = sFilter & "(" & seldap.sLdapMobileAttribute & "=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*)))"
            End If
            sError = search(sFilter)
            ' search returns text such as Found 12 Users, and this line completes it.
            TextBox2.Text = TextBox2.Text & sError & " With Mobile Numbers" & vbCrLf
        Else
            ' Import mode: lines that already contain a comma are taken as userid,mobile and
            ' counted, and lines without one go to the missing list.
            sMissingMobiles = ""
            sFoundMobiles = ""
            iCountTripCount = 0
            sPart = Split(sImportFile, vbCrLf)
            For Each dApart In sPart
                If dApart <> "" Then
                    If InStr(dApart, ",") > 0 Then
                        sFoundMobiles = sFoundMobiles & dApart & vbCrLf
                        iCountTripCount = iCountTripCount + 1
                    Else
                        sMissingMobiles = sMissingMobiles & dApart & vbCrLf
                    End If
                End If
            Next
            mydebug.message("a", "Button3.Found " & iCountTripCount & " mobile number from import list", "")
            If ComboBox1.SelectedItem <> env.sLdapPrimaryDomain Then
                mydebug.message("a", "search.Remote Domain " & ComboBox1.SelectedItem, "")
                Dim sDomainNumber As String
                ' remoteldap fills seldap.sDomainNumber, which is then copied into admin, so the
                ' calls must stay in this order.
                sDomainNumber = domainnumber(ComboBox1.SelectedItem)
                seldap.remoteldap(sDomainNumber)
                envm.getconfig(sDomainNumber)
                admin.sDomainNumber = seldap.sDomainNumber
            Else
                seldap.remoteldap("1")
                envm.getconfig("1")
                admin.sDomainNumber = "1"
            End If
            ' Count the no of users that we have imported
            '
            ' Find Mobiles
            '
            If iCountTripCount = 0 And seldap.sLdapType <> "ADAM" Then
                '
                ' Find Mobile
                '
                sMissingMobiles = ""
                ' The per-user lookup runs only when no line had a comma and the type is not ADAM;
                ' each line is then treated as a bare userid and its mobile attribute is read. If
                ' even one line had a comma, no lookup runs and comma-less lines stay missing. For
                ' example, lines u1 and u2,123 give a count of 1, with u1 missing.
                sFoundMobiles = ""
                For Each dApart In sPart
                    If dApart <> "" Then
                        Dim sMobile_number As String
                        seldap.sUserID = dApart
                        seldap.sDN = ""
                        seldap.getldapuser()
                        sMobile_number = ""
                        ' sDN was cleared just before getldapuser, so it is still empty here when
                        ' the userid was not found.
                        If seldap.sDN = "" Then
                            '
                            ' User Not found, put in missing mobiles, so we can go next and find the email
                            '
                            sMissingMobiles = sMissingMobiles & dApart & " - Unknown User" & vbCrLf
                        Else
                            sMobile_number = seldap.getoneproperty(seldap.sDN, seldap.sLdapMobileAttribute)
                            mydebug.message("a", "Button3.sMobile=" & sMobile_number, "")
                            ' A value starting with ERR, or an empty value, counts as no mobile.
                            If Strings.Left(sMobile_number, 3) = "ERR" Or sMobile_number = "" Then
                                mydebug.message("a", "Button3.Ldap search for mobile returned " & sMobile_number, "")
                                sMissingMobiles = sMissingMobiles & dApart & " - Unknown Mobile Number" & vbCrLf
                            Else
                                ' Rebuilt in the same userid,mobile form that SMS deployment
                                ' parses.
                                sFoundMobiles = sFoundMobiles & dApart & "," & sMobile_number & vbCrLf
                                iCountTripCount = iCountTripCount + 1
                            End If
                        End If
                    End If
                Next
            End If
            TextBox2.Text = TextBox2.Text & "Found " & iCountTripCount & " Users With Mobile Numbers" & vbCrLf
        End If
        ' Set even when the search reported an error, so the later steps unlock whenever this step
        ' has run.
        bButton3 = True
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "Button3.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Function search(ByVal sFilter As String) As String
        On Error GoTo enderror
        ' Default result, returned when the function leaves before a count is assigned, for
        ' example after a stop request in the redeploy loop.
        search = "Error, Unknown Error"
        '
        ' Try and get server for the domain from the config file
        '
        If ComboBox1.SelectedItem <> env.sLdapPrimaryDomain Then
            mydebug.message("a", "search.Remote Domain " & ComboBox1.SelectedItem, "")
            Dim sDomainNumber As String
            sDomainNumber = domainnumber(ComboBox1.SelectedItem)
            seldap.remoteldap(sDomainNumber)
            envm.getconfig(sDomainNumber)
            admin.sDomainNumber = seldap.sDomainNumber
        Else
            seldap.remoteldap("1")
            envm.getconfig("1")
            admin.sDomainNumber = "1"
        End If
        ' Type strings starting with AD, which covers AD and ADAM, use the user class; all other
        ' types use inetorgperson.
        If Strings.Left(seldap.sLdapType, 2) = "AD" Then
            sObjectClass = "user"
        Else
            sObjectClass = "inetorgperson"
        End If
        AuthType = DirectoryServices.AuthenticationTypes.ServerBind
        ' A server string ending in 636 is taken as the LDAPS port, and the bind switches to
        ' Encryption; otherwise a plain server bind is used.
        If Strings.Right(seldap.sLdapActiveServer, 3) = "636" Then
            AuthType = DirectoryServices.AuthenticationTypes.Encryption
        End If
        If TextBox1.Text <> "" Then
            sMyLdapBase = "/" & TextBox1.Text
        ElseIf seldap.sLdapType = "AD" Or seldap.sLdapType = "eDirectory" Then
            sMyLdapBase = ""
        Else
            sMyLdapBase = "/" & seldap.sLdapBase
        End If
        TextBox2.Text = TextBox2.Text & "Setting Search Base To " & sMyLdapBase & vbCrLf
        TextBox2.Text = TextBox2.Text & "Binding To LDAP://" & seldap.sLdapActiveServer & sMyLdapBase & vbCrLf
        TextBox2.Text = TextBox2.Text & "Logging on with Admin Account " & seldap.sLdapAdminUser & vbCrLf
        ' DoEvents lets the status lines repaint before the bind and search, which may take a
        ' while.
        Application.DoEvents()
        mydebug.message("a", "search.Binding to LDAP with LDAP://" & seldap.sLdapActiveServer & sMyLdapBase & " with Admin User " & seldap.sLdapAdminUser, "")
        ' Binds with the configured admin account and password, using the auth type chosen above.
        Dim dirEntry As System.DirectoryServices.DirectoryEntry = New _
           System.DirectoryServices.DirectoryEntry("LDAP://" & seldap.sLdapActiveServer & sMyLdapBase, seldap.sLdapAdminUser, seldap.sLdapAdminPassword, AuthType)
        Dim Searcher As System.DirectoryServices.DirectorySearcher = New System.DirectoryServices.DirectorySearcher(dirEntry)
        ' Scope comes from the configuration: base, sub, and any other value means one level.
        If seldap.sLdapSearchScope = "base" Then
            mydebug.message("a", ".search.LDAP Setting Scope to base", "")
            Searcher.SearchScope = DirectoryServices.SearchScope.Base
        ElseIf seldap.sLdapSearchScope = "sub" Then
            mydebug.message("a", "search.LDAP Setting Scope to sub", "")
            Searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Else
            mydebug.message("a", "search.LDAP Setting Scope to one", "")
            Searcher.SearchScope = DirectoryServices.SearchScope.OneLevel
        End If
        ' Results are cached on the client so the collection can be walked more than once, first
        ' by a listing and then by a deployment.
        Searcher.CacheResults = True
        ' Only these attributes are fetched. The callers read cn, the mobile, mail, userid and
        ' managed values, and distinguishedname from each result, so any attribute used later must
        ' be added here.
        Searcher.PropertiesToLoad.Add("objectClass")
        Searcher.PropertiesToLoad.Add("cn")
        Searcher.PropertiesToLoad.Add(seldap.sLdapMobileAttribute)
        Searcher.PropertiesToLoad.Add(seldap.sLdapMailAttribute)
        Searcher.PropertiesToLoad.Add(seldap.sLdapUserIDAttribute)
        Searcher.PropertiesToLoad.Add(seldap.sLdapAttribute)
        Searcher.PropertiesToLoad.Add(seldap.sLdapAttribute2)
        Searcher.PropertiesToLoad.Add("distinguishedname")
        Searcher.Filter = sFilter
        mydebug.message("a", "search.filter=" & sFilter, "")
        TextBox2.Text = TextBox2.Text & "Filter=" & sFilter & vbCrLf
        TextBox2.Text = TextBox2.Text & "Searching LDAP, Please wait ..." & vbCrLf
        Application.DoEvents()
        ' Referral chasing follows the configuration flag: all referrals, or none.
        If env.bLdapReferralChasing Then
            Searcher.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            Searcher.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If
        ' For types starting with AD, a non-zero PageSize makes the searcher fetch results in
        ' pages, and the results come back in ascending cn order, which is the order the lists and
        ' deployments walk.
        If Strings.Left(seldap.sLdapType, 2) = "AD" Then
            '
            ' Set Page size so that we only get 1000 results at a time
            '
            Searcher.PageSize = 1000
            '
            ' Set Ascending order so that we can sort by userid :-( by cn
            '
            Dim sortOption As System.DirectoryServices.SortOption
            sortOption = New System.DirectoryServices.SortOption
            sortOption.Direction = DirectoryServices.SortDirection.Ascending
            sortOption.PropertyName = "cn"
            Searcher.Sort = sortOption
        End If
        ' Errors from FindAll are captured here instead of going to the handler, so the error
        ' number can pick the message. In either case the function returns Found 0 Users and skips
        ' the result loop.
        On Error Resume Next
        Users = Searcher.FindAll()
        Dim sError As String
        sError = Err.Description
        Dim iErr As Integer
        iErr = Err.Number
        If Err.Number <> 0 Then
            ' These two error numbers are reported as no server responding; any other number shows
            ' the LDAP error text.
            If iErr = -2147016646 Or iErr = -2147016689 Then
                mydebug.message("a", "search.LDAP Server failed to respond", "")
                TextBox2.Text = TextBox2.Text & "Error, No LDAP Servers responded" & vbCrLf
                search = "Found 0 Users"
                Exit Function
            Else
                mydebug.message("a", "search.searchldapuserthread.LDAP Error " & sError & " " & iErr, "")
                TextBox2.Text = TextBox2.Text & "Error, LDAP Connect Returned " & sError & vbCrLf
                search = "Found 0 Users"
                Exit Function
            End If
        End If
        ' The common handler applies again for the rest of the function.
        On Error GoTo enderror
        mydebug.message("a", "search.Found " & Users.Count & " Users", "")
        Dim iCount As Integer
        Dim ldapvalue As String
        Dim sTripCount As Long
        Dim result As DirectoryServices.SearchResult
        Dim ldapemail As String
        sTripCount = 0
        ' The redeploy pass runs only when bUncompletedEmailEnrol is set. A plain search skips it
        ' and just returns the size of Users.
        If bUncompletedEmailEnrol Then
            For Each result In Users
                ' For AD types the DN is the distinguishedname attribute with each slash turned
                ' into \\/. For other types it is the text after the last slash of the result
                ' path.
                If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                    ldapvalue = result.Properties("distinguishedname").Item(0)
                    ldapvalue = Replace(ldapvalue, "/", "\\/") 'Why because MS want to make it more complicated than it needs to. Microsoft Ldap / and the new /
                Else
                    ldapvalue = Mid(result.Path, result.Path.LastIndexOf("/") + 2)
                End If
                seldap.sDN = ldapvalue
                mydebug.message("a", "search.------ Checking User " & ldapvalue & " ------", "")
                ldapemail = result.Properties(seldap.sLdapUserIDAttribute).Item(0)
                seldap.sUserID = ldapemail
                ' The configured admin account is never redeployed; the comparison ignores case.
                If String.Compare(ldapvalue, seldap.sLdapAdminUser, True) <> 0 Then
                    Dim sAttribValue As String
                    ' When both attribute settings name the same attribute, the value is read
                    ' through getonepropertymulti and picked up from LDAPValue. Otherwise the
                    ' first value from the search result is used.
                    If seldap.sLdapAttribute2 = seldap.sLdapAttribute Then
                        seldap.getonepropertymulti(ldapvalue, seldap.sLdapAttribute, 7, False)
                        sAttribValue = seldap.LDAPValue
                    Else
                        sAttribValue = result.Properties(seldap.sLdapAttribute).Item(0)
                    End If
                    ' An ERR, prefix marks an error string rather than stored data, so the user is
                    ' reported and skipped.
                    If Strings.Left(sAttribValue, 4) = "ERR," Then
                        mydebug.message("a", "search.getldapuser returned " & sAttribValue, "")
                        TextBox4.Text = TextBox4.Text & "Error, Failed to get ldap data for user " & ldapemail & " Error=" & sAttribValue & vbCrLf
                        GoTo NextUser
                    End If
                    Dim sDecrypted As String
                    ' Stored data is decrypted with the configured key. Valid plain text starts
                    ' with 0, 1 or 2; anything else is reported as undecryptable and skipped.
                    sDecrypted = aes.DecryptASCII7(sAttribValue, env.sKey)
                    mydebug.message("a", "search.LDAP User Data=" & sDecrypted, "")
                    If Strings.Left(sDecrypted, 1) <> "0" And Strings.Left(sDecrypted, 1) <> "1" And Strings.Left(sDecrypted, 1) <> "2" Then
                        mydebug.message("a", "search.Decrypted data failed to start with 0 1 or 2 ignoring it", "")
                        TextBox4.Text = TextBox4.Text & "Error, Failed to decrypt user data for user " & ldapemail & vbCrLf
                        GoTo NextUser
                    End If
                    '
                    ' If bCountEmailEnrol is on we just want to know how many users have not ackknowledged their enrol email
                    '
                    If sDecrypted.Substring(12, 5) = "00001" Or sDecrypted.Substring(12, 5) = "00002" Then
                        sTripCount = sTripCount + 1
                        ' The redeploy is two edituser calls on the same DN. The first runs with
                        ' bUnManage set. The second runs with bUnManage cleared and the enrolment
                        ' fields filled in: enabled, non-admin, the configured days, soft token or
                        ' mobile enrolment, and the user's mail attribute as the address.
                        If Not bCountEmailEnrol Then
                            admin.sDN = ldapvalue
                            admin.bUnManage = True
                            sError = admin.edituser()
                            If Strings.Left(sError, 2) <> "OK" Then
                                TextBox4.Text = TextBox4.Text & "Error With User " & admin.sDN & vbCrLf & sError & vbCrLf
                                Application.DoEvents()
                            End If
                            admin.bUnManage = False
                            admin.Enabled = 1
                            admin.Admin = 0
                            admin.iNumDays = envm.sDays
                            admin.sPin = "User Create"
                            If envm.bSoftTokenAllowed Then
                                admin.bSoftToken_Enrol = True
                            Else
                                admin.bMobile_Enrol = True
                            End If
                            admin.sDN = ldapvalue
                            admin.sEmail = result.Properties(seldap.sLdapMailAttribute).Item(0)
                            sError = admin.edituser()
                            If Strings.Left(sError, 2) <> "OK" Then
                                TextBox4.Text = TextBox4.Text & "Error With User " & admin.sDN & vbCrLf & sError & vbCrLf
                                Application.DoEvents()
                            End If
                        End If
                    End If
                Else
                    mydebug.message("a", "search.User is LorviLin Admin, skipping", "")
                End If
                ' A progress dot is shown on the first user and then every 5 users, or every 50
                ' when only counting. The DoEvents there is also what lets a stop click set bStop.
                If iCount = 0 Then
                    TextBox2.Text = TextBox2.Text & "."
                    Application.DoEvents()
                    If bCountEmailEnrol Then
                        iCount = 50
                    Else
                        iCount = 5
                    End If
                End If
                iCount = iCount - 1
                ' A stop leaves without assigning a result, so the caller gets the default error
                ' text.
                If bStop Then
                    TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                    Exit Function
                End If
NextUser:
            Next
            TextBox2.Text = TextBox2.Text & vbCrLf
        End If
        ' The result text is the number of matching users when counting, a redeploy summary when
        ' redeploying, and otherwise the size of Users. Callers append it to the status box.
        If bCountEmailEnrol Then
            search = "Found " & sTripCount & " Users"
        ElseIf bUncompletedEmailEnrol Then
            search = "Redeployment to " & sTripCount & " Users Complete"
        Else
            search = "Found " & Users.Count & " Users"
        End If
        Exit Function
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "search.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error " & sError & vbCrLf
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Maps a domain name from the combo box to its domain number. The primary domain is 1.
    ''' Otherwise sLdapMultiDomain is scanned left to right, and the number of the first number=name
    ''' entry whose name matches exactly is returned, so lab in 2=corp,3=lab gives 3. With no match
    ''' the function is never assigned and returns Nothing.
    ''' </summary>
    Private Function domainnumber(ByVal sDomainName As String) As String
        On Error GoTo enderror
        Dim dApart As String
        Dim sPart() As String
        If sDomainName = env.sLdapPrimaryDomain Then
            domainnumber = "1"
            mydebug.message("a", "domainnumber.primary domain found returning 1", "")
            Exit Function
        End If
        sPart = Split(env.sLdapMultiDomain, ",")
        For Each dApart In sPart
            If dApart <> "" Then
                If sDomainName = Mid$(dApart, InStr(dApart, "=") + 1) Then
                    domainnumber = Strings.Left(dApart, InStr(dApart, "=") - 1)
                    mydebug.message("a", "domainnumber.multiple domain found returning " & domainnumber, "")
                    Exit Function
                End If
            End If
        Next
        Exit Function
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "domainnumber.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Reports whether a mobile number is all digits once formatting is removed: it returns OK, or
    ''' a message naming the first offending character. The cleaning works on the ByVal copy, so
    ''' only the verdict comes back. For example, +12 (0)345 678 loses the plus, the spaces and the
    ''' bracketed 0, leaving 12345678, which is OK. An empty string is also OK.
    ''' </summary>
    Private Function checkmobile(ByVal sMobile_number As String) As String
        On Error GoTo enderror
        Dim sError As String
        Dim i As Short
        Dim bSkip As Boolean
        If sMobile_number.StartsWith("+") Then
            sMobile_number = sMobile_number.Substring(1)
            mydebug.message("a", "checkmobile.Leading + removed, now " & sMobile_number, "")
        End If
        sMobile_number = Replace(sMobile_number, " ", "")
        sMobile_number = Replace(sMobile_number, " ", "") '2nd method for speical spaces
        ' Drops every character from an opening bracket through the next closing bracket, brackets
        ' included. This runs only when both bracket characters occur somewhere in the number.
        If InStr(sMobile_number, "(") > 0 And InStr(sMobile_number, ")") > 0 Then
            Dim sMyMiniData() As Char
            Dim iTop As Short
            sMyMiniData = sMobile_number.ToCharArray()
            sMobile_number = ""
            iTop = UBound(sMyMiniData)
            For i = 0 To iTop
                If sMyMiniData(i) = "(" Then
                    bSkip = True
                End If
                If Not bSkip Then
                    sMobile_number = sMobile_number & sMyMiniData(i)
                End If
                If sMyMiniData(i) = ")" Then
                    bSkip = False
                End If
            Next
            mydebug.message("a", "checkmobile.() cleaned, now " & sMobile_number, "")
        End If
        ' Any character other than 0 to 9 fails the check, including dashes, dots and letters.
        For i = 0 To sMobile_number.Length - 1
            If sMobile_number.Substring(i, 1) <> "1" And sMobile_number.Substring(i, 1) <> "2" And sMobile_number.Substring(i, 1) <> "3" And sMobile_number.Substring(i, 1) <> "4" And sMobile_number.Substring(i, 1) <> "5" And sMobile_number.Substring(i, 1) <> "6" And sMobile_number.Substring(i, 1) <> "7" And sMobile_number.Substring(i, 1) <> "8" And sMobile_number.Substring(i, 1) <> "9" And sMobile_number.Substring(i, 1) <> "0" Then
                mydebug.message("a", "checkmobile.Mobile Number Invalid, contains " & sMobile_number.Substring(i, 1), "")
                checkmobile = "Mobile Number Invalid, contains " & sMobile_number.Substring(i, 1)
                Exit Function
            End If
        Next
        checkmobile = "OK"
        Exit Function
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "checkmobile.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error Checking Mobile " & sError & vbCrLf
            Resume Next
        End If
    End Function
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        On Error GoTo enderror
        Dim sError As String
        TextBox2.Text = ""
        ' Needs the find-mobiles step first.
        If Not bButton3 Then
            TextBox4.Text = TextBox4.Text & "You Must Press ""Find Mobiles"" First" & vbCrLf
            Exit Sub
        End If
        TextBox2.Text = TextBox2.Text & "Listing users that don't have a mobile numbers" & vbCrLf
        '
        ' List People with no mobile numbers
        '
        Dim sError2 As String
        Dim sFilter As String
        Dim result As DirectoryServices.SearchResult
        Dim sListData As String
        Dim iCount As Integer
        sListData = "#################### The following users don't have a mobile number ######################" & vbCrLf & vbCrLf
        ' Import mode just writes out the missing list built by the find-mobiles step.
        If bImport Then
            sListData = sListData & sMissingMobiles
        Else
            ' Directory mode searches for users with neither the managed attribute nor a mobile,
            ' lists the cn and DN of each, and then runs the with-mobile search again.
            sFilter = "(&(objectClass=" & sObjectClass & ")"
            If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                sFilter = sFilter & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*)(!(" & seldap.sLdapMobileAttribute & "=*))(!(objectClass=computer))))"
            Else
                sFilter = sFilter & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*))(!(" & seldap.sLdapMobileAttribute & "=*)))"
            End If
            sError2 = search(sFilter)
            TextBox2.Text = TextBox2.Text & sError2 & " with No Mobile Numbers, Listing Them" & vbCrLf
            ' Reset before the loop, so an earlier stop request does not end this listing.
            bStop = False
            For Each result In Users
                Dim sDN As String
                If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                    sDN = result.Properties("distinguishedname").Item(0)
                    sDN = Replace(sDN, "/", "\\/")
                Else
                    sDN = Mid(result.Path, result.Path.LastIndexOf("/") + 2)
                End If
                ' Each line is the cn followed by the DN in brackets.
                sListData = sListData & result.Properties("cn").Item(0) & " (" & sDN & ")" & vbCrLf
                If iCount = 0 Then
                    TextBox2.Text = TextBox2.Text & "."
                    Application.DoEvents()
                    iCount = 5
                End If
                iCount = iCount - 1
                If bStop Then
                    TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                    Exit Sub
                End If
            Next
            TextBox2.Text = TextBox2.Text & vbCrLf
            ' Running the with-mobile search again puts back in Users the set the find-mobiles
            ' step left, which SMS deployment walks and the listing above replaced.
            sFilter = "(&(objectClass=" & sObjectClass & ")"
            If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                sFilter = sFilter & "(" & seldap.sLdapMobileAttribute & "=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*))(!(objectClass=computer)))"
            Else
                sFilter = sFilter & "(" & seldap.sLdapMobileAttribute & "=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*)))"
            End If
            sError = search(sFilter)
        End If
        ' The list exists only in memory until here. Cancelling the dialog discards it, and List
        ' Complete is still shown.
        Dim myFileDialog As New SaveFileDialog()
        myFileDialog.Filter = "All files (*.*)|*.*|txt files (*.txt)|*.txt"
        myFileDialog.FilterIndex = 2
        myFileDialog.RestoreDirectory = True
        If myFileDialog.ShowDialog() = DialogResult.OK Then
            Dim sFile As String = myFileDialog.FileName
            Dim ifh As Integer = FreeFile()
            ' Output mode creates the chosen file or overwrites it.
            FileOpen(ifh, sFile, OpenMode.Output)
            Print(ifh, sListData)
            FileClose(ifh)
        End If
        TextBox2.Text = TextBox2.Text & "List Complete" & vbCrLf
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "Button4.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error Checking Mobile " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        On Error GoTo enderror
        TextBox2.Text = ""
        TextBox4.Text = ""
        Dim sListData = ""
        ' SMS deployment is refused while the Send Email option is chosen.
        If SendEmail.Checked Then
            TextBox4.Text = TextBox4.Text & "You can not deploy via SMS unless ""Send To Mobile"" is selected in step 1" & vbCrLf
            Exit Sub
        End If
        If Not bButton3 Then
            TextBox4.Text = TextBox4.Text & "You Must Press ""Find mobile"" In Step 3 First" & vbCrLf
            Exit Sub
        End If
        ' The enrolment mode comes from the method radio buttons. RadioButton1 gives 5 with Real
        ' Time, 1 with Three Codes and 0 otherwise. RadioButton3 gives 6 with soft token
        ' enrolment. Any other choice gives 2, with offline set when the mode settings ask for
        ' password updates.
        admin.bSoftToken_Enrol = False
        If RadioButton1.Checked Then
            If RealTime.Checked Then
                admin.Mode = 5
            ElseIf ThreeCodes.Checked Then
                admin.Mode = 1
            Else
                admin.Mode = 0
            End If
        ElseIf RadioButton3.Checked Then
            admin.Mode = 6
            admin.bSoftToken_Enrol = True
        Else
            admin.Mode = 2
            If envm.bMSPasswordUpdate Then
                admin.bOffline = True
            End If
        End If
        ' CheckBox1 selects Enabled value 2 instead of 1 for every deployed user.
        If CheckBox1.Checked Then
            admin.Enabled = 2
        Else
            admin.Enabled = 1
        End If
        ' These admin fields are set once and reused for every user below. bUnManage is cleared
        ' here because the unmanage step leaves it set.
        admin.bUnManage = False
        admin.Admin = 0
        admin.bMobile_Enrol = False
        admin.iNumDays = Days.Text
        admin.bHiddenMobile = envm.bEnrolMobilePrivate
        admin.sPin = "User Create"
        admin.bResend = False

        ' Start and end times bracket the run in the status box.
        TextBox2.Text = TextBox2.Text & TimeOfDay & vbCrLf
        Dim sError As String
        Dim apart As String
        Dim bpart As String
        Dim apart2() As String
        Dim iCount As Integer
        Dim sUserid As String
        If bImport Then
            ' Each found-mobile line is one user. The list ends with CR LF, so Split leaves an
            ' empty last element and UBound equals the user count; for example, u1,1 and u2,2 give
            ' three elements and UBound 2.
            apart2 = Split(sFoundMobiles, vbCrLf)
            TextBox2.Text = TextBox2.Text & "Deploying To " & UBound(apart2) & " Users With Mobiles, Please Wait" & vbCrLf
            ' More than 100 users asks for confirmation unless the run is unattended, and Cancel
            ' stops before anything is sent.
            If UBound(apart2) > 100 And Not bAuto Then
                If MsgBox("Warning You Are About To Send " & UBound(apart2) & " SMS Messages!", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    TextBox2.Text = TextBox2.Text & "Deployment Stopped" & vbCrLf
                    Exit Sub
                End If
            End If
            bStop = False
            For Each apart In apart2
                If apart <> "" Then
                    mydebug.message("a", "Button5.###### Processing " & apart & " #########", "")
                    ' The userid is the text before the first comma. Every found entry contains a
                    ' comma, because the find-mobiles step puts only such lines there.
                    If InStr(apart, ",") > 0 Then
                        sUserid = Strings.Left(apart, InStr(apart, ",") - 1)
                    Else
                        sUserid = apart
                    End If
                    seldap.sUserID = sUserid
                    admin.sUserID = sUserid
                    ' Per-user fields are cleared so values from the previous line are not reused.
                    ' sPin is cleared as well, replacing the value set before the loop.
                    admin.sMobile = ""
                    admin.sFirstName = ""
                    admin.sLastName = ""
                    admin.sPin = ""
                    ' For directory types other than ADAM the user must already exist: the DN is
                    ' looked up and passed to listuser. A user whose DN cannot be found is
                    ' reported and skipped.
                    If seldap.sLdapType <> "ADAM" Then
                        admin.sDN = ""
                        Dim sDN = admin.getdn(sUserid)
                        mydebug.message("a", "Button5.sDN=" & sDN, "")
                        If sDN = "" Or Strings.Left(sDN, 3) = "ERR" Then
                            TextBox4.Text = TextBox4.Text & "Error getting DN for user " & sUserid & ", check user exists" & vbCrLf
                            Application.DoEvents()
                            GoTo NextUser1
                        End If
                        admin.listuser(sDN)
                    End If
                    ' The mobile is the second field, up to the next comma.
                    bpart = Mid$(apart, InStr(apart, ",") + 1)
                    If InStr(bpart, ",") > 0 Then
                        admin.sMobile = Strings.Left(bpart, InStr(bpart, ",") - 1)
                    Else
                        admin.sMobile = bpart
                    End If
                    ' For ADAM a line may carry userid,mobile,first_name,last_name,PIN. Fields are
                    ' taken left to right, and any missing trailing fields stay empty; for
                    ' example, u1,123,A,B gives first name A, last name B and no PIN.
                    If seldap.sLdapType = "ADAM" Then
                        If InStr(bpart, ",") > 0 Then
                            bpart = Mid$(bpart, InStr(bpart, ",") + 1)
                            ' Parse the LDAP List
                            If InStr(bpart, ",") > 0 Then
                                admin.sFirstName = Strings.Left(bpart, InStr(bpart, ",") - 1)
                                bpart = Mid$(bpart, InStr(bpart, ",") + 1)
                                ' Parse the LDAP List
                                If InStr(bpart, ",") > 0 Then
                                    admin.sLastName = Strings.Left(bpart, InStr(bpart, ",") - 1)
                                    bpart = Mid$(bpart, InStr(bpart, ",") + 1)
                                    ' Parse the LDAP List
                                    If InStr(bpart, ",") > 0 Then
                                        admin.sPin = Strings.Left(bpart, InStr(bpart, ",") - 1)
                                    Else
                                        admin.sPin = bpart
                                    End If
                                Else
                                    admin.sLastName = bpart
                                End If
                            Else
                                admin.sFirstName = bpart
                            End If
                        End If
                        ' In a passcode-only directory the PIN is 0000 when the line supplies
                        ' none.
                        If seldap.bLdapPasscodeOnly And admin.sPin = "" Then
                            admin.sPin = "0000"
                        End If
                        admin.bHiddenMobile = envm.bEnrolMobilePrivate
                        ' ADAM users are created. When adduser does not return OK, the error is
                        ' shown and deluser is called for the same user.
                        sError = admin.adduser()
                        If Strings.Left(sError, 2) <> "OK" Then
                            TextBox4.Text = TextBox4.Text & "Error Creating User " & sUserid & " " & sError & vbCrLf
                            Application.DoEvents()
                            admin.deluser()
                        End If
                    Else
                        admin.bHiddenMobile = envm.bEnrolMobilePrivate
                        ' Users in other directories already exist and are edited in place.
                        sError = admin.edituser()
                        If Strings.Left(sError, 2) <> "OK" Then
                            TextBox4.Text = TextBox4.Text & "Error Editing User " & sUserid & " " & sError & vbCrLf
                            Application.DoEvents()
                        End If
                    End If
                    If iCount = 0 Then
                        TextBox2.Text = TextBox2.Text & "."
                        Application.DoEvents()
                        iCount = 5
                    End If
                    iCount = iCount - 1
                    If bStop Then
                        TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                        Exit Sub
                    End If
                End If
NextUser1:
            Next
            sListData = sListData & sFoundMobiles
        Else
            ' Directory mode walks the narrowed Users set from the find-mobiles step.
            TextBox2.Text = TextBox2.Text & "Deploying To " & Users.Count & " Users With Mobiles, Please Wait" & vbCrLf
            If Users.Count > 100 And Not bAuto Then
                If MsgBox("Warning You Are About To Send " & Users.Count & " SMS Messages!", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    TextBox2.Text = TextBox2.Text & "Deployment Stopped" & vbCrLf
                    Exit Sub
                End If
            End If
            bStop = False
            Dim result As DirectoryServices.SearchResult
            ' sDN and sMobile change per user, and no e-mail address of an earlier deployment is
            ' carried over. Every other admin field keeps what was set before the loop.
            For Each result In Users
                If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                    admin.sDN = result.Properties("distinguishedname").Item(0)
                    admin.sDN = Replace(admin.sDN, "/", "\\/")
                Else 'eDir
                    admin.sDN = Mid(result.Path, result.Path.LastIndexOf("/") + 2)
                End If
                mydebug.message("a", "Button5.###### Processing " & admin.sDN & " #########", "")
                ' The mobile is the first value of the configured mobile attribute.
                admin.sMobile = result.Properties(seldap.sLdapMobileAttribute).Item(0)
                admin.sEmail = ""
                sError = admin.edituser()
                If Strings.Left(sError, 2) <> "OK" Then
                    TextBox4.Text = TextBox4.Text & "Error With User " & admin.sDN & vbCrLf & sError & vbCrLf
                    Application.DoEvents()
                End If
                If iCount = 0 Then
                    TextBox2.Text = TextBox2.Text & "."
                    Application.DoEvents()
                    iCount = 5
                End If
                iCount = iCount - 1
                If bStop Then
                    TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                    Exit Sub
                End If
            Next
        End If

        TextBox2.Text = TextBox2.Text & vbCrLf & "Deployment Completed" & vbCrLf
        TextBox2.Text = TextBox2.Text & TimeOfDay & vbCrLf

        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "Button5.---------- WARNING ERROR " & sError, "")
            TextBox4.Text = TextBox4.Text & "Error Deploying Users " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        On Error GoTo enderror
        TextBox2.Text = ""
        TextBox4.Text = ""
        ' Acts only on a directory search result; an imported list is refused.
        If Not bButton1 Or bImport Then
            TextBox4.Text = "You must press ""Find unmanager users"" or ""Find managed users"" first" & vbCrLf
            Exit Sub
        End If
        Dim sError As String
        Dim sError2 As String = ""
        ' Clears every step flag, so all later steps need a fresh search after this.
        bButton1 = False
        bButton3 = False
        bButton11 = False
        TextBox2.Text = TextBox2.Text & sError2 & vbCrLf
        '
        ' Unmanage or delete all users on the list
        '
        Dim iCount As Short
        Dim result As DirectoryServices.SearchResult
        Dim sWord As String
        ' ADAM users are deleted outright; users in other directories are only unmanaged.
        If seldap.sLdapType = "ADAM" Then
            sWord = "Delete"
        Else
            sWord = "Unmanage"
        End If
        ' Asks for confirmation unless the run is unattended. With no users there is nothing to
        ' confirm, and the loop does nothing.
        If Not bAuto And Users.Count > 0 Then
            If MsgBox("Are You Sure You Want To " & sWord & " " & Users.Count & " Users?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If
        TextBox2.Text = TextBox2.Text & vbCrLf & "Starting " & sWord & " Users Request, Please Wait" & vbCrLf
        Application.DoEvents()
        bStop = False
        For Each result In Users
            If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                admin.sDN = result.Properties("distinguishedname").Item(0)
                admin.sDN = Replace(admin.sDN, "/", "\\/") 'Why because MS want to make it more complicated than it needs to. Microsoft Ldap / and the new / 
            Else
                admin.sDN = Mid(result.Path, result.Path.LastIndexOf("/") + 2)
            End If
            admin.sUserID = result.Properties(seldap.sLdapUserIDAttribute).Item(0)
            If seldap.sLdapType = "ADAM" Then
                sError2 = admin.deluser()
                If Strings.Left(sError2, 2) <> "OK" Then
                    TextBox4.Text = TextBox4.Text & "Error Deleting User " & admin.sUserID & " " & sError2 & vbCrLf
                    Application.DoEvents()
                End If
            Else
                ' bUnManage is left set after the loop. The deployment steps clear it before they
                ' edit users.
                admin.bUnManage = True
                sError2 = admin.edituser()
                If Strings.Left(sError2, 2) <> "OK" Then
                    TextBox4.Text = TextBox4.Text & "Error Unmanaging User " & admin.sUserID & " " & sError2 & vbCrLf
                    Application.DoEvents()
                End If
            End If
            If iCount = 0 Then
                TextBox2.Text = TextBox2.Text & "."
                Application.DoEvents()
                iCount = 5
            End If
            iCount = iCount - 1
            If bStop Then
                TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                Exit Sub
            End If
        Next
        TextBox2.Text = TextBox2.Text & vbCrLf & sWord & " Users Completed" & vbCrLf
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "Button9.---------- WARNING ERROR " & sError, "")
            TextBox4.Text = TextBox4.Text & "Error " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        On Error GoTo enderror
        TextBox4.Text = TextBox4.Text & " Stopping " & vbCrLf
        ' Running loops test this flag after each user. The click itself is only handled when a
        ' loop calls DoEvents, which happens at its next progress dot.
        bStop = True
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button10_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Dim sListData As String
        On Error GoTo enderror
        TextBox2.Text = ""
        TextBox4.Text = ""
        '
        ' Add Entry and Send email
        '
        If Not bButton11 Then
            TextBox4.Text = TextBox4.Text & "You Must Press ""Find emails"" In Step 3 First" & vbCrLf
            Exit Sub
        End If

        TextBox2.Text = TextBox2.Text & TimeOfDay & vbCrLf
        Dim sError As String
        Dim apart As String
        Dim bpart As String
        Dim apart2() As String
        Dim iCount As Integer
        Dim sUserid As String
        Dim sMobileandMore As String
        bStop = False
        ' Import mode: each found-email line is userid,email, or for ADAM
        ' userid,email,first_name,last_name,PIN, parsed the same way as in SMS deployment.
        If bImport Then
            apart2 = Split(sFoundEmails, vbCrLf)
            TextBox2.Text = TextBox2.Text & "Deploying To " & UBound(apart2) & " Users With Emails, Please Wait" & vbCrLf
            If UBound(apart2) > 100 And Not bAuto Then
                If MsgBox("Warning You Are About To Send " & UBound(apart2) & " Email Messages!", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    TextBox2.Text = TextBox2.Text & "Deployment Stopped" & vbCrLf
                    Exit Sub
                End If
            End If
            sMobileandMore = ""
            bStop = False
            For Each apart In apart2
                If apart <> "" Then
                    admin.sMobile = ""
                    admin.sFirstName = ""
                    admin.sLastName = ""
                    admin.sPin = ""
                    ' With Send To Mobile checked the enrolment goes through the mobile; otherwise
                    ' SendMode 1 is used. The RadioButton4 branch below then overrides SendMode
                    ' with 0 and asks for voice call enrolment.
                    If SendMobile.Checked Then
                        admin.bMobile_Enrol = True
                    Else
                        admin.SendMode = 1
                        admin.bMobile_Enrol = False
                    End If
                    admin.bSoftToken_Enrol = False
                    ' Uses the same mode numbers as SMS deployment, plus 7 for RadioButton4. Days
                    ' is applied only for mode 2.
                    If RadioButton1.Checked Then
                        If RealTime.Checked Then
                            admin.Mode = 5
                        ElseIf ThreeCodes.Checked Then
                            admin.Mode = 1
                        Else
                            admin.Mode = 0
                        End If
                    ElseIf RadioButton3.Checked Then
                        admin.Mode = 6
                        admin.bSoftToken_Enrol = True
                    ElseIf RadioButton4.Checked Then
                        admin.Mode = 7
                        admin.SendMode = 0
                        admin.bVoiceCall_Enrol = True
                    Else
                        admin.Mode = 2
                        admin.iNumDays = Days.Text
                        If envm.bMSPasswordUpdate Then
                            admin.bOffline = True
                        End If
                    End If
                    If CheckBox1.Checked Then
                        admin.Enabled = 2
                    Else
                        admin.Enabled = 1
                    End If
                    admin.bUnManage = False
                    admin.Admin = 0
                    ' sPin is set to User Create for each user after the clearing above. A PIN
                    ' field in an ADAM line replaces it.
                    admin.sPin = "User Create"
                    admin.bHiddenMobile = False
                    admin.bResend = False
                    mydebug.message("a", "Button6.###### Processing " & apart & " #########", "")
                    If InStr(apart, ",") > 0 Then
                        sUserid = Strings.Left(apart, InStr(apart, ",") - 1)
                    Else
                        sUserid = apart
                    End If
                    seldap.sUserID = sUserid
                    admin.sUserID = sUserid
                    If seldap.sLdapType <> "ADAM" Then
                        admin.sDN = ""
                        Dim sDN = admin.getdn(sUserid)
                        mydebug.message("a", "Button6.sDN=" & sDN, "")
                        If sDN = "" Or Strings.Left(sDN, 3) = "ERR" Then
                            TextBox4.Text = TextBox4.Text & "Error getting DN for user " & sUserid & ", check user exists" & vbCrLf
                            Application.DoEvents()
                            GoTo NextUser2
                        End If
                        admin.listuser(sDN)
                    End If
                    ' The address is the second field, up to the next comma.
                    bpart = Mid$(apart, InStr(apart, ",") + 1)
                    If InStr(bpart, ",") > 0 Then
                        admin.sEmail = Strings.Left(bpart, InStr(bpart, ",") - 1)
                    Else
                        admin.sEmail = bpart
                    End If
                    If seldap.sLdapType = "ADAM" Then
                        If InStr(bpart, ",") > 0 Then
                            bpart = Mid$(bpart, InStr(bpart, ",") + 1)
                            ' Parse the LDAP List
                            If InStr(bpart, ",") > 0 Then
                                admin.sFirstName = Strings.Left(bpart, InStr(bpart, ",") - 1)
                                bpart = Mid$(bpart, InStr(bpart, ",") + 1)
                                ' Parse the LDAP List
                                If InStr(bpart, ",") > 0 Then
                                    admin.sLastName = Strings.Left(bpart, InStr(bpart, ",") - 1)
                                    bpart = Mid$(bpart, InStr(bpart, ",") + 1)
                                    ' Parse the LDAP List
                                    If InStr(bpart, ",") > 0 Then
                                        admin.sPin = Strings.Left(bpart, InStr(bpart, ",") - 1)
                                    Else
                                        admin.sPin = bpart
                                    End If
                                Else
                                    admin.sLastName = bpart
                                End If
                            Else
                                admin.sFirstName = bpart
                            End If
                        End If
                        If seldap.bLdapPasscodeOnly And admin.sPin = "" Then
                            admin.sPin = "0000"
                        End If
                        ' Whatever adduser or edituser returns lands in sMobileandMore and is
                        ' checked for an OK prefix.
                        sMobileandMore = admin.adduser()
                        If Strings.Left(sMobileandMore, 2) <> "OK" Then
                            TextBox4.Text = TextBox4.Text & "Error Creating User " & sUserid & " " & sMobileandMore & vbCrLf
                            Application.DoEvents()
                            admin.deluser()
                        End If
                    Else
                        sMobileandMore = admin.edituser()
                        If Strings.Left(sMobileandMore, 2) <> "OK" Then
                            TextBox4.Text = TextBox4.Text & "Error Editing User " & sUserid & " " & sMobileandMore & vbCrLf
                            Application.DoEvents()
                        End If
                    End If
                    If iCount = 0 Then
                        TextBox2.Text = TextBox2.Text & "."
                        Application.DoEvents()
                        iCount = 5
                    End If
                    iCount = iCount - 1
                    If bStop Then
                        TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                        Exit Sub
                    End If
                End If
NextUser2:
            Next
            sListData = sListData & sFoundEmails
        Else
            ' Directory mode rebuilds the mode and send settings for every result and takes the
            ' address from each result's configured mail attribute.
            TextBox2.Text = TextBox2.Text & "Deploying End User Enrol To " & Users.Count & " Users via eMail, Please Wait" & vbCrLf
            If Users.Count > 100 And Not bAuto Then
                If MsgBox("Warning You Are About To Send " & Users.Count & " Email Messages!", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    TextBox2.Text = TextBox2.Text & "Deployment Stopped" & vbCrLf
                    Exit Sub
                End If
            End If
            Dim result As DirectoryServices.SearchResult
            For Each result In Users
                admin.bSoftToken_Enrol = False
                If RadioButton1.Checked Then
                    If RealTime.Checked Then
                        admin.Mode = 5
                    ElseIf ThreeCodes.Checked Then
                        admin.Mode = 1
                    Else
                        admin.Mode = 0
                    End If
                ElseIf RadioButton3.Checked Then
                    admin.Mode = 6
                    admin.bSoftToken_Enrol = True
                ElseIf RadioButton4.Checked Then
                    admin.Mode = 7
                    admin.SendMode = 0
                    admin.bVoiceCall_Enrol = True
                Else
                    admin.Mode = 2
                    admin.iNumDays = Days.Text
                End If
                If CheckBox1.Checked Then
                    admin.Enabled = 2
                Else
                    admin.Enabled = 1
                End If
                admin.bUnManage = False
                admin.Admin = 0
                admin.sPin = "User Create"
                If SendMobile.Checked Then
                    admin.bMobile_Enrol = True
                Else
                    admin.SendMode = 1
                End If
                admin.bHiddenMobile = False
                admin.bResend = False
                If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                    admin.sDN = result.Properties("distinguishedname").Item(0)
                    admin.sDN = Replace(admin.sDN, "/", "\\/")
                Else 'eDir
                    admin.sDN = Mid(result.Path, result.Path.LastIndexOf("/") + 2)
                End If
                admin.sEmail = result.Properties(seldap.sLdapMailAttribute).Item(0)
                mydebug.message("a", "Button5.###### Processing " & admin.sDN & " #########", "")
                sError = admin.edituser()
                If Strings.Left(sError, 2) <> "OK" Then
                    TextBox4.Text = TextBox4.Text & "Error With User " & admin.sDN & vbCrLf & sError & vbCrLf
                    Application.DoEvents()
                End If
                If iCount = 0 Then
                    TextBox2.Text = TextBox2.Text & "."
                    Application.DoEvents()
                    iCount = 5
                End If
                iCount = iCount - 1
                If bStop Then
                    TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                    Exit Sub
                End If
            Next
        End If

        TextBox2.Text = TextBox2.Text & vbCrLf & "Deployment Completed" & vbCrLf
        TextBox2.Text = TextBox2.Text & TimeOfDay & vbCrLf

        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "Button5.---------- WARNING ERROR " & sError, "")
            TextBox4.Text = TextBox4.Text & "Error Deploying Users " & sError & vbCrLf
            Resume Next
        End If
    End Sub


    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        On Error GoTo enderror
        If Not bButton1 Then
            TextBox4.Text = TextBox4.Text & "You must press ""Find unmanaged users"" first" & vbCrLf
            Exit Sub
        End If
        TextBox2.Text = ""
        TextBox4.Text = ""
        '
        ' Find Email
        '
        Dim sError As String
        Dim sFilter As String
        Dim iCountTripCount As Long
        Dim dApart As String
        Dim sPart() As String
        ' Mirrors the find-mobiles step for the mail attribute. Directory mode narrows Users to
        ' users that have mail and no managed attribute. Import mode splits lines into found and
        ' missing e-mail lists, looking each userid up only when no line had a comma and the type
        ' is not ADAM.
        If Not bImport Then
            sFilter = "(&(objectClass=" & sObjectClass & ")"
            If seldap.sLdapType = "AD" Then
                sFilter = sFilter & "(" & seldap.sLdapMailAttribute & "=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*))(!(objectClass=computer)))"
            Else
                sFilter = sFilter & "(" & seldap.sLdapMailAttribute & "=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*)))"
            End If
            sError = search(sFilter)
            TextBox2.Text = TextBox2.Text & sError & " With Email Addesses" & vbCrLf
        Else
            sMissingEmails = ""
            sFoundEmails = ""
            iCountTripCount = 0
            sPart = Split(sImportFile, vbCrLf)
            For Each dApart In sPart
                If dApart <> "" Then
                    If InStr(dApart, ",") > 0 Then
                        sFoundEmails = sFoundEmails & dApart & vbCrLf
                        iCountTripCount = iCountTripCount + 1
                    Else
                        sMissingEmails = sMissingEmails & dApart & vbCrLf
                    End If
                End If
            Next
            mydebug.message("a", "Button11.Found " & iCountTripCount & " email addreses from import list", "")
            ' Loads the selected domain before any per-user lookup.
            If ComboBox1.SelectedItem <> env.sLdapPrimaryDomain Then
                mydebug.message("a", "search.Remote Domain " & ComboBox1.SelectedItem, "")
                Dim sDomainNumber As String
                sDomainNumber = domainnumber(ComboBox1.SelectedItem)
                seldap.remoteldap(sDomainNumber)
                admin.sDomainNumber = seldap.sDomainNumber
            Else
                seldap.remoteldap("1")
                envm.getconfig("1")
                admin.sDomainNumber = "1"
            End If
            ' Count the no of users that we have imported
            '
            ' Find Email
            '
            If iCountTripCount = 0 And seldap.sLdapType <> "ADAM" Then
                '
                ' Find Naame and Email Address Many Checks
                '
                sMissingEmails = ""
                sFoundEmails = ""
                For Each dApart In sPart
                    If dApart <> "" Then
                        Dim sMail As String
                        seldap.sUserID = dApart
                        seldap.sDN = ""
                        seldap.getldapuser()
                        sMail = ""
                        If seldap.sDN = "" Then
                            '
                            ' User Not found, put in missing emails
                            '
                            sMissingEmails = sMissingEmails & dApart & " - Unknown User" & vbCrLf
                        Else
                            sMail = seldap.getoneproperty(seldap.sDN, seldap.sLdapMailAttribute)
                            mydebug.message("a", "Button11.sEmail=" & sMail, "")
                            If Strings.Left(sMail, 3) = "ERR" Or sMail = "" Then
                                mydebug.message("a", "Button11.Ldap search for email returned " & sMail, "")
                                sMissingEmails = sMissingEmails & dApart & " - Unknown Email Address" & vbCrLf
                            Else
                                sFoundEmails = sFoundEmails & dApart & "," & sMail & vbCrLf
                                iCountTripCount = iCountTripCount + 1
                            End If
                        End If
                    End If
                Next
            End If
            TextBox2.Text = TextBox2.Text & "Found " & iCountTripCount & " Users With Email Addresses" & vbCrLf
        End If
        ' Unlocks e-mail deployment and the e-mail listing steps, even when the search reported an
        ' error.
        bButton11 = True
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button11_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        On Error GoTo enderror
        TextBox4.Text = ""
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button8_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        On Error GoTo enderror
        Dim myFileDialog As New SaveFileDialog()
        myFileDialog.Filter = "All files (*.*)|*.*|txt files (*.txt)|*.txt"
        myFileDialog.FilterIndex = 2
        myFileDialog.RestoreDirectory = True
        If myFileDialog.ShowDialog() = DialogResult.OK Then
            Dim sFile As String = myFileDialog.FileName
            Dim ifh As Integer = FreeFile()
            FileOpen(ifh, sFile, OpenMode.Output)
            ' Saves the error box contents, overwriting the chosen file.
            Print(ifh, TextBox4.Text)
            FileClose(ifh)
        End If
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button12_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Writes a list of users to a file. iCalledFrom picks the step that must already have run and
    ''' the header: 1 for all found users, 2 for found mobiles and 3 for found e-mails, with 2 and 3
    ''' starting the list with the import found-list text. Any other value has no gate and no
    ''' header.
    ''' </summary>
    Private Sub listusers(ByVal iCalledFrom As Integer)
        On Error GoTo enderror
        Dim result As DirectoryServices.SearchResult
        Dim sListData As String = ""
        Select Case iCalledFrom
            Case 1
                If Not bButton1 Then
                    TextBox4.Text = TextBox4.Text & "You must press ""Find unmanaged users"", ""Find managed users"" or ""Import users from list"" first" & vbCrLf
                    Exit Sub
                End If
                TextBox2.Text = "Listing Users, Please Wait" & vbCrLf
                sListData = "#################### The following users have been found ######################" & vbCrLf & vbCrLf
            Case 2
                If Not bButton3 Then
                    TextBox4.Text = TextBox4.Text & "You must press Find mobiles first" & vbCrLf
                    Exit Sub
                End If
                TextBox2.Text = "Listing Users, Please Wait" & vbCrLf
                sListData = "#################### The following users have a mobile number ######################" & vbCrLf & vbCrLf
                sListData = sListData & sFoundMobiles
            Case 3
                If Not bButton11 Then
                    TextBox4.Text = TextBox4.Text & "You must press Find emails first" & vbCrLf
                    Exit Sub
                End If
                TextBox2.Text = "Listing Users, Please Wait" & vbCrLf
                sListData = "#################### The following users have an email address ######################" & vbCrLf & vbCrLf
                sListData = sListData & sFoundEmails
        End Select
        Dim ldapvalue As String
        Dim iCount As Short
        ' In directory mode every result of the last search is appended as userid followed by the
        ' DN in brackets. In import mode nothing more is added.
        If Not bImport Then
            bStop = False
            For Each result In Users
                If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                    ldapvalue = result.Properties("distinguishedname").Item(0)
                    ldapvalue = Replace(ldapvalue, "/", "\\/") 'Why because MS want to make it more complicated than it needs to. Microsoft Ldap / and the new /
                Else
                    ldapvalue = Mid(result.Path, result.Path.LastIndexOf("/") + 2)
                End If
                '
                ' If bCountEmailEnrol is on we just want to know how many users have not ackknowledged their enrol email
                '
                If bCountEmailEnrol Then
                    ' With bCountEmailEnrol, left set by the count button, only users whose
                    ' decrypted data has 00001 at zero-based positions 12 to 16 are listed. Read
                    ' errors, ERR, values and undecryptable data are skipped, with only a debug
                    ' log entry.
                    mydebug.message("a", "listusers.only listing email enrol users", "")
                    Dim sDecrypted As String
                    Dim sData As String
                    sData = ""
                    If seldap.sLdapAttribute2 = seldap.sLdapAttribute Then
                        seldap.getonepropertymulti(ldapvalue, seldap.sLdapAttribute, 7, False)
                        sData = seldap.LDAPValue
                    Else
                        sData = result.Properties(seldap.sLdapAttribute).Item(0)
                    End If
                    If Strings.Left(sData, 4) = "ERR," Then
                        mydebug.message("a", "listusers.getldapuser returned " & sData, "")
                        GoTo SkipToNext
                    End If
                    sDecrypted = aes.DecryptASCII7(sData, env.sKey)
                    mydebug.message("a", "listusers.LDAP User Data=" & sDecrypted, "")
                    If Strings.Left(sDecrypted, 1) <> "0" And Strings.Left(sDecrypted, 1) <> "1" And Strings.Left(sDecrypted, 1) <> "2" Then
                        mydebug.message("a", "listusers.Decrypted data failed to start with 0 1 or 2 ignoring it", "")
                        GoTo SkipToNext
                    End If
                    If sDecrypted.Substring(12, 5) = "00001" Then
                    Else
                        GoTo SkipToNext
                    End If
                End If
                sListData = sListData & result.Properties(seldap.sLdapUserIDAttribute).Item(0) & " (" & ldapvalue & ")" & vbCrLf
                If iCount = 0 Then
                    TextBox2.Text = TextBox2.Text & "."
                    Application.DoEvents()
                    ' Progress dot every 20 users.
                    iCount = 20
                End If
                iCount = iCount - 1
                If bStop Then
                    TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                    Exit Sub
                End If
SkipToNext:
            Next
        End If
        TextBox2.Text = TextBox2.Text & vbCrLf
        TextBox2.Text = TextBox2.Text & "List Complete" & vbCrLf
        ' An sListToFile path set from outside is written without a dialog, overwriting that file.
        If sListToFile = "" Then
            Dim myFileDialog As New SaveFileDialog()
            myFileDialog.Filter = "All files (*.*)|*.*|txt files (*.txt)|*.txt"
            myFileDialog.FilterIndex = 2
            myFileDialog.RestoreDirectory = True
            If myFileDialog.ShowDialog() = DialogResult.OK Then
                Dim sFile As String = myFileDialog.FileName
                Dim ifh As Integer = FreeFile()
                FileOpen(ifh, sFile, OpenMode.Output)
                Print(ifh, sListData)
                FileClose(ifh)
            End If
        Else
            Dim ifh As Integer = FreeFile()
            FileOpen(ifh, sListToFile, OpenMode.Output)
            Print(ifh, sListData)
            FileClose(ifh)
        End If
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "listusers.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        On Error GoTo enderror
        TextBox2.Text = ""
        listusers(2)
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button13_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button14.Click
        On Error GoTo enderror
        Dim sError As String
        TextBox2.Text = ""
        ' Needs the find-emails step first.
        If Not bButton11 Then
            TextBox4.Text = TextBox4.Text & "You Must Press ""Find emails"" First" & vbCrLf
            Exit Sub
        End If
        '
        ' List People with no email addresses
        '
        Dim sError2 As String
        Dim sFilter As String
        Dim result As DirectoryServices.SearchResult
        Dim sListData As String
        Dim iCount As Integer
        sListData = "#################### The following users don't have an email address ######################" & vbCrLf & vbCrLf
        ' Import mode just writes out the missing list built by the find-emails step.
        If bImport Then
            sListData = sListData & sMissingEmails
        Else
            TextBox2.Text = TextBox2.Text & "Listing users that don't have an email address" & vbCrLf
            ' Directory mode lists users with neither the managed attribute nor mail, then runs
            ' the with-mail search again so Users holds the set that e-mail deployment walks.
            sFilter = "(&(objectClass=" & sObjectClass & ")"
            If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                sFilter = sFilter & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*)(!(mail=*))(!(objectClass=computer))))"
            Else
                sFilter = sFilter & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*))(!(mail=*)))"
            End If
            sError2 = search(sFilter)
            TextBox2.Text = TextBox2.Text & sError2 & " with No Mobile Numbers, Listing Them" & vbCrLf
            bStop = False
            For Each result In Users
                Dim sDN As String
                If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                    sDN = result.Properties("distinguishedname").Item(0)
                    sDN = Replace(sDN, "/", "\\/")
                Else
                    sDN = Mid(result.Path, result.Path.LastIndexOf("/") + 2)
                End If
                sListData = sListData & result.Properties("cn").Item(0) & " (" & sDN & ")" & vbCrLf
                If iCount = 0 Then
                    TextBox2.Text = TextBox2.Text & "."
                    Application.DoEvents()
                    iCount = 5
                End If
                iCount = iCount - 1
                If bStop Then
                    TextBox2.Text = TextBox2.Text & " Stopped" & vbCrLf
                    Exit Sub
                End If
            Next
            TextBox2.Text = TextBox2.Text & vbCrLf
            sFilter = "(&(objectClass=" & sObjectClass & ")"
            If Strings.Left(seldap.sLdapType, 2) = "AD" Then
                sFilter = sFilter & "(mail=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*))(!(objectClass=computer)))"
            Else
                sFilter = sFilter & "(mail=*)" & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*)))"
            End If
            sError = search(sFilter)
        End If
        Dim myFileDialog As New SaveFileDialog()
        myFileDialog.Filter = "All files (*.*)|*.*|txt files (*.txt)|*.txt"
        myFileDialog.FilterIndex = 2
        myFileDialog.RestoreDirectory = True
        If myFileDialog.ShowDialog() = DialogResult.OK Then
            Dim sFile As String = myFileDialog.FileName
            Dim ifh As Integer = FreeFile()
            FileOpen(ifh, sFile, OpenMode.Output)
            Print(ifh, sListData)
            FileClose(ifh)
        End If
        TextBox2.Text = TextBox2.Text & "List Complete" & vbCrLf
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "Button14.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error Checking Mobile " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Sub Button15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button15.Click
        On Error GoTo enderror
        TextBox2.Text = ""
        listusers(3)
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button15_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button16.Click
        On Error GoTo enderror
        ' Plain managed-user search that only reports a count.
        bUncompletedEmailEnrol = False
        bCountEmailEnrol = False
        findmanagedusers()
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button16_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub Button17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button17.Click
        On Error GoTo enderror
        ' Managed-user search that redeploys e-mail enrolment to users whose stored data carries
        ' the selected markers.
        bUncompletedEmailEnrol = True
        bCountEmailEnrol = False
        findmanagedusers()
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button17_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Searches the selected domain for users of the object class that lack the managed attribute,
    ''' optionally narrowed by TextBox3, and leaves them in Users. It unlocks the next steps and
    ''' takes the wizard out of import mode.
    ''' </summary>
    Private Sub findunmanagedusers()
        On Error GoTo enderror
        Dim sError As String
        Dim sFilter As String
        If ComboBox1.SelectedItem <> env.sLdapPrimaryDomain Then
            mydebug.message("a", "search.Remote Domain " & ComboBox1.SelectedItem, "")
            Dim sDomainNumber As String
            sDomainNumber = domainnumber(ComboBox1.SelectedItem)
            seldap.remoteldap(sDomainNumber)
            admin.sDomainNumber = seldap.sDomainNumber
        Else
            seldap.remoteldap("1")
            envm.getconfig("1")
            admin.sDomainNumber = "1"
        End If
        If Strings.Left(seldap.sLdapType, 2) = "AD" Then
            sObjectClass = "user"
        Else
            sObjectClass = "inetorgperson"
        End If
        TextBox2.Text = ""
        ' Wraps the extra filter in brackets when needed so it can be ANDed into the filter; for
        ' example, department=x becomes (department=x). The wrapped text is written back to the
        ' box, and the later find steps reuse it as it stands.
        If TextBox3.Text <> "" Then
            If Not TextBox3.Text.StartsWith("(") Then
                TextBox3.Text = "(" & TextBox3.Text
            End If
            If Not TextBox3.Text.EndsWith(")") Then
                TextBox3.Text = TextBox3.Text & ")"
            End If
        End If
        ' For AD this builds (&(objectClass=user)EXTRA(!(attr=*))(!(objectClass=computer))), where
        ' attr is the managed attribute; other types leave out the computer clause. The check is
        ' for exactly AD, so ADAM also leaves it out.
        sFilter = "(&(objectClass=" & sObjectClass & ")"
        If seldap.sLdapType = "AD" Then
            sFilter = sFilter & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*))(!(objectClass=computer)))"
        Else
            sFilter = sFilter & TextBox3.Text & "(!(" & seldap.sLdapAttribute & "=*)))"
        End If
        sError = search(sFilter)
        TextBox2.Text = TextBox2.Text & sError & vbCrLf
        bButton1 = True
        bImport = False
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "findusers.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Same as findunmanagedusers, but keeps the users that have the managed attribute. search then
    ''' counts or redeploys according to the enrolment flags set by the calling button.
    ''' </summary>
    Private Sub findmanagedusers()
        On Error GoTo enderror
        Dim sError As String
        Dim sFilter As String
        If ComboBox1.SelectedItem <> env.sLdapPrimaryDomain Then
            mydebug.message("a", "findmanagedusers.Remote Domain " & ComboBox1.SelectedItem, "")
            Dim sDomainNumber As String
            sDomainNumber = domainnumber(ComboBox1.SelectedItem)
            seldap.remoteldap(sDomainNumber)
            envm.getconfig(sDomainNumber)
            admin.sDomainNumber = seldap.sDomainNumber
        Else
            seldap.remoteldap("1")
            envm.getconfig("1")
            admin.sDomainNumber = "1"
        End If
        If Strings.Left(seldap.sLdapType, 2) = "AD" Then
            sObjectClass = "user"
        Else
            sObjectClass = "inetorgperson"
        End If
        TextBox2.Text = ""
        If TextBox3.Text <> "" Then
            If Not TextBox3.Text.StartsWith("(") Then
                TextBox3.Text = "(" & TextBox3.Text
            End If
            If Not TextBox3.Text.EndsWith(")") Then
                TextBox3.Text = TextBox3.Text & ")"
            End If
        End If
        sFilter = "(&(objectClass=" & sObjectClass & ")"
        If seldap.sLdapType = "AD" Then
            sFilter = sFilter & TextBox3.Text & "(&(" & seldap.sLdapAttribute & "=*)(!(objectClass=computer))))"
        Else
            sFilter = sFilter & TextBox3.Text & "(&(" & seldap.sLdapAttribute & "=*)))"
        End If
        sError = search(sFilter)
        TextBox2.Text = TextBox2.Text & sError & vbCrLf
        bButton1 = True
        bImport = False
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            sError = Err.Description
            mydebug.message("a", "findmanagedusers.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error Checking Mobile " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Sub Button18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button18.Click
        On Error GoTo enderror
        ' Only shows the dialog; the file is read in the FileOk handler.
        OpenFileDialog1.ShowDialog()
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            Dim sError As String
            sError = Err.Description
            mydebug.message("a", "Button18.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error Checking Mobile " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Sub Button19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button19.Click
        On Error GoTo enderror
        ' Managed-user search that only counts the matching users. bCountEmailEnrol stays set, so
        ' a later listing keeps only those users.
        bUncompletedEmailEnrol = True
        bCountEmailEnrol = True
        findmanagedusers()
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button19_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        On Error GoTo enderror
        Dim info As ProcessStartInfo
        ' Opens the current template through the shell, with whatever program is associated with
        ' its file type.
        info = New ProcessStartInfo(env.sDirData & sEmailTemplate)
        Process.Start(info)
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "LinkLabel1_LinkClicked.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        On Error GoTo enderror
        ' The whole file is kept as text. Lines must be separated by CR LF because every later
        ' split uses vbCrLf. Non-empty lines are counted only for the status message.
        sImportFile = getfile(OpenFileDialog1.FileName)
        Dim apart() As String
        Dim bpart As String
        Dim iCountTripCount As Long
        apart = Split(sImportFile, vbCrLf)
        iCountTripCount = 0
        For Each bpart In apart
            If bpart <> "" Then
                iCountTripCount = iCountTripCount + 1
            End If
        Next
        TextBox2.Text = TextBox2.Text & "Imported " & iCountTripCount & " Users From File " & vbCrLf
        ' The import replaces the search result as the working set: later steps read sImportFile
        ' and the lists built from it.
        bButton1 = True
        bImport = True
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            Dim sError As String
            sError = Err.Description
            mydebug.message("a", "OpenFileDialog1.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error Processing File List, " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the whole file as one string and closes the reader afterwards. Errors reach the
    ''' caller's handler.
    ''' </summary>
    Friend Function getfile(ByRef sFile As String) As String
        Dim objReader As New System.IO.StreamReader(sFile)
        Dim sDataPut As String
        mydebug.message("a", "getfile.opening file " & sFile, "")
        sDataPut = objReader.ReadToEnd
        objReader.Close()
        getfile = sDataPut
    End Function
    ''' <summary>
    ''' Loads the chosen domain's directory and mode settings, then updates the import format hint
    ''' and the unmanage button text, because ADAM imports carry names and a PIN and ADAM users are
    ''' deleted rather than unmanaged.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        On Error GoTo enderror
        If ComboBox1.SelectedItem <> env.sLdapPrimaryDomain Then
            mydebug.message("a", "combobox1.Remote Domain " & ComboBox1.SelectedItem, "")
            Dim sDomainNumber As String
            sDomainNumber = domainnumber(ComboBox1.SelectedItem)
            seldap.remoteldap(sDomainNumber)
            envm.getconfig(sDomainNumber)
            admin.sDomainNumber = seldap.sDomainNumber
        Else
            seldap.remoteldap("1")
            envm.getconfig("1")
            admin.sDomainNumber = "1"
        End If
        If seldap.sLdapType = "ADAM" Then
            Label13.Text = "Format: userid,mobile or email,"
            Label14.Text = "first_name,last_name,PIN(Optional)"
            Button9.Text = "Delete selected users"
        Else
            Label13.Text = "Format: userid"
            Label14.Text = "OR     userid,mobile_number"
            Button9.Text = "Unmanage selected users"
        End If
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            Dim sError As String
            sError = Err.Description
            mydebug.message("a", "combobox1.---------- WARNING ERROR " & sError, "")
            TextBox2.Text = TextBox2.Text & "Error Changing Domain, " & sError & vbCrLf
            Resume Next
        End If
    End Sub
    Private Sub Button20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button20.Click
        On Error GoTo enderror
        Dim sProtocol As String = "http"
        ' Help opens over https unless the configuration allows plain http.
        If Not env.bAllowhttp Then
            sProtocol = "https"
        End If
        Process.Start(sProtocol & "://localhost/sechelp/index.html?11_1usingthedeploymentwiza.htm")
        Exit Sub
enderror:
        If Err.Number <> 0 Then
            mydebug.message("a", "Button20_Click.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Hides the SMS-related step controls while soft token is chosen and shows them otherwise. The
    ''' soft token template is set whenever this button's state changes, whether it is being checked
    ''' or unchecked.
    ''' </summary>
    Private Sub RadioButton3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.CheckedChanged
        If RadioButton3.Checked Then
            SmsTitleLabel.Visible = False
            SmsStepIcon.Visible = False
            SmsDeployIcon.Visible = False
            MobileStepGroup.Visible = False
            SmsDeployGroup.Visible = False
            GroupBox8.Visible = False
        Else
            SmsTitleLabel.Visible = True
            SmsStepIcon.Visible = True
            SmsDeployIcon.Visible = True
            MobileStepGroup.Visible = True
            SmsDeployGroup.Visible = True
            GroupBox8.Visible = True
        End If
        ' The links are cleared and one is added back, so the label keeps a single link, pointing
        ' at the new template.
        LinkLabel1.Links.Clear()
        sEmailTemplate = "\MAILTEMPLATE\softtokenenrol.txt"
        LinkLabel1.Links.Add(0, LinkLabel1.Text.Length, env.sDirData + sEmailTemplate)
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Same visibility rule as the soft token handler, keyed on RadioButton3. Sets the mobile
    ''' number template on any change.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        If RadioButton3.Checked Then
            SmsTitleLabel.Visible = False
            SmsStepIcon.Visible = False
            SmsDeployIcon.Visible = False
            MobileStepGroup.Visible = False
            SmsDeployGroup.Visible = False
            GroupBox8.Visible = False
        Else
            SmsTitleLabel.Visible = True
            SmsStepIcon.Visible = True
            SmsDeployIcon.Visible = True
            MobileStepGroup.Visible = True
            SmsDeployGroup.Visible = True
            GroupBox8.Visible = True
        End If
        LinkLabel1.Links.Clear()
        sEmailTemplate = "\MAILTEMPLATE\mobilenumberenrol.txt"
        LinkLabel1.Links.Add(0, LinkLabel1.Text.Length, env.sDirData + sEmailTemplate)
    End Sub
    ''' <summary>
    ''' Same visibility rule keyed on RadioButton3. Sets the mobile number template on any change.
    ''' </summary>
    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton3.Checked Then
            SmsTitleLabel.Visible = False
            SmsStepIcon.Visible = False
            SmsDeployIcon.Visible = False
            MobileStepGroup.Visible = False
            SmsDeployGroup.Visible = False
            GroupBox8.Visible = False
        Else
            SmsTitleLabel.Visible = True
            SmsStepIcon.Visible = True
            SmsDeployIcon.Visible = True
            MobileStepGroup.Visible = True
            SmsDeployGroup.Visible = True
            GroupBox8.Visible = True
        End If
        ' Remove(Links(0)) needs a link to exist; the load handler and each template handler leave
        ' exactly one.
        LinkLabel1.Links.Remove(LinkLabel1.Links(0))
        sEmailTemplate = "\MAILTEMPLATE\mobilenumberenrol.txt"
        LinkLabel1.Links.Add(0, LinkLabel1.Text.Length, env.sDirData + sEmailTemplate)
    End Sub
    ''' <summary>
    ''' Hides GroupBox8 while voice call is chosen. Sets the voice call template on any change.
    ''' </summary>
    Private Sub RadioButton4_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton4.CheckedChanged
        If RadioButton4.Checked Then
            GroupBox8.Visible = False
        Else
            GroupBox8.Visible = True
        End If
        LinkLabel1.Links.Remove(LinkLabel1.Links(0))
        sEmailTemplate = "\MAILTEMPLATE\voicecallenrol.txt"
        LinkLabel1.Links.Add(0, LinkLabel1.Text.Length, env.sDirData + sEmailTemplate)
    End Sub
    ''' <summary>
    ''' Keeps Three Codes and Real Time mutually exclusive. Checking one while the other is on shows
    ''' a message and unchecks the other. bChange is set around that change, so the other box's
    ''' handler, raised by the unchecking, does nothing.
    ''' </summary>
    Private Sub ThreeCodes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ThreeCodes.CheckedChanged

        If RealTime.Checked And Not bChange Then
            bChange = True
            MsgBox("Only select Three Codes or Use Real Time, not both")
            RealTime.Checked = False
            bChange = False
        End If
    End Sub
    ''' <summary>
    ''' Mirror of the Three Codes handler, with the same bChange guard.
    ''' </summary>
    Private Sub RealTime_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RealTime.CheckedChanged
        If ThreeCodes.Checked And Not bChange Then
            bChange = True
            MsgBox("Only select Three Codes or Use Real Time, not both")
            ThreeCodes.Checked = False
            bChange = False
        End If
    End Sub
End Class
