Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>The Service Account Wizard's jobs, through its FORM handlers, against the slapd directory
''' (stubs/ldap) and the dsacls stand-in (stubs/dsacls, put on PATH here as the README does).</summary>
Public Class ServiceAccountWizardTests

    Private Const Root As String = "DC=example,DC=local"
    Private Const Svc As String = "CN=svcsecurity,CN=Users," & Root
    Private ReadOnly grants As String = Path.GetTempFileName()

    Public Sub New()
        Dim dir = Path.GetDirectoryName(New Uri(GetType(ServiceAccountWizardTests).Assembly.CodeBase).LocalPath)
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "dsacls"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "stubs", "dsacls") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("DSACLS_LOG", grants)
    End Sub

    Private Function Wizard() As ServiceAccountWizard.FORM
        Dim f As New ServiceAccountWizard.FORM
        f.Show()
        Return f
    End Function

    Private Function GetDN(f As ServiceAccountWizard.FORM, user As String) As String
        f.USERNAME.Text = user
        Click(f, "GETDNBUTTON")
        Return f.DN.Text
    End Function

    <Fact>
    Public Sub LoadShowsTheDomainFromRootDSE()
        Dim f = Wizard()
        Assert.EndsWith("(" & Root & ")", f.Text)
        Assert.True(f.APPLY.Enabled)
    End Sub

    <Fact>
    Public Sub GetDNFindsTheAccountByButtonAndByEnter()
        Dim f = Wizard()
        Assert.Equal(Svc, GetDN(f, "svcsecurity"))
        f.DN.Text = ""
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f.USERNAME, {New KeyPressEventArgs(ControlChars.Cr)})
        Assert.Equal(Svc, f.DN.Text)
    End Sub

    <Fact>
    Public Sub GetDNEscapesFilterCharactersAndReportsUnknownNames()
        Dim f = Wizard()
        Assert.Equal("CN=svc(app),CN=Users," & Root, GetDN(f, "svc*(app)"))
        ' Unescaped, "al*" would match alice.
        Assert.Equal("ERROR: Not found", GetDN(f, "al*"))
        Assert.Equal("ERROR: Not found", GetDN(f, "nobody"))
    End Sub

    <Fact>
    Public Sub ApplyWithTheDefaultBoxesGrantsTelexNumbersAtTheDomainRoot()
        Dim f = Wizard()
        GetDN(f, "svcsecurity")
        Click(f, "APPLY")
        Assert.Equal({"RP;primaryTelexNumber", "WP;primaryTelexNumber", "RP;telexNumber", "WP;telexNumber"}.Select(Function(g) Root & vbTab & "/G EXAMPLE\svcsecurity:" & g & ";user" & vbTab & "/I:S"), File.ReadAllLines(grants))
        Assert.Contains("  dsacls.exe """ & Root & """ /G ""EXAMPLE\svcsecurity:RP;telexNumber;user"" /I:S", f.OUTPUT.Text)
        Assert.True(f.LabelComplete.Visible)
    End Sub

    <Fact>
    Public Sub ApplyWithEveryBoxGrantsAtTheOUAndDebugShowsTheToolsOutput()
        Dim f = Wizard()
        GetDN(f, "svcsecurity")
        f.OU.Text = "CN=Users," & Root
        For Each box In {f.CheckBox_mobile, f.CheckBox_mail, f.CheckBox_ResetPassword, f.CheckBox_ChangePassword, f.CheckBox_pwdLastSet, f.CheckBox_userAccountControl}
            box.Checked = True
        Next
        SetField(f, "verbose", True)
        Click(f, "APPLY")
        Dim lines = File.ReadAllLines(grants)
        Assert.Equal(14, lines.Length)
        Assert.All(lines, Sub(l) Assert.StartsWith("CN=Users," & Root & vbTab & "/G EXAMPLE\svcsecurity:", l))
        Assert.Contains("CN=Users," & Root & vbTab & "/G EXAMPLE\svcsecurity:CA;Reset Password;user" & vbTab & "/I:S", lines)
        Assert.Contains("The command completed successfully", f.OUTPUT.Text)
        Assert.True(f.LabelComplete.Visible)
    End Sub

    <Fact>
    Public Sub ApplyStopsWithoutAValidDNOrAnAccountInTheDirectory()
        Dim f = Wizard()
        GetDN(f, "nobody")
        Click(f, "APPLY")
        Assert.Equal("Error: Invalid DN" & vbNewLine, f.OUTPUT.Text)
        f.DN.Text = "CN=gone,CN=Users," & Root
        Click(f, "APPLY")
        Assert.Equal("Error: Failed to get Netbios name for user:nobody" & vbNewLine, f.OUTPUT.Text)
        Assert.Equal(0, New FileInfo(grants).Length)
        Assert.False(f.LabelComplete.Visible)
    End Sub

End Class
