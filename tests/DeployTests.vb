Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' deploy.exe's jobs on the LorviLin test directory: its command line (the built exe under mono)
''' and its wizard window (Form1's own handlers), each on directory users made here.
''' </summary>
Public Class DeployTests
    Implements IClassFixture(Of LorviLinDirectory), IDisposable
    ''' <summary>
    ''' The shared directory fixture, created once for the class and handed to each test instance;
    ''' the helpers below use its install folder, data folder and LDAP helpers.
    ''' </summary>
    Private ReadOnly d As LorviLinDirectory

    ''' <summary>
    ''' Holds whatever PointInstallDirAt returned, only so that Dispose can pass it back to
    ''' PutInstallDirBack; the tests never read it.
    ''' </summary>
    Private ReadOnly installed As Object

    ''' <summary>The wizard finds its install through the registry: pointed at the test install while a test runs.</summary>
    Public Sub New(fixture As LorviLinDirectory)
        d = fixture
        ' xUnit builds a new instance for each test, so the install setting is redirected before
        ' every test and restored in Dispose after it.
        installed = PointInstallDirAt(d.InstallDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose runs after each test, failing ones included, so later tests start with the
        ' install setting as it was.
        PutInstallDirBack(installed)
    End Sub

    ''' <summary>A plain directory user, not managed yet.</summary>
    Private Function AddUser(id As String, Optional mobile As String = "", Optional mail As String = "") As String
        ' Every user is made under the base the tests search. For id "dpcmd1" the result is
        ' "cn=dpcmd1,cn=Users,dc=example,dc=local".
        Dim dn = "cn=" & id & ",cn=Users,dc=example,dc=local"
        ' Lines end in bare LF. The mobile and mail lines are added only when their values are
        ' non-empty, so AddUser("dpimp2") makes a user with neither, and the mobile and e-mail
        ' searches then list that user as missing.
        Dim ldif = "dn: " & dn & vbLf & "objectClass: inetOrgPerson" & vbLf & "cn: " & id & vbLf & "sn: " & id & vbLf & "uid: " & id & vbLf &
            If(mobile <> "", "mobile: " & mobile & vbLf, "") & If(mail <> "", "mail: " & mail & vbLf, "")
        ' Each test uses its own uid prefix, so its users and wildcard filters stay apart from
        ' those of other tests in the shared directory.
        d.Ldap("ldapadd", "", ldif)
        Return dn
    End Function

    Private Function NewFile() As String
        ' A new GUID name on each call gives every saved list its own file, so the file's content
        ' comes only from the action under test.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
    End Function

    Private Function Managed(dn As String) As Boolean
        ' A user counts as managed only when listuser answers exactly "OK"; any other reply reads
        ' as not managed.
        Return d.Admin().listuser(dn) = "OK"
    End Function

    Private Function Requests() As Integer
        ' Counts the request files in the data folder's SMSREQ directory; the e-mail tests also
        ' expect it to grow. Tests only compare it before and after an action, so the absolute
        ' number does not matter.
        Return Directory.GetFiles(d.DataDir & "/SMSREQ").Length
    End Function

    ''' <summary>The wizard as it opens, its search narrowed by the filter box.</summary>
    Private Function Wizard(filter As String) As deploy.Form1
        Dim f As New deploy.Form1
        ' Show and DoEvents let the form finish opening before the filter is set, so the value set
        ' here comes after anything the form's opening code puts in the box.
        f.Show()
        Application.DoEvents()
        f.TextBox3.Text = filter
        Return f
    End Function

    ''' <summary>
    ''' Saves the file dialog that whileDoing opens as the given new file: types its name and presses the OK button.
    ''' The dialog opens in the desktop folder, which is pointed at an existing folder.
    ''' </summary>
    Private Sub SaveNextDialogAs(file As String, whileDoing As Action)
        ' Points the desktop folder at the file's own folder, which exists because it is the temp
        ' folder used by NewFile.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.GetDirectoryName(file))
        ' A Windows Forms timer ticks on the UI thread. It only fires while a message loop runs,
        ' here the one of the modal dialog that whileDoing opens. It polls every 300 ms until that
        ' dialog appears.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               ' Takes the last open modal form that has an accept button. A tick
                               ' that finds none returns and keeps the timer polling.
                               Dim open = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(o) o.Modal AndAlso o.AcceptButton IsNot Nothing)
                               If open Is Nothing Then Return
                               ' The timer is stopped before filling the dialog in, so a dialog is
                               ' answered only once.
                               t.Stop()
                               ' Every editable drop-down combo box gets the full path, so
                               ' whichever one is the file name field receives it.
                               For Each c In AllControls(open).OfType(Of ComboBox)().Where(Function(x) x.DropDownStyle = ComboBoxStyle.DropDown)
                                   c.Text = file
                               Next
                               ' BeginInvoke queues the OK click instead of running it inside the
                               ' tick. The dialog closes from its own loop, and control goes back
                               ' to the button handler in whileDoing, which writes the file.
                               open.BeginInvoke(New MethodInvoker(AddressOf CType(open.AcceptButton, Button).PerformClick))
                           End Sub
        t.Start()
        Try
            ' whileDoing returns only after the dialog has closed. The Finally block disposes of
            ' the timer even when whileDoing throws or never opens a dialog.
            whileDoing()
        Finally
            t.Dispose()
        End Try
    End Sub

    Private Function AllControls(c As Control) As IEnumerable(Of Control)
        ' Flattens recursively, each child followed by all its descendants, depth first. The
        ' starting control itself is not included.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>Runs deploy.exe under mono with the arguments, on the test install; returns its exit code.</summary>
    Private Function RunDeploy(ParamArray args() As String) As Integer
        ' A registry folder beside the install is handed to the child process through
        ' MONO_REGISTRY_PATH, so deploy.exe reads InstallDir from this file under the local
        ' machine key.
        Dim reg = d.InstallDir & "-registry"
        Dim key = Path.Combine(reg, "LocalMachine/software/lorvilin/security server")
        Directory.CreateDirectory(key)
        ' The value is rewritten on every run and ends with a slash after the install path.
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""InstallDir"" type=""string"">" & d.InstallDir & "/</value></values>")
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "deploy.exe")
        ' Each argument is wrapped in double quotes, so a value such as
        ' "/base=cn=Users,dc=example,dc=local" arrives as one argument.
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono resolve paths regardless of case and slash direction.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = reg
        Using p = Process.Start(psi)
            ' Waits at most 120000 ms, two minutes; a run that takes longer fails the assertion
            ' instead of returning an exit code.
            Assert.True(p.WaitForExit(120000))
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>Runs the command line in this process; returns the text of the usage box it shows (closing it), or "".</summary>
    Private Function UsageShownBy(ParamArray args() As String) As String
        Dim shown = ""
        ' Runs Main in this process. A usage box is recognised as a modal form whose only control
        ' is a Label. Its text is kept and the form is closed so that Main can return.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each open As Form In Application.OpenForms
                                   If open.Modal AndAlso open.Controls.Count = 1 AndAlso TypeOf open.Controls(0) Is Label Then
                                       shown = open.Controls(0).Text
                                       t.Stop()
                                       open.Close()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        ' Main runs on the test thread, and the timer only ticks inside the usage box's modal
        ' loop. If no box opens, shown stays "".
        deploy.DeployCommand.Main(args)
        ' Stops the timer so it cannot fire later inside another test's message loop.
        t.Stop()
        Return shown
    End Function

    ' ---------------- command line ----------------

    <Fact>
    Public Sub CommandLineDeploysFoundUsersByEmail()
        Dim dn = AddUser("dpcmd1", mail:="dpcmd1@example.local")
        Dim before = Requests()
        ' /default=day with /sendto=email is expected to store DAYCODE mode and EMAIL send mode
        ' for a user who has only a mail address.
        Assert.Equal(0, RunDeploy("/auto", "/default=day", "/day=3", "/domain=example.local", "/base=cn=Users,dc=example,dc=local",
                                  "/filter=uid=dpcmd1", "/sendto=email", "/deploy=email"))
        Dim a = d.List(dn)
        Assert.Equal(lorvilin.admin.eMode.DAYCODE, a.Mode)
        Assert.Equal(lorvilin.admin.eSendMode.EMAIL, a.SendMode)
        Assert.Equal("dpcmd1@example.local", a.sEmail)
        ' Only an increase is checked: at least one request file was queued by the run.
        Assert.True(Requests() > before)
    End Sub

    <Fact>
    Public Sub CommandLineListsManagedUsersToFileThenUnmanagesThem()
        Dim dn = AddUser("dpcmd2", mobile:="07700900222")
        Assert.Equal(0, RunDeploy("/auto", "/filter=uid=dpcmd2", "/sendto=sms"))
        Assert.True(Managed(dn))
        Dim list = NewFile()
        ' The wildcard can also match dpcmd1 from the other command line test, so only dpcmd2's
        ' line is checked, in the form "id (dn)".
        Assert.Equal(0, RunDeploy("/auto", "/findmanaged", "/filter=uid=dpcmd*", "/listtofile=" & list))
        Assert.Contains("dpcmd2 (" & dn & ")", File.ReadAllText(list))
        Assert.Equal(0, RunDeploy("/auto", "/unmanage", "/filter=uid=dpcmd2"))
        Assert.False(Managed(dn))
    End Sub

    <Fact>
    Public Sub CommandLineShowsUsageForHelpUnknownArgumentsAndNoAuto()
        ' "/?" gives the usage alone. The other three get the "Error in Command Line" heading,
        ' including a valid filter given without /auto.
        Assert.StartsWith("Command line options:", UsageShownBy("/?"))
        Assert.StartsWith("Error in Command Line" & vbCrLf & "Command line options:", UsageShownBy("/bogus"))
        Assert.StartsWith("Error in Command Line", UsageShownBy("/colour=red"))
        Assert.StartsWith("Error in Command Line", UsageShownBy("/filter=uid=x"))
    End Sub

    ' ---------------- window ----------------

    <Fact>
    Public Sub FindUnmanagedUsersInBaseAndFilterAndListThemToFile()
        Dim dn1 = AddUser("dpfind1", mobile:="07700900301")
        AddUser("dpfind2", mail:="dpfind2@example.local")
        Dim f = Wizard("uid=dpfind*")
        f.TextBox1.Text = "cn=Users,dc=example,dc=local"
        Click(f, "Button1")
        ' Button1 puts parentheses around the filter: "uid=dpfind*" becomes "(uid=dpfind*)".
        Assert.Equal("(uid=dpfind*)", f.TextBox3.Text)
        Assert.True(f.TextBox2.Text.Contains("Found 2 Users"), f.TextBox2.Text)
        Dim list = NewFile()
        ' Button2 saves the users that were found, through the file dialog.
        SaveNextDialogAs(list, Sub() Click(f, "Button2"))
        Dim text = File.ReadAllText(list)
        Assert.Contains("dpfind1 (" & dn1 & ")", text)
        Assert.Contains("dpfind2 (", text)
    End Sub

    <Fact>
    Public Sub FindMobilesListsFoundAndMissing()
        AddUser("dpmob1", mobile:="07700900401")
        AddUser("dpmob2", mail:="dpmob2@example.local")
        Dim f = Wizard("uid=dpmob*")
        Click(f, "Button1")
        ' Button3 searches only the users Button1 found, so it must come after Button1.
        Click(f, "Button3")
        Assert.Contains("Found 1 Users With Mobile Numbers", f.TextBox2.Text)
        Dim missing = NewFile()
        ' Button4 saves the users without a mobile number; Button13 saves those with one.
        SaveNextDialogAs(missing, Sub() Click(f, "Button4"))
        Assert.Contains("dpmob2 (cn=dpmob2,cn=Users,dc=example,dc=local)", File.ReadAllText(missing))
        Assert.DoesNotContain("dpmob1", File.ReadAllText(missing))
        Dim found = NewFile()
        SaveNextDialogAs(found, Sub() Click(f, "Button13"))
        Assert.Contains("dpmob1 (", File.ReadAllText(found))
    End Sub

    <Fact>
    Public Sub FindEmailsListsFoundAndMissing()
        AddUser("dpmail1", mail:="dpmail1@example.local")
        AddUser("dpmail2", mobile:="07700900501")
        Dim f = Wizard("uid=dpmail*")
        Click(f, "Button1")
        ' Button11 finds e-mail addresses among the found users. Button14 then saves those without
        ' one and Button15 those with one.
        Click(f, "Button11")
        Assert.Contains("Found 1 Users With Email Addesses", f.TextBox2.Text)
        Dim missing = NewFile()
        SaveNextDialogAs(missing, Sub() Click(f, "Button14"))
        Assert.Contains("dpmail2 (", File.ReadAllText(missing))
        Assert.DoesNotContain("dpmail1", File.ReadAllText(missing))
        Dim found = NewFile()
        SaveNextDialogAs(found, Sub() Click(f, "Button15"))
        Assert.Contains("dpmail1 (", File.ReadAllText(found))
    End Sub

    ''' <summary>Each token type choice of step 1, deployed by SMS to a new user: the mode and state it is managed with.</summary>
    <Fact>
    Public Sub DeployViaSmsForEachTokenType()
        ' Each case has the form option to set, the expected mode and the expected enabled state.
        ' RadioButton2 and RadioButton4 both expect DAYCODE here, and CheckBox1 expects ONETIME
        ' with ICE.
        Dim cases As New List(Of Tuple(Of Action(Of deploy.Form1), lorvilin.admin.eMode, lorvilin.admin.eEnabled)) From {
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode, lorvilin.admin.eEnabled)(Sub(f) f.RadioButton1.Checked = True, lorvilin.admin.eMode.ONETIME, lorvilin.admin.eEnabled.ENABLED),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode, lorvilin.admin.eEnabled)(Sub(f) f.ThreeCodes.Checked = True, lorvilin.admin.eMode.THREECODES, lorvilin.admin.eEnabled.ENABLED),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode, lorvilin.admin.eEnabled)(Sub(f) f.RealTime.Checked = True, lorvilin.admin.eMode.REALTIME, lorvilin.admin.eEnabled.ENABLED),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode, lorvilin.admin.eEnabled)(Sub(f) f.RadioButton2.Checked = True, lorvilin.admin.eMode.DAYCODE, lorvilin.admin.eEnabled.ENABLED),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode, lorvilin.admin.eEnabled)(Sub(f) f.RadioButton4.Checked = True, lorvilin.admin.eMode.DAYCODE, lorvilin.admin.eEnabled.ENABLED),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode, lorvilin.admin.eEnabled)(Sub(f) f.CheckBox1.Checked = True, lorvilin.admin.eMode.ONETIME, lorvilin.admin.eEnabled.ICE)}
        For i = 0 To cases.Count - 1
            ' The case index is appended to the mobile, so case 0 gets "07700900600". With ten or
            ' more cases the numbers would gain a digit.
            Dim dn = AddUser("dpsms" & i, mobile:="0770090060" & i)
            ' A new wizard for each case keeps one case's choices out of the next.
            Dim f = Wizard("uid=dpsms" & i)
            cases(i).Item1.Invoke(f)
            Click(f, "Button1")
            Click(f, "Button3")
            Dim before = Requests()
            Click(f, "Button5")
            Assert.Contains("Deployment Completed", f.TextBox2.Text)
            ' TextBox4 holds the failure messages, so they appear when the assertion fails.
            Assert.True(Managed(dn), "case " & i & ": " & f.TextBox4.Text)
            Dim a = d.List(dn)
            Assert.Equal(cases(i).Item2, a.Mode)
            Assert.Equal(cases(i).Item3, a.Enabled)
            Assert.Equal("0770090060" & i, a.sMobile)
            ' An ICE user gets no code until the emergency.
            Assert.Equal(cases(i).Item3 = lorvilin.admin.eEnabled.ENABLED, Requests() > before)
            d.Edit(dn, Sub(x) x.bUnManage = True) ' gives the licence back
        Next
    End Sub

    ''' <summary>Each token type choice of step 1, deployed by e-mail to a new user: the mode it is managed with.</summary>
    <Fact>
    Public Sub DeployViaEmailForEachTokenType()
        ' The same option table for e-mail; here RadioButton3 is expected to give SOFTTOKEN and
        ' RadioButton4 VOICECALL.
        Dim cases As New List(Of Tuple(Of Action(Of deploy.Form1), lorvilin.admin.eMode)) From {
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode)(Sub(f) f.RadioButton1.Checked = True, lorvilin.admin.eMode.ONETIME),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode)(Sub(f) f.RealTime.Checked = True, lorvilin.admin.eMode.REALTIME),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode)(Sub(f) f.RadioButton2.Checked = True, lorvilin.admin.eMode.DAYCODE),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode)(Sub(f) f.RadioButton3.Checked = True, lorvilin.admin.eMode.SOFTTOKEN),
            Tuple.Create(Of Action(Of deploy.Form1), lorvilin.admin.eMode)(Sub(f) f.RadioButton4.Checked = True, lorvilin.admin.eMode.VOICECALL)}
        For i = 0 To cases.Count - 1
            ' Every user gets both a mobile and a mail address, so each option, voice call
            ' included, has something to deploy to.
            Dim dn = AddUser("dpeml" & i, mobile:="0770090070" & i, mail:="dpeml" & i & "@example.local")
            Dim f = Wizard("uid=dpeml" & i)
            cases(i).Item1.Invoke(f)
            If cases(i).Item2 <> lorvilin.admin.eMode.VOICECALL Then f.SendEmail.Checked = True ' hidden for a voice call
            Click(f, "Button1")
            Click(f, "Button11")
            Dim before = Requests()
            ' Button6 deploys by e-mail to the users Button11 found.
            Click(f, "Button6")
            Assert.True(Managed(dn), "case " & i & ": " & f.TextBox4.Text)
            Dim a = d.List(dn)
            Assert.Equal(cases(i).Item2, a.Mode)
            Assert.Equal("dpeml" & i & "@example.local", a.sEmail)
            Assert.True(Requests() > before, "no request queued for case " & i)
            d.Edit(dn, Sub(x) x.bUnManage = True) ' gives the licence back
        Next
    End Sub

    Private Sub Import(f As deploy.Form1, list As String)
        f.OpenFileDialog1.FileName = list
        ' OnFileOk is protected, so it is called by reflection. It raises FileOk and the form's
        ' handler reads FileName as if a file had been picked, without showing the dialog. The new
        ' CancelEventArgs starts with Cancel set to False.
        GetType(FileDialog).GetMethod("OnFileOk", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f.OpenFileDialog1, {New System.ComponentModel.CancelEventArgs()})
    End Sub

    <Fact>
    Public Sub SmsDeploymentAfterAnEmailOneKeepsTheUsersMail()
        Dim byMail = AddUser("dpseq1", mail:="dpseq1@example.local")
        Dim bySms = AddUser("dpseq2", mobile:="07700901101")
        Dim f = Wizard("uid=dpseq1")
        ' One wizard session first deploys by e-mail and then by SMS to another user. The check
        ' shows the first user's mail is not stored on the second.
        Click(f, "Button1") : Click(f, "Button11") : Click(f, "Button6")
        f.TextBox3.Text = "uid=dpseq2"
        Click(f, "Button1") : Click(f, "Button3") : Click(f, "Button5")
        Assert.True(Managed(bySms), f.TextBox4.Text)
        Assert.NotEqual("dpseq1@example.local", d.List(bySms).sEmail)
        For Each dn In {byMail, bySms}
            d.Edit(dn, Sub(x) x.bUnManage = True)
        Next
    End Sub

    <Fact>
    Public Sub ImportListFindsMobilesAndDeploysBySms()
        Dim dn1 = AddUser("dpimp1", mobile:="07700900801")
        Dim dn2 = AddUser("dpimp2")
        Dim list = NewFile()
        ' Three names, one of them not in the directory; the import counts all three lines.
        File.WriteAllText(list, "dpimp1" & vbCrLf & "dpimp2" & vbCrLf & "dpnobody" & vbCrLf)
        Dim f = Wizard("")
        Import(f, list)
        Assert.Contains("Imported 3 Users From File", f.TextBox2.Text)
        Click(f, "Button3")
        Assert.Contains("Found 1 Users With Mobile Numbers", f.TextBox2.Text)
        Dim missing = NewFile()
        SaveNextDialogAs(missing, Sub() Click(f, "Button4"))
        ' Missing entries are written in list order, one per line, as "id - reason".
        Assert.Contains("dpimp2 - Unknown Mobile Number" & vbCrLf & "dpnobody - Unknown User", File.ReadAllText(missing))
        Click(f, "Button5")
        Assert.Contains("Deployment Completed", f.TextBox2.Text)
        Assert.Equal("07700900801", d.List(dn1).sMobile)
        Assert.False(Managed(dn2))
        ' A line that carries the number is taken as it stands.
        File.WriteAllText(list, "dpimp2,07700900802" & vbCrLf)
        ' Importing again with the number on the line lets dpimp2 be deployed although the
        ' directory holds no mobile for it.
        Import(f, list)
        Click(f, "Button3")
        Click(f, "Button5")
        Assert.Equal("07700900802", d.List(dn2).sMobile)
        d.Edit(dn1, Sub(x) x.bUnManage = True)
        d.Edit(dn2, Sub(x) x.bUnManage = True)
    End Sub

    <Fact>
    Public Sub FindManagedUsersAndUnmanageThem()
        Dim dn = AddUser("dpman1", mobile:="07700900901")
        AddUser("dpman2", mobile:="07700900902")
        Dim f = Wizard("uid=dpman*")
        Click(f, "Button1") : Click(f, "Button3") : Click(f, "Button5")
        ' Button16 finds managed users, here the two just deployed.
        Click(f, "Button16")
        Assert.True(f.TextBox2.Text.Contains("Found 2 Users"), f.TextBox2.Text)
        ' AcceptNextDialog answers the confirmation that Button9 asks for before unmanaging.
        AcceptNextDialog(Sub() Click(f, "Button9"))
        Assert.Contains("Unmanage Users Completed", f.TextBox2.Text)
        Assert.False(Managed(dn))
        Click(f, "Button16")
        ' Both users end unmanaged, so this test needs no cleanup.
        Assert.Contains("Found 0 Users", f.TextBox2.Text)
    End Sub

    <Fact>
    Public Sub CountAndResendUncompletedEmailEnrolments()
        Dim dn = AddUser("dpenr1", mail:="dpenr1@example.local")
        Dim f = Wizard("uid=dpenr1")
        Click(f, "Button1") : Click(f, "Button11") : Click(f, "Button6")
        ' An e-mail deployment leaves the enrolment unfinished, which Button19 counts.
        Assert.True(d.List(dn).bMobile_Enrol)
        Click(f, "Button19")
        Assert.Contains("Found 1 Users", f.TextBox2.Text)
        Dim before = Requests()
        ' Button17 sends the enrolment again to the users Button19 counted.
        Click(f, "Button17")
        Assert.Contains("Redeployment to 1 Users Complete", f.TextBox2.Text)
        Assert.True(Requests() > before)
        Assert.True(d.List(dn).bSoftToken_Enrol) ' soft tokens are allowed: the new enrolment is for one
        d.Edit(dn, Sub(x) x.bUnManage = True)
    End Sub

    <Fact>
    Public Sub StopEndsDeploymentAfterTheCurrentUser()
        Dim dn1 = AddUser("dpstop1", mobile:="07700901001")
        Dim dn2 = AddUser("dpstop2", mobile:="07700901002")
        Dim f = Wizard("uid=dpstop*")
        Click(f, "Button1") : Click(f, "Button3")
        ' The Stop click is queued and runs only when the deployment loop started by Button5
        ' processes messages. So exactly one user gets deployed, which the Xor checks.
        f.BeginInvoke(New MethodInvoker(Sub() Click(f, "Button10")))
        Click(f, "Button5")
        Assert.Contains("Stopped", f.TextBox2.Text)
        Assert.True(Managed(dn1) Xor Managed(dn2))
        ' Unmanages whichever of the two was deployed.
        d.Edit(If(Managed(dn1), dn1, dn2), Sub(x) x.bUnManage = True)
    End Sub

    ''' <summary>Steps out of order only say what to press first; the failures can be saved and both boxes cleared.</summary>
    <Fact>
    Public Sub StepsOutOfOrderAreRefusedAndFailuresCopiedToFile()
        Dim f = Wizard("uid=dpnone")
        Click(f, "Button3")
        ' The message is matched exactly, including its double space before "first".
        Assert.Contains("You must press ""Find unmanaged users"" or ""Import users from list""  first", f.TextBox4.Text)
        Click(f, "Button5")
        Assert.Contains("You Must Press ""Find mobile"" In Step 3 First", f.TextBox4.Text)
        Click(f, "Button6")
        Assert.Contains("You Must Press ""Find emails"" In Step 3 First", f.TextBox4.Text)
        Click(f, "Button1") : Click(f, "Button3")
        ' Choosing e-mail in step 1 makes Button5 refuse to deploy by SMS.
        f.SendEmail.Checked = True
        Click(f, "Button5")
        Assert.Contains("You can not deploy via SMS unless ""Send To Mobile"" is selected in step 1", f.TextBox4.Text)
        Dim failures = NewFile()
        ' Button12 saves the failure messages shown in TextBox4.
        SaveNextDialogAs(failures, Sub() Click(f, "Button12"))
        Assert.Contains("Send To Mobile", File.ReadAllText(failures))
        ' Button7 and Button8 clear the two boxes between them; the check requires both to be
        ' empty.
        Click(f, "Button7") : Click(f, "Button8")
        Assert.Equal("", f.TextBox2.Text & f.TextBox4.Text)
    End Sub

    <Fact>
    Public Sub SearchUnderAMissingBaseFindsNoUsers()
        Dim f = Wizard("")
        f.TextBox1.Text = "cn=nowhere,dc=example,dc=local"
        Click(f, "Button1")
        ' A base that does not exist gives an LDAP error line followed by a count of zero.
        Assert.Contains("Error, LDAP Connect Returned", f.TextBox2.Text)
        Assert.Contains("Found 0 Users", f.TextBox2.Text)
    End Sub

    ''' <summary>On an ADAM directory an import line creates the user, and the unmanage button deletes it.</summary>
    <Fact>
    Public Sub AdamImportCreatesUsersAndDeleteRemovesThem()
        Dim ini = d.InstallDir & "/server.ini"
        Dim saved = File.ReadAllText(ini)
        Try
            ' Each pattern replaces a setting only up to the end of its line, so the other
            ' settings in server.ini stay as they were.
            Dim adam = Text.RegularExpressions.Regex.Replace(saved, "LdapType=[^\r\n]*", "LdapType=ADAM")
            adam = Text.RegularExpressions.Regex.Replace(adam, "LdapUserIDAttribute=[^\r\n]*", "LdapUserIDAttribute=cn")
            File.WriteAllText(ini, Text.RegularExpressions.Regex.Replace(adam, "LdapFilter=[^\r\n]*", "LdapFilter=objectClass=user"))
            Dim list = NewFile()
            ' A line with five comma-separated fields gives the user's name fields as well, which
            ' the import uses to create the user.
            File.WriteAllText(list, "dpadam1,07700901101,Ann,Adam,1234" & vbCrLf)
            ' The wizard opens after the ini is rewritten, so it reads the new directory type;
            ' Button9's label shows this.
            Dim f = Wizard("cn=dpadam*")
            Assert.Equal("Delete selected users", f.Button9.Text)
            Import(f, list)
            Click(f, "Button3") : Click(f, "Button5")
            ' An empty TextBox4 means the created user was deployed without failures.
            Assert.Equal("", f.TextBox4.Text)
            Click(f, "Button16")
            Assert.Contains("Found 1 Users", f.TextBox2.Text)
            AcceptNextDialog(Sub() Click(f, "Button9"))
            Assert.Contains("Delete Users Completed", f.TextBox2.Text)
            Click(f, "Button16")
            Assert.Contains("Found 0 Users", f.TextBox2.Text)
        Finally
            ' The saved ini is restored and Init reloads it, even after a failed assertion, so
            ' later tests see the original directory settings.
            File.WriteAllText(ini, saved)
            d.Admin().Init()
        End Try
    End Sub
End Class
