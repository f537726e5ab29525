Imports Microsoft.Win32

''' <summary>
''' The report window. RadioButtonN picks report type N, TextBox1/TextBox3 hold the days of the two
''' "last XX days" reports, TextBox2 the LDAP base and TextBox4 the custom filter. button_run runs
''' the report on sDomain (every domain when empty) and writes its CSV to sListToFile and mails it
''' to sMail, as main sets them from the command line, else to the file the user picks.
''' </summary>
Public Class Form1
    Dim env As New AppSettings
    Dim mydebug As New mydebug
    Friend bDebug As Boolean
    Friend sDomain As String = ""
    Friend sListToFile As String = ""
    Friend sMail As String = ""

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo enderror
        Dim k As Object
        mydebug.sDebugFile = "report.txt"
        k = Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Security Server", False)
        If k Is Nothing Then
            MsgBox("Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server")
            Exit Sub
        End If
        env.getconfig(AppSettings.DebugType.Debug_report, k.GetValue("InstallDir", ""), False)
        k.Close()
        If bDebug Then mydebug.bDebug = True
        Exit Sub
enderror:
        mydebug.message("a", "Form1_Load.---------- WARNING ERROR " & Err.Description)
        Resume Next
    End Sub

    Private Sub button_run_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_run.Click
        On Error GoTo enderror
        Dim r As New report
        Dim ri As New form_report_interface With {.f = Me}
        r.bCalledByThickClient = True
        For Each c As Control In Me.Controls
            If TypeOf c Is RadioButton AndAlso CType(c, RadioButton).Checked Then r.ReportType = CInt(Mid(c.Name, 12))
        Next
        If r.ReportType = report.eReportType.UsersAuthInLastXXDays Then r.iDays = Val(TextBox3.Text) Else r.iDays = Val(TextBox1.Text)
        r.sLdapBase = TextBox2.Text
        r.sCustomFilter = TextBox4.Text
        button_run.Enabled = False
        If sDomain = "" Then
            r.RunReportAllDomains(ri)
        Else
            r.setdomain(sDomain)
            r.runreport(ri)
        End If
        ' With no /file= or /email= given, the window asks where to save the report.
        Dim sFile As String = sListToFile
        If sFile = "" And sMail = "" AndAlso SaveFileDialog1.ShowDialog() = DialogResult.OK Then sFile = SaveFileDialog1.FileName
        If sFile <> "" Then IO.File.WriteAllText(sFile, r.sReportOutput)
        If sMail <> "" Then Label2.Text = New secommon(New EnvironmentConfig).SendEmailMessage(AppSettings.sMailAdmin, sMail, "Report: " & r.ReportType.ToString, r.sReportOutput, Nothing, False)
        button_run.Enabled = True
        Exit Sub
enderror:
        mydebug.message("a", "button_run_Click.---------- WARNING ERROR " & Err.Description)
        Label2.Text = "ERROR " & Err.Description
        Resume Next
    End Sub

    ''' <summary>Shows the report's status and progress on the window while it runs.</summary>
    Private Class form_report_interface
        Inherits report_interfacer
        Public f As Form1

        Public Overrides Sub setHTML(html As String)
        End Sub

        Public Overrides Sub setStatus(status As String)
            f.Label2.Text = status
            Application.DoEvents()
        End Sub

        Public Overrides Sub setProgress(value As Integer)
            f.ProgressBar1.Value = Math.Min(Math.Max(value, 0), f.ProgressBar1.Maximum)
            Application.DoEvents()
        End Sub

        Public Overrides Sub setProgressMax(value As Integer)
            f.ProgressBar1.Maximum = Math.Max(value, 0)
        End Sub
    End Class
End Class
