Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>The Trace Viewer's jobs, through its Form1 handlers.</summary>
Public Class TraceViewerTests

    ''' <summary>
    ''' Three lines are on thread [7] and one is on [17]. The tests compare whole text, so the CRLF
    ''' endings are part of every expected value.
    ''' </summary>
    Private Const TraceText As String = "a [7] seldap.getdn" & vbCrLf & "b [17] env.getconfig" & vbCrLf & "c [7] seldap.remoteldap" & vbCrLf & "d [7] aes.Encrypt" & vbCrLf

    ''' <summary>
    ''' Writes TraceText to a fresh temp file and returns its path through ByRef so a test can check
    ''' the file later. It then loads the file by invoking FileDialog's Protected OnFileOk, which
    ''' raises FileOk as if the user had chosen FileName.
    ''' </summary>
    Private Function OpenTrace(ByRef path As String) As WindowsApplication1.Form1
        path = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, TraceText)
        Dim f As New WindowsApplication1.Form1
        f.OpenFileDialog1.FileName = path
        GetType(FileDialog).GetMethod("OnFileOk", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f.OpenFileDialog1, {New System.ComponentModel.CancelEventArgs()})
        Return f
    End Function

    <Fact>
    Public Sub OpenShowsTheChosenFile()
        Dim path As String = Nothing
        Dim f = OpenTrace(path)
        Assert.Equal(TraceText, f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub FilterKeepsThreadAndSearchMatchesAndDropsUncheckedClasses()
        Dim path As String = Nothing
        Dim f = OpenTrace(path)
        f.CheckBoxseldapremote.Checked = True
        f.TextBoxThread.Text = "7"
        Click(f, "Button2")
        ' seldap. lines go with the seldap box, aes. lines with the aes box, thread 17 is not [7].
        Assert.Equal("c [7] seldap.remoteldap" & vbCrLf, f.TextBox1.Text)
        ' CheckBoxseldapremote stays checked from the first filter. Line c drops because it lacks
        ' the search text, and "ENCRYPT" finding "Encrypt" shows that the search ignores case.
        f.CheckBoxAES.Checked = True
        f.TextBoxSearch.Text = "ENCRYPT"
        Click(f, "Button2")
        Assert.Equal("d [7] aes.Encrypt" & vbCrLf, f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub FilterWithEnvEnvmAndSeldapCheckedShowsTheTraceUnchanged()
        Dim path As String = Nothing
        Dim f = OpenTrace(path)
        ' The search matches no line, yet the whole trace is expected, so with these three boxes
        ' checked the search does not narrow the text.
        f.CheckBoxenv.Checked = True : f.CheckBoxenvm.Checked = True : f.CheckBoxseldap.Checked = True
        f.TextBoxSearch.Text = "nothing matches this"
        Click(f, "Button2")
        Assert.Equal(TraceText, f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub SaveAppendsTheShownTextToTheChosenFile()
        Dim path As String = Nothing
        Dim f = OpenTrace(path)
        Dim target = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        f.SaveFileDialog1.FileName = target
        f.SaveFileDialog1.OverwritePrompt = False
        ' Two saves to a file that did not exist leave TraceText twice, so each save appends.
        AcceptNextDialog(Sub() Click(f, "Button3"))
        AcceptNextDialog(Sub() Click(f, "Button3"))
        Assert.Equal(TraceText & TraceText, File.ReadAllText(target))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheWindowAndTheOpenedFile()
        Dim path As String = Nothing
        Dim f = OpenTrace(path)
        Click(f, "Button4")
        Assert.Equal("", f.TextBox1.Text)
        ' The file at path must be truncated to zero bytes, not only the window cleared.
        Assert.Equal(0, New FileInfo(path).Length)
    End Sub

End Class
