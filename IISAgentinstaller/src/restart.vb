' Windows form that restarts the ADFS service (adfssrv) when a button is pressed: it stops the
' service, waits for Stopped, then starts it and waits for Running, showing progress on a label
' and progress bar. Each wait goes through WaitPumping, which keeps the form handling messages
' between status polls. Errors use VB's On Error handling and end at one shared label that logs
' the error, shows a message and disposes the controller.
Option Strict On
Option Explicit On
Imports System.ServiceProcess
Imports System.Threading

Class restart

    Private mydebug As New mydebug
    Friend bdebug As Boolean

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Restarts adfssrv only if it is currently running. A service that is not running is reported,
    ''' not started.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        ' we restart ADFS

        On Error GoTo IIS_To_G0

        Dim ThreadId As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"
        mydebug.message("a", "restart.Button2.called")
        Dim sc As New ServiceController("adfssrv")
        ' Under Resume Next, a failure while reading Status, such as an unknown service name,
        ' continues into the If body with Err set. The check below sends that case to the error
        ' branch.
        On Error Resume Next

        If (sc.Status.Equals(ServiceControllerStatus.Running)) Then
            If Err.Number() = 0 Then
                ' Restores jump-to-label handling, so errors during Stop or Start go to the shared
                ' exit.
                On Error GoTo IIS_To_G0
                mydebug.message("a", "restart.Button2.Command1.Stopping WWW")
                Label1.Text = "Attempting To Stop ADFS Service"
                ProgressBar1.Step = 1

                ProgressBar1.Value = 0
                System.Windows.Forms.Application.DoEvents()

                sc.Stop()
                ' Each loop polls up to 180 times with about a second between polls, so each phase
                ' gives up after roughly three minutes.
                Dim i As Int16 = 0
                For i = 1 To 180
                    ProgressBar1.PerformStep()
                    ' Status is checked before waiting, so an already stopped service leaves the
                    ' loop after one step.
                    If sc.Status.Equals(ServiceControllerStatus.Stopped) Then Exit For
                    WaitPumping(1000)
                    ' ServiceController caches Status until Refresh is called, so without this the
                    ' loop would never see the change.
                    sc.Refresh()
                    If (i = 180) Then
                        Label1.Text = "Error trying to stop ADFS Service"
                        mydebug.message("a", "restart.Button2.Error trying to stop World Wide Web Publishing Service")
                        sc.Dispose()
                        Exit Sub
                    End If
                Next
                ' Resets the bar so the start phase shows its own progress from zero.
                ProgressBar1.Value = 0
                ProgressBar1.Update()
                System.Windows.Forms.Application.DoEvents()

                Label1.Text = "Attempting To Start ADFS Service"
                System.Windows.Forms.Application.DoEvents()
                sc.Start()
                For i = 1 To 180
                    ProgressBar1.PerformStep()
                    If sc.Status.Equals(ServiceControllerStatus.Running) Then Exit For
                    WaitPumping(1000)
                    sc.Refresh()
                    If (i = 180) Then
                        Label1.Text = "Error trying to start ADFS Service"
                        mydebug.message("a", "restart.Button2.Error trying to start ADFS Service")
                        sc.Dispose()
                        Exit Sub
                    End If
                Next

                mydebug.message("a", "restart.Button2.ADFS Restarted OK")
                ' On success the code falls through to the label. Err is zero there, so only the
                ' dispose runs.
                Me.Hide()
            Else
                mydebug.message("a", "Button2.error setting up service controller, error=" & Err.Description)
                Label1.Text = "Error restarting ADFS Service"
            End If
        Else
            Label1.Text = "ADFS Service is not running"
            mydebug.message("a", "restart.Button2.ADFS Service is not running")
        End If

' Any error after this point is logged and the sequence ends, so a failed Stop or Start is
' reported rather than polled.
IIS_To_G0:

        If Err.Number() <> 0 Then
            mydebug.message("a", "restart.Button2.---------- WARNING ERROR " & Err.Description)
            Label1.Text = "Error restarting ADFS Service"
        End If
        If sc IsNot Nothing Then sc.Dispose()
    End Sub

    Private Sub WaitPumping(ByVal ms As Integer)
        ' For ms=1000 this loops about 20 times, sleeping in 50 ms slices and pumping messages in
        ' between so the form stays responsive.
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do While Date.Now < until
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Sub restart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Label2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
