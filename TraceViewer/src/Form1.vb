''' <summary>
''' Loads a text trace into a shared string and shows it in the main text box. The trace comes from
''' the first command-line argument at startup or from a file picked in the open dialog. Filtering
''' rebuilds the shown text line by line from that stored string, so repeated filters always start
''' from the full trace. Saving appends whatever the box currently shows to a chosen file. Clearing
''' empties the box and the loaded file on disk, but the stored string keeps its contents.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Full unfiltered trace text that every filter pass reads from.
    ''' </summary>
    Dim sTrace As String
    ''' <summary>
    ''' Path of the loaded trace, which Button4 later truncates.
    ''' </summary>
    Dim sFileName As String
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Loading happens in the FileOk handler, which runs only when the user confirms a file.
        OpenFileDialog1.ShowDialog()
    End Sub

    Private Sub OpenFileDialog1_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        Dim sStream As System.IO.StreamReader

        sFileName = OpenFileDialog1.FileName

        sStream = New System.IO.StreamReader(sFileName)
        sTrace = sStream.ReadToEnd
        sStream.Close()

        TextBox1.Text = sTrace

    End Sub

    Private Sub dofilter()
        Dim sFiltered As String = ""
        Dim arrLog() As String
        Dim sLogLine As String
        Dim counter As Long

        ' When env, envm and seldap are all checked and seldapremote and license are unchecked,
        ' the stored trace is shown as is, without the search, thread or AES settings.
        If CheckBoxenv.Checked = False Or CheckBoxenvm.Checked = False Or CheckBoxseldap.Checked = False Or CheckBoxseldapremote.Checked = True Or CheckBoxlicense.Checked = True Then
            TextBox1.Text = "Updating, Please Wait..."
            Application.DoEvents()
            ' Lines are split on CR LF only, so a file with bare LF endings is treated as a single
            ' line.
            arrLog = Split(sTrace, vbCrLf)
            For Each sLogLine In arrLog
                Dim bAdd As Boolean = True


                ' Matching ignores case. An empty search box keeps every line, because InStr of an
                ' empty string returns 1.
                If InStr(sLogLine.ToLower, TextBoxSearch.Text.ToLower) = 0 Then
                    bAdd = False
                End If
                If Not TextBoxThread.Text = "" Then
                    ' The thread text must appear inside square brackets, so "12" matches "[12]"
                    ' but not "[123]".
                    If InStr(sLogLine, "[" & TextBoxThread.Text & "]") = 0 Then
                        bAdd = False
                    End If
                End If
                If CheckBoxenv.Checked = False Then
                    ' These keyword checks are case-sensitive, unlike the search box.
                    If InStr(sLogLine, "env.getconfig") > 0 Then
                        bAdd = False
                    End If
                End If
                If CheckBoxenvm.Checked = False Then
                    If InStr(sLogLine, "envm.getconfig") > 0 Then
                        bAdd = False
                    End If
                End If
                If CheckBoxseldap.Checked = False Then
                    ' remoteldap lines are exempt here and are governed only by the seldapremote
                    ' box below.
                    If InStr(sLogLine, "seldap.") > 0 Then
                        If InStr(sLogLine, "seldap.remoteldap") = 0 Then
                            bAdd = False
                        End If
                    End If
                End If
                If CheckBoxseldapremote.Checked = False Then
                    If InStr(sLogLine, "seldap.remoteldap") > 0 Then
                        bAdd = False
                    End If
                End If
                If CheckBoxlicense.Checked = False Then
                    If InStr(sLogLine, "license.") > 0 Then
                        bAdd = False
                    End If
                End If
                If CheckBoxAES.Checked = False Then
                    If InStr(sLogLine, "aes.") > 0 Then
                        bAdd = False
                    End If
                End If


                If bAdd = True Then
                    sFiltered = sFiltered & sLogLine & vbCrLf
                End If
                counter += 1
                ' Every 1000 lines, a dot is added as progress and pending window messages are
                ' processed, so a 5000-line trace shows five dots.
                If counter = 1000 Then
                    TextBox1.Text = TextBox1.Text & "."
                    counter = 0
                    Application.DoEvents()
                End If
            Next
        Else
            sFiltered = sTrace
        End If

        TextBox1.Text = sFiltered

    End Sub

    Private Sub CheckBoxenv_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxenv.CheckedChanged

    End Sub

    Private Sub CheckBoxenvm_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxenvm.CheckedChanged

    End Sub

    Private Sub CheckBoxseldap_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxseldap.CheckedChanged

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        dofilter()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim args = My.Application.CommandLineArgs
        Dim sStream As System.IO.StreamReader
        If args.Count > 0 Then
            sFileName = args.First
            ' Only the first argument is used, and it is read the same way as in the open dialog.
            sStream = New System.IO.StreamReader(sFileName)
            sTrace = sStream.ReadToEnd
            sStream.Close()
            TextBox1.Text = sTrace
        End If

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim sStream As System.IO.StreamWriter
        Dim objEncoding As System.Text.Encoding


        SaveFileDialog1.ShowDialog()

        If Not SaveFileDialog1.FileName = "" Then
            objEncoding = System.Text.Encoding.UTF8
            ' The True argument appends, so saving to an existing file adds to its end.
            sStream = New IO.StreamWriter(SaveFileDialog1.FileName, True, objEncoding)
            sStream.Write(TextBox1.Text)
            sStream.Close()
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim sStream As System.IO.StreamWriter
        TextBox1.Text = ""
        ' With no file loaded, only the box is cleared.
        If sFileName = "" Then Exit Sub
        ' The False argument overwrites, which leaves the trace file empty.
        sStream = New IO.StreamWriter(sFileName, False)
        sStream.Write("")
        sStream.Close()
    End Sub
End Class
