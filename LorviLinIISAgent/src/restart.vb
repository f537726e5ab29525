Imports System.Threading.Thread

Friend Class restart
    Dim mydebug As New mydebug
    Dim admin As New admin
    Friend bdebug As Boolean
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Ending the dialog by its result (not Close) keeps the form instance so it can be shown again.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error GoTo err
        Dim sMoniker As String = "[" & CurrentThread.ManagedThreadId.ToString & "]"
        ' bDebug and sDebugFile are Shared, so these settings apply to every mydebug instance.
        mydebug.bDebug = bdebug
        mydebug.sDebugFile = "iismmc.txt"
        mydebug.message("a", "Button2.called")
        ' The dialog ends after iisreset, and also after an error, since the handler resumes.
        admin.runcmd("iisreset", "", True)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Exit Sub
err:
        mydebug.message("a", "env.---------- WARNING ERROR " & Err.Description)
        MsgBox("IIS restart failed: " & Err.Description, MsgBoxStyle.Exclamation)
        Resume Next 'continues after reporting the error
    End Sub

    Private Sub restart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Label2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

End Class
