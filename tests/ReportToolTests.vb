Imports System.IO
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The report tool (lorvilinreport.exe, lorvilinreport): its command line (the built exe under mono, and main in
''' this process where a message box answers) and its window (Form1's own handlers), on the LorviLin
''' test directory with users managed through lorvilin.admin.
''' </summary>
Public Class ReportToolTests
    Implements IClassFixture(Of LorviLinDirectory), IDisposable
    Private ReadOnly d As LorviLinDirectory
    Private ReadOnly oldInstallDir As Object

    Public Sub New(fixture As LorviLinDirectory)
        d = fixture
        ' The window finds its install through the registry.
        oldInstallDir = PointInstallDirAt(d.InstallDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.OfType(Of lorvilin.Form1)().ToList()
            f.Close()
        Next
        PutInstallDirBack(oldInstallDir)
    End Sub

    ''' <summary>Runs lorvilinreport.exe under mono with the arguments, on the test install, until it ends.</summary>
    Private Sub RunReport(ParamArray args() As String)
        Dim reg = d.InstallDir & "/registry"
        Dim key = Path.Combine(reg, "LocalMachine/software/lorvilin/security server")
        Directory.CreateDirectory(key)
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""InstallDir"" type=""string"">" & d.InstallDir & "/</value></values>")
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lorvilinreport.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = reg
        If String.IsNullOrEmpty(psi.EnvironmentVariables("DISPLAY")) Then psi.EnvironmentVariables("DISPLAY") = ":99"
        Using p = Process.Start(psi)
            Assert.True(p.WaitForExit(120000))
        End Using
    End Sub

    ''' <summary>Runs the action on the modal window (dialog or message box) that whileDoing opens, as soon as it shows.</summary>
    Private Sub OnNextModal(act As Action(Of Form), whileDoing As Action)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each open As Form In Application.OpenForms
                                   If open.Modal Then
                                       t.Stop()
                                       act(open)
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            whileDoing()
        Finally
            t.Dispose()
        End Try
    End Sub

    ''' <summary>Runs main in this process; returns the text of the usage dialog or message box it shows (closing it), or "".</summary>
    Private Function MessageShownBy(ParamArray args() As String) As String
        Dim shown = ""
        OnNextModal(Sub(open)
                        shown = If(TypeOf open Is lorvilin.Dialog_usage, CType(open, lorvilin.Dialog_usage).Label1.Text, Field(open, "msgbox_text"))
                        open.Close()
                    End Sub, Sub() lorvilin.main.Main(args))
        Return shown
    End Function

    ' ---------------- jobs ----------------

    <Fact>
    Public Sub AutoRunWritesReportOfAllDomainsToFile()
        Dim dn = d.NewUser("rptfile")
        Dim csv = Path.GetTempFileName()
        RunReport("/auto", "/hidegui", "/report=1", "/file=" & csv)
        Dim text = File.ReadAllText(csv)
        Assert.StartsWith("Report: All_Managed_Users", text)
        Assert.Contains("example.local,Test,User,rptfile,", text)
    End Sub

    <Fact>
    Public Sub AutoRunMailsReportOfOneDomain()
        Dim dn = d.NewUser("rptoff")
        Assert.StartsWith("OK", d.Edit(dn, Sub(a) a.Enabled = lorvilin.admin.eEnabled.DISABLED))
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim mail = d.InstallDir & "/mail"
        Dim root = RepoRoot()
        Using sink = Process.Start("python3", Path.Combine(root, "stubs/smtp/smtpsink.py") & " --port " & port & " --dir " & mail)
            Try
                File.AppendAllText(d.InstallDir & "/server.ini", "MailHost=127.0.0.1:" & port & vbCrLf & "MailTimeout=10000" & vbCrLf)
                Threading.Thread.Sleep(1000)
                RunReport("/auto", "/hidegui", "/report=2", "/domain=example.local", "/email=boss@example.local")
                Dim sent = File.ReadAllText(Directory.GetFiles(mail).Single())
                Assert.Contains("X-Rcpt-To: <boss@example.local>", sent)
                Dim body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(sent.Substring(sent.IndexOf(vbCrLf & vbCrLf))))
                Assert.StartsWith("Report: Disabled_Users", body)
                Assert.Contains(",rptoff,", body)
            Finally
                sink.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WindowRunsCustomFilterReportForOneDomain()
        d.NewUser("rptwin1")
        d.NewUser("rptother")
        Dim f As New lorvilin.Form1
        f.Show()
        Application.DoEvents()
        f.RadioButton23.Checked = True
        f.TextBox4.Text = "(uid=rptwin*)"
        f.sDomain = "example.local"
        f.SaveFileDialog1.FileName = Path.Combine(d.InstallDir, "window.csv")
        OnNextModal(Sub(open) open.BeginInvoke(New MethodInvoker(AddressOf CType(open.AcceptButton, Button).PerformClick)), Sub() Click(f, "button_run"))
        Dim text = File.ReadAllText(f.SaveFileDialog1.FileName)
        f.Close()
        Assert.StartsWith("Report: Custom", text)
        Assert.Contains(",rptwin1,", text)
        Assert.DoesNotContain("rptother", text)
    End Sub

    <Fact>
    Public Sub UnknownArgumentShowsUsage()
        Assert.StartsWith("Command line options:", MessageShownBy("/colour=red"))
        Assert.StartsWith("Command line options:", MessageShownBy("/?"))
    End Sub

    ' ---------------- rules ----------------

    <Fact>
    Public Sub ReportNumbersSelectTheirReports()
        Dim csv = Path.GetTempFileName()
        For Each n In {"8=DayCode_Users", "23=SecurAccess Used Count", "24=Voice_Call_Users", "25=Authentication_Type"}
            lorvilin.main.Main({"/auto", "/hidegui", "/report=" & n.Split("="c)(0), "/file=" & csv})
            Assert.StartsWith("Report: " & n.Split("="c)(1), File.ReadAllText(csv))
        Next
    End Sub

    <Fact>
    Public Sub AutoNeedsAValidReportAndAnOutput()
        Dim csv = Path.Combine(d.InstallDir, "none.csv")
        Assert.StartsWith("Incorrect use of the command line option /report", MessageShownBy("/auto", "/report=26", "/file=" & csv))
        Assert.StartsWith("Incorrect use of the command line option /report", MessageShownBy("/auto", "/report=x", "/file=" & csv))
        Assert.StartsWith("/report= is not set", MessageShownBy("/auto", "/file=" & csv))
        Assert.StartsWith("/file or /email is not set", MessageShownBy("/auto", "/report=1"))
        Assert.False(File.Exists(csv))
    End Sub
End Class
