Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports Xunit

''' <summary>The IIS agent: the config window (IISAgentinstaller) through its own handlers, the uninstaller (IISAgentuninstaller) from its
''' command line and the LorviLin.IISAgent library (LorviLinIISAgent) it drives, against the IIS tool stand-ins
''' (stubs/iis, laid out by its setup.sh in a scratch folder as the README does).</summary>
Public Class IISAgentTests
    Implements IDisposable

    Private ReadOnly dest As String = Path.Combine(Path.GetTempPath(), "iisagent-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly windir As String = Path.Combine(dest, "windir")
    Private ReadOnly agent As String = Path.Combine(dest, "agent")
    Private ReadOnly repo As String
    Private ReadOnly said As New List(Of String)
    Private ReadOnly answer As New Timer With {.Interval = 200}
    Private ReadOnly oldWindir As String = Environment.GetEnvironmentVariable("windir")
    Private ReadOnly oldPath As String = Environment.GetEnvironmentVariable("PATH")

    Public Sub New()
        ' CodeBase gives the assembly's original location rather than a shadow copy, so the upward
        ' walk starts inside the checkout's build output.
        repo = Path.GetDirectoryName(New Uri(GetType(IISAgentTests).Assembly.CodeBase).LocalPath)
        ' Climbs one folder at a time until a stubs/iis folder is found; that folder is the repo
        ' root used by setup.sh.
        Do Until Directory.Exists(Path.Combine(repo, "stubs", "iis"))
            repo = Path.GetDirectoryName(repo)
        Loop
        Run("sh", """" & Path.Combine(repo, "stubs", "iis", "setup.sh") & """ " & dest, repo)
        ' This is process-wide, so any code in this process that reads %windir% finds the scratch
        ' copy; the other saved values let Dispose put it back.
        Environment.SetEnvironmentVariable("windir", windir)
        ' Putting dest/bin first on PATH means a program started by bare name resolves to what
        ' setup.sh put there before anything else on the machine.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(dest, "bin") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        ' From here on, every test in the class has its modal boxes answered; a handler that opens
        ' one would otherwise block the test forever.
        AddHandler answer.Tick, AddressOf AnswerDialogs
        answer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer goes first so that no tick answers a box while the forms below are being torn
        ' down.
        answer.Dispose()
        ' oldWindir is Nothing when the variable was unset, and setting Nothing removes the
        ' variable, so both cases are restored.
        Environment.SetEnvironmentVariable("windir", oldWindir)
        Environment.SetEnvironmentVariable("PATH", oldPath)
        ' Only forms from the installer's assembly (Form1 and the restart window) are disposed.
        ' ToList takes a snapshot because disposing a form removes it from OpenForms while the
        ' loop runs.
        For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Assembly Is GetType(IIS_Agent_installer.Form1).Assembly).ToList()
            f.Dispose()
        Next
        ' Removes the whole scratch tree, including the ini, the command log and the IIS state.
        Directory.Delete(dest, True)
    End Sub

    ''' <summary>
    ''' Starts a program in dir, waits for it, and returns its standard output; used for setup.sh,
    ''' makecert and the uninstaller.
    ''' </summary>
    Private Function Run(exe As String, args As String, dir As String) As String
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = dir}
        ' mono's path mapping makes Windows-style paths and mismatched letter case work on a
        ' case-sensitive file system.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        ' windir is also passed explicitly to the child, so child processes see the scratch
        ' folder.
        psi.EnvironmentVariables("windir") = windir
        Using p = Process.Start(psi)
            ' Reading all output before WaitForExit avoids a child blocked on a full output pipe
            ' that nobody drains.
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>The program's own file (beside its libraries, not the test host's shadow copy).</summary>
    Private Shared Function Built(t As Type) As String
        ' The same CodeBase rule as in the constructor, applied to any type's assembly; used to
        ' launch the installer and uninstaller under mono.
        Return New Uri(t.Assembly.CodeBase).LocalPath
    End Function

    Private Function Ini() As String
        Return File.ReadAllText(Path.Combine(windir, "seiis.ini"))
    End Function

    Private Function Commands() As String
        ' Before any stub command has run the log is absent; returning "" lets DoesNotContain
        ' checks pass on a fresh folder.
        Dim f = Path.Combine(windir, "iis-commands.log")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Private Function IisState() As String
        Return File.ReadAllText(Path.Combine(windir, "system32", "inetsrv", "config", "applicationHost.txt"))
    End Function

    ''' <summary>Answers the boxes a handler opens (OK on a message box, Restart on the IIS restart dialog), noting what they said.</summary>
    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        ' Works on a snapshot, and only on modal forms, so the window under test, which is shown
        ' modeless, is never clicked.
        For Each open As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not open.Modal Then Continue For
            ' Button2 is searched at any depth first (the restart dialog's Restart button);
            ' otherwise a top-level button whose text is OK is used.
            Dim b = If(open.Controls.Find("Button2", True).FirstOrDefault(), open.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text = "OK"))
            If b Is Nothing Then Continue For
            ' A box class with a msgbox_text field is recorded by that text. Otherwise the ?. and
            ' CStr yield Nothing, and If falls back to the caption.
            said.Add(If(CStr(open.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)?.GetValue(open)), open.Text))
            ' BeginInvoke queues the click, so it runs after this tick returns, inside the
            ' dialog's own message loop, and closes it there.
            open.BeginInvoke(New MethodInvoker(AddressOf CType(b, Button).PerformClick))
        Next
    End Sub

    Private Function Window() As IIS_Agent_installer.Form1
        ' Show, not ShowDialog, so the test keeps control. A second Window() call reads the saved
        ' settings afresh, which is how tests check what the first window stored.
        Dim f As New IIS_Agent_installer.Form1
        f.Show()
        Return f
    End Function

    Private Function Admin(site As String, dir As String) As LorviLin.IISAgent.admin
        ' Targets one site and virtual directory, e.g. site Intranet with dir /app.
        Return New LorviLin.IISAgent.admin With {.sSiteName = site, .sVirtualDir = dir}
    End Function

    ' ---- IISAgentinstaller the config window ----

    <Fact>
    Public Sub InstallRunMergesTheOldSettingsAndCreatesTheKeyFile()
        ' Settings left by an earlier install. The run must keep DefaultDomain, URL and LogoffURL,
        ' drop Webauth_Debug, raise Version to 1 and delete this file.
        File.WriteAllText(Path.Combine(windir, "seiis.ini.old"), "Version=0" & vbCrLf & "DefaultDomain=EXAMPLE" & vbCrLf & "Webauth_Debug=True" & vbCrLf & "URL=1/old/F" & vbCrLf & "LogoffURL=/bye")
        ' The /install run is a separate mono process. The test does not wait for it to exit; it
        ' polls the ini for up to 60 seconds for isapiFilterPath, then kills the process.
        Dim psi As New ProcessStartInfo("mono", """" & Built(GetType(IIS_Agent_installer.Form1)) & """ /install") With {.UseShellExecute = False, .WorkingDirectory = dest}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            Dim until = Now.AddSeconds(60)
            Do Until Ini().Contains("isapiFilterPath=") OrElse Now > until
                Threading.Thread.Sleep(200)
            Loop
            p.Kill()
        End Using
        Dim text = Ini()
        Assert.Contains("DefaultDomain=EXAMPLE", text)
        Assert.Contains("Version=1", text)
        Assert.DoesNotContain("Webauth_Debug=True", text)
        Assert.Contains(vbCrLf & "URL=1/old/F", text)
        Assert.Contains(vbCrLf & "LogoffURL=/bye", text)
        Assert.Contains("isapiFilterPath=" & agent & "/webauthfilter64.dll", text)
        Assert.False(File.Exists(Path.Combine(windir, "seiis.ini.old")))
        ' The key file must hold a single run of at least 20 base64 characters.
        Assert.Matches("^[A-Za-z0-9+/=]{20,}$", File.ReadAllText(Path.Combine(windir, "seiis.db")))
    End Sub

    <Fact>
    Public Sub ServerTestReportsAnUnreachableServer()
        Dim f = Window()
        f.TextboxServer2.Text = "127.0.0.1"
        ' Port 1 on the loopback address has no listener, so the test must report an error rather
        ' than hang.
        f.TextboxPort2.Text = "1"
        f.TextboxSecret2.Text = "secret"
        Click(f, "TestButton2")
        ' Text3 is the window's status line that the test handlers write to.
        Assert.StartsWith("Error,", f.Text3.Text)
        ' An empty port field is tested too, not thrown out of the handler.
        f.Text3.Text = ""
        f.TextboxPort2.Text = ""
        Click(f, "TestButton2")
        Assert.StartsWith("Error", f.Text3.Text)
    End Sub

    <Fact>
    Public Sub ServersUpdateStoresTheSecretsEncryptedAndRestartsIIS()
        Dim f = Window()
        f.TextboxServer1.Text = "127.0.0.1"
        f.TextboxPort1.Text = "1645"
        f.TextboxSecret1.Text = "s3cret"
        f.CheckBoxIISInstall.Checked = True
        ' Command4 saves the server fields to seiis.ini.
        Click(f, "Command4")
        Dim text = Ini()
        Assert.Contains("SecurityServer1=127.0.0.1" & vbCrLf, text)
        Assert.Contains("RadiusPort1=1645" & vbCrLf, text)
        Assert.DoesNotContain("s3cret", text)
        ' Two encrypted forms of each secret are stored; neither may contain the plain text.
        Assert.Matches("SharedSecret1=\S{20,}", text)
        Assert.Matches("SharedSecret256_1=\S{20,}", text)
        Assert.Contains("iisreset", Commands())
        ' A freshly loaded window shows s3cret again, so the stored value decrypts back to what
        ' was typed.
        Assert.Equal("s3cret", Window().TextboxSecret1.Text)
    End Sub

    <Fact>
    Public Sub IISUpdateInstallsAndUninstallsTheAgent()
        Dim f = Window()
        f.CheckBoxIISInstall.Checked = True
        Click(f, "ButonIISUpdate")
        ' Installing registers the management entry in administration.config and adds the
        ' LorviLinAuth app under Default Web Site.
        Assert.Contains("LorviLinMMC", File.ReadAllText(Path.Combine(windir, "system32", "inetsrv", "config", "administration.config")))
        Assert.Contains("Default Web Site/LorviLinAuth", IisState())
        Assert.True(Window().CheckBoxIISInstall.Checked)

        f.CheckBoxIISInstall.Checked = False
        Click(f, "ButonIISUpdate")
        Assert.DoesNotContain("LorviLinMMC", File.ReadAllText(Path.Combine(windir, "system32", "inetsrv", "config", "administration.config")))
        ' Unchecking and updating again must remove both entries and run the IIS setup tool's
        ' uninstall.
        Assert.DoesNotContain("LorviLinAuth", IisState())
        Assert.Contains("iissetup.exe /uninstall", Commands())
    End Sub

    <Fact>
    Public Sub RDWebUpdateProtectsAndReleasesTheRDWebSite()
        Dim f = Window()
        f.CheckBoxRDWebProtect.Checked = True
        Click(f, "ButtonRDUpdate")
        Dim state = IisState()
        ' Protecting RD Web adds three rows: the site filter, the auth app in the RDWebAccess
        ' pool, and the module.
        Assert.Contains("FILTER" & vbTab & "Default Web Site" & vbTab & "LorviLinFilter", state)
        Assert.Contains("APP" & vbTab & "Default Web Site/LorviLinAuth" & vbTab & "RDWebAccess", state)
        Assert.Contains("MODULE" & vbTab & "LorviLinRDWebModule", state)
        Assert.Contains(vbCrLf & "URL=1/RDWeb/F", Ini())
        Assert.Contains(vbCrLf & "LogoffURL=logoff.aspx", Ini())
        Assert.Contains("RdpSign=False", Ini())
        ' Unprotect in a newly opened window.
        f = Window()
        ' The new window reads the protection back from IIS and ini state, so the box starts
        ' checked.
        Assert.True(f.CheckBoxRDWebProtect.Checked)
        f.CheckBoxRDWebProtect.Checked = False
        Click(f, "ButtonRDUpdate")
        state = IisState()
        Assert.DoesNotContain("FILTER", state)
        Assert.DoesNotContain("MODULE", state)
        Assert.DoesNotContain("URL=1/RDWeb/F", Ini())
    End Sub

    <Fact>
    Public Sub WindowTakesClicksAfterTheRestartDialog()
        Dim f = Window()
        ' PerformClick only acts on a button that can be selected, which requires it to be
        ' visible; the RD tab is selected so the button is shown.
        f.TabControl1.SelectedTab = f.TabPage3
        f.CheckBoxRDWebProtect.Checked = True
        f.ButtonRDUpdate.PerformClick()
        ' The timer recorded the restart dialog while ButtonRDUpdate's handler waited on it.
        Assert.Contains("Restart IIS", said)
        ' PerformClick, as a user's click, does nothing on a disabled window.
        f.CheckBoxRDWebProtect.Checked = False
        f.ButtonRDUpdate.PerformClick()
        ' The module row is gone only if the second click ran, that is, if the window took input
        ' again after the dialog closed.
        Assert.DoesNotContain("MODULE", IisState())
    End Sub

    <Fact>
    Public Sub RDWebSigningNeedsACertificateAndRunsThePoolAsLocalSystem()
        Run("makecert", "-r -n CN=rdweb.example.local rdweb.cer", dest)
        Dim cert As New X509Certificate2(Path.Combine(dest, "rdweb.cer"))
        ' The default store name is My; Finally takes the certificate back out even when an
        ' assertion fails.
        Using store As New X509Store(StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            store.Add(cert)
            Try
                Dim f = Window()
                f.CheckBoxRDWebProtect.Checked = True
                f.CheckBoxRDGatewaySign.Checked = True
                Click(f, "ButtonRDUpdate")
                ' With signing checked but no certificate chosen, a box asks for one and nothing
                ' about signing is written.
                Assert.Contains(said, Function(s) s.StartsWith("You must select a certificate"))
                Assert.DoesNotContain("RdpSign", Ini())

                ' FindString selects the first item whose text starts with the thumbprint.
                f.CertificateDropdown.SelectedIndex = f.CertificateDropdown.FindString(cert.GetCertHashString())
                Click(f, "ButtonRDUpdate")
                ' The flag and thumbprint must be adjacent lines, and the app pool must run as
                ' LocalSystem.
                Assert.Contains("RdpSign=True" & vbCrLf & "RdpSignThumbprint=" & cert.GetCertHashString(), Ini())
                Assert.Contains("POOLIDENTITY" & vbTab & "RDWebAccess" & vbTab & "LocalSystem", IisState())
            Finally
                store.Remove(cert)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RDGatewayUpdateSetsAndResetsThePlugins()
        ' RD Web tracing already on: the window's start changes nothing that needs IIS restarted.
        File.AppendAllText(Path.Combine(windir, "seiis.ini"), vbCrLf & "Rdweb_Debug=True")
        Dim f = Window()
        f.CheckBoxRDGatewayProtect.Checked = True
        Click(f, "ButtonRDUpdate")
        ' Protecting RD Gateway runs both plugin scripts with native. With tracing already on, no
        ' iisreset may appear in the log.
        Assert.Contains("cscript SetAuthenticationPlugin.vbs LorviLinAuthenticationEngine native", Commands())
        Assert.Contains("cscript SetAuthorizationPlugin.vbs LorviLinPolicyEngine native", Commands())
        Assert.Contains("Paa_Debug=False", Ini())
        Assert.True(f.CheckBoxRDGatewayProtect.Checked)
        Assert.DoesNotContain("iisreset", Commands())

        f.CheckBoxRDGatewayProtect.Checked = False
        Click(f, "ButtonRDUpdate")
        ' Unprotecting resets the authentication plugin from the RemoteDesktopGateway folder.
        Assert.Contains("RemoteDesktopGateway\SetAuthenticationPlugin.vbs native", Commands())
        Assert.False(f.CheckBoxRDGatewayProtect.Checked)
    End Sub

    <Fact>
    Public Sub ADFSUpdateRegistersAndUnregistersTheAdapter()
        Dim f = Window()
        f.CheckBoxADFSInstall.Checked = True
        f.TextBoxs1.Text = "Enter your passcode"
        ' Registering the adapter installs it in the GAC, adds the provider row and stores the
        ' prompt text as ADFSString1.
        Click(f, "ButtonADFSUpdate")
        Assert.Contains("gacutil.exe /i", Commands())
        Assert.Contains("ADFSPROVIDER" & vbTab & "LorviLinADFS", IisState())
        Assert.Contains("ADFSString1=Enter your passcode", Ini())
        Assert.True(Window().CheckBoxADFSInstall.Checked)

        f.CheckBoxADFSInstall.Checked = False
        Click(f, "ButtonADFSUpdate")
        Assert.DoesNotContain("ADFSPROVIDER", IisState())
        Assert.Contains("gacutil.exe /u LorviLinADFS", Commands())
    End Sub

    <Fact>
    Public Sub ADFSRestartWindowReportsTheServiceItCannotReach()
        Dim r = New IIS_Agent_installer.restart
        r.Show()
        Click(r, "Button2")
        Assert.Equal("Error restarting ADFS Service", r.Label1.Text)
    End Sub

    ' ---- IISAgentuninstaller the uninstaller ----

    <Fact>
    Public Sub UninstallerUpgradeRunOnlyBacksUpTheSettings()
        Dim exe = Built(GetType(IIS_Agent_uninstaller.Module1))
        ' The upgrade-code argument makes the uninstaller only copy seiis.ini to seiis.ini.old
        ' unchanged and run no APPCMD.
        Run("mono", """" & exe & """ {UPGRADE-CODE}", dest)
        Assert.Equal(Ini(), File.ReadAllText(Path.Combine(windir, "seiis.ini.old")))
        Assert.DoesNotContain("APPCMD", Commands())
    End Sub

    <Fact>
    Public Sub UninstallerRemovesTheAgentFromIIS()
        ' Enabling Intranet first and adding a URL entry for site 2 gives the full uninstall a
        ' filter, an app and a module check to remove.
        Admin("Intranet", "/").enablesite()
        File.AppendAllText(Path.Combine(windir, "seiis.ini"), vbCrLf & "URL=2/F")
        Run("mono", """" & Built(GetType(IIS_Agent_uninstaller.Module1)) & """", dest)
        Assert.DoesNotContain("FILTER", IisState())
        Assert.Contains("iissetup.exe /uninstall", Commands())
        Assert.Contains("APPCMD.exe delete app", Commands())
        Assert.Contains("APPCMD.exe list module LorviLinRDWebModule", Commands())
    End Sub

    ' ---- LorviLinIISAgent the library's rules ----

    <Fact>
    Public Sub ProtectWritesOneEntryPerDirAndChildrenInheritIt()
        Dim a = Admin("Intranet", "/app")
        a.bBasicAuth = True
        ' protect returns OK on success and otherwise an error text starting with "Error".
        Assert.Equal("OK", a.protect())
        a.bBasicAuth = False
        a.protect()
        ' Protecting the same dir again replaces its entry: only the /F form remains, with no /B
        ' left behind.
        Assert.Contains(vbCrLf & "URL=2/app/F", Ini())
        Assert.DoesNotContain("URL=2/app/B", Ini())

        Dim child = Admin("Intranet", "/app/sub")
        ' /app/sub has no entry of its own, so its settings come from /app: protected, inherited
        ' from /app, without basic auth.
        child.geturlsettings()
        Assert.True(child.bIsProtected)
        Assert.Equal("/app", child.sInherited)
        Assert.False(child.bBasicAuth)

        a.unprotect()
        ' Unprotecting removes every URL line for that dir.
        Assert.DoesNotContain("URL=2/app", Ini())
        Assert.StartsWith("Error, can't find site id", Admin("Nowhere", "/").protect())
        ' Protecting /RDWeb on Default Web Site moves it to the RDWebAccess pool, and here that
        ' step returns its error text.
        Assert.StartsWith("Error setting application pool to RDWebAccess", Admin("Default Web Site", "/RDWeb").protect())
        ' A seiis.ini that cannot be written is reported, not taken as done.
        File.Delete(Path.Combine(windir, "seiis.ini")) : Directory.CreateDirectory(Path.Combine(windir, "seiis.ini"))
        ' A directory named seiis.ini makes the write fail, and protect must return the error.
        Assert.StartsWith("Error, ", Admin("Intranet", "/app").protect())
    End Sub

    <Fact>
    Public Sub EnableAndDisableSwitchTheFilterPerSite()
        Dim a = Admin("Intranet", "/")
        a.enablesite()
        a.getenablesettings()
        Assert.True(a.bIsEnabled)
        Dim other = Admin("Default Web Site", "/")
        other.getenablesettings()
        Assert.False(other.bIsEnabled)
        ' Site id 2 maps to Intranet, the same id the URL entries carry.
        Assert.Equal("Intranet", a.getsitename("2"))
        a.disablesite()
        a.getenablesettings()
        Assert.False(a.bIsEnabled)
    End Sub

    <Fact>
    Public Sub EnvSettingsLogoffURLsAndTrustedClients()
        Dim a = Admin("Intranet", "/")
        a.getenvsettings()
        a.sHostname = "www.example.local"
        a.sTimeout = "30"
        ' Hostname and timeout are written, then read back before the list edits below run.
        a.setenvsettings()
        a.getenvsettings()
        ' A setting whose text starts another one's is a setting of its own.
        a.sLogoffURL = "/logout2"
        a.addlogoffURL()
        a.sLogoffURL = "/logout"
        a.addlogoffURL()
        ' Adding /logout a second time must not create a duplicate entry.
        a.addlogoffURL()
        a.sTrustedClient = "10.0.0.50"
        a.addtrusted()
        a.sTrustedClient = "10.0.0.5"
        a.addtrusted()
        Dim b = Admin("Intranet", "/")
        b.getenvsettings()
        Assert.Equal("www.example.local", b.sHostname)
        Assert.Equal("30", b.sTimeout)
        Assert.Equal({"/logout2", "/logout"}, b.sLogoffURLs)
        Assert.Equal({"10.0.0.50", "10.0.0.5"}, b.sTrustedClients)
        b.sLogoffURL = "/logout"
        b.deletelogoffURL()
        b.sTrustedClient = "10.0.0.5"
        b.deletetrusted()
        Dim c = Admin("Intranet", "/")
        c.getenvsettings()
        Assert.Equal({"/logout2"}, c.sLogoffURLs)
        Assert.Equal({"10.0.0.50"}, c.sTrustedClients)
    End Sub

    <Fact>
    Public Sub RestartIISDialogRunsIisreset()
        Admin("Intranet", "/").restartiis()
        Assert.Contains("iisreset", Commands())
    End Sub

End Class

''' <summary>The config window's server test against radius_service.exe (the WebauthRadius fixture of WebauthTests.vb:
''' its NAS 127.0.0.1 with secret testing123).</summary>
Public Class IISAgentRadiusTests
    Implements IClassFixture(Of WebauthRadius)

    ''' <summary>
    ''' The class fixture gives one running RADIUS service, shared by every test in this class.
    ''' </summary>
    Private ReadOnly radius As WebauthRadius

    Public Sub New(s As WebauthRadius)
        radius = s
    End Sub

    <Fact>
    Public Sub ServerTestNeedsTheServersSharedSecret()
        ' The window rewrites %windir%\seiis.ini when it loads: the fixture's windir, not the sample install's.
        Dim oldWindir = Environment.GetEnvironmentVariable("windir")
        ' Set before the form is created, so its load already reads and rewrites the fixture's
        ' seiis.ini.
        Environment.SetEnvironmentVariable("windir", radius.Windir)
        Dim f As New IIS_Agent_installer.Form1
        f.Show()
        f.TextboxServer1.Text = "127.0.0.1"
        f.TextboxPort1.Text = radius.Port.ToString()
        f.TextboxSecret1.Text = "testing123"
        Click(f, "TestButton1")
        ' With the right secret, the server test reports the exact text Server OK.
        Assert.Equal("Server OK", f.Text3.Text)
        f.TextboxSecret1.Text = "not-the-secret"
        Click(f, "TestButton1")
        ' With a wrong secret, the server still answers, and the window names the secret mismatch.
        Assert.Equal("Error, Shared Secret Does Not Match The Server", f.Text3.Text)
        f.Dispose()
        ' Puts back the windir value that other test classes rely on.
        Environment.SetEnvironmentVariable("windir", oldWindir)
    End Sub

End Class
