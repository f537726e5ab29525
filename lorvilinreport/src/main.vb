' Reads command-line switches, loads their values into the Form1 default instance, and then either
' runs a report unattended or opens the form for interactive use. Each switch sets a field or
' control on Form1 before the form is shown, so the form starts with those settings. With /auto,
' the form is shown, its run button is clicked in code, and the result becomes the process exit
' code. Without /auto, the form opens as a modal dialog.
Imports System.Threading


Module main


    <STAThread>
    Function Main(ByVal args As String()) As Integer
        ' Any failing statement is skipped, not thrown, so auto mode must read Err.Number to
        ' detect a failed run.
        On Error Resume Next
        ' lRun becomes False only through /hidegui. bReport and bOutputExist are the two
        ' conditions auto mode requires.
        Dim lRun As Boolean = True
        Dim bReport = False
        Dim bOutputExist As Boolean = False
        If args.Length > 0 Then
            'check commandline args
            Dim bAuto As Boolean = False
            ' Arguments are handled in order, so a repeated switch keeps its last value. An
            ' unrecognised switch opens the usage dialog and returns 0 without running anything.
            For Each sArg As String In args
                If sArg = "/auto" Then
                    'we are running from windows schedular so do everything automatically
                    'other options such as /RADIOX must be set
                    bAuto = True
                ElseIf sArg = "/debug" Then
                    Form1.bDebug = True
                ElseIf sArg = "/hidegui" Then
                    lRun = False
                ElseIf InStr(sArg, "=") > 0 Then
                    ' The switch is split at its first "=". For example, "/days=30" has InStr 6,
                    ' so the name is Left 5, "/days", and the value is Mid from 7, "30". Any later
                    ' "=" stays in the value, which the LDAP form of /domain needs.
                    If Left(sArg, InStr(sArg, "=") - 1) = "/report" Then
                        Dim iRadio As Integer = CInt(Mid(sArg, InStr(sArg, "=") + 1))
                        ' The numbers do not map one to one onto the buttons. Values 1–7 use the
                        ' same button number, 8–23 use the number plus one, 24 uses RadioButton8
                        ' and 25 uses RadioButton26.
                        Select Case iRadio
                            Case 1
                                Form1.RadioButton1.Checked = True
                            Case 2
                                Form1.RadioButton2.Checked = True
                            Case 3
                                Form1.RadioButton3.Checked = True
                            Case 4
                                Form1.RadioButton4.Checked = True
                            Case 5
                                Form1.RadioButton5.Checked = True
                            Case 6
                                Form1.RadioButton6.Checked = True
                            Case 7
                                Form1.RadioButton7.Checked = True
                            Case 8
                                Form1.RadioButton9.Checked = True
                            Case 9
                                Form1.RadioButton10.Checked = True
                            Case 10
                                Form1.RadioButton11.Checked = True
                            Case 11
                                Form1.RadioButton12.Checked = True
                            Case 12
                                Form1.RadioButton13.Checked = True
                            Case 13
                                Form1.RadioButton14.Checked = True
                            Case 14
                                Form1.RadioButton15.Checked = True
                            Case 15
                                Form1.RadioButton16.Checked = True
                            Case 16
                                Form1.RadioButton17.Checked = True
                            Case 17
                                Form1.RadioButton18.Checked = True
                            Case 18
                                Form1.RadioButton19.Checked = True
                            Case 19
                                Form1.RadioButton20.Checked = True
                            Case 20
                                Form1.RadioButton21.Checked = True
                            Case 21
                                Form1.RadioButton22.Checked = True
                            Case 22
                                Form1.RadioButton23.Checked = True
                            Case 23
                                Form1.RadioButton24.Checked = True
                            Case 24
                                Form1.RadioButton8.Checked = True
                            Case 25
                                Form1.RadioButton26.Checked = True
                            Case Else
                                ' After this message Main returns 0 because no exit value was set.
                                MsgBox("Incorrect use of the command line option /report, it must be set to a number between 1 and 25")
                                Exit Function
                        End Select
                        bReport = True
                    ElseIf Left(sArg, InStr(sArg, "=") - 1) = "/domain" Then
                        Form1.sDomain = Mid(sArg, InStr(sArg, "=") + 1)
                        'must use format LDAP://OU=Test Users,DC=domain,DC=local
                    ElseIf Left(sArg, InStr(sArg, "=") - 1) = "/ldapbase" Then
                        Form1.TextBox2.Text = Mid(sArg, InStr(sArg, "=") + 1)
                        'Domain.com
                    ElseIf Left(sArg, InStr(sArg, "=") - 1) = "/days" Then
                        Form1.TextBox1.Text = Mid(sArg, InStr(sArg, "=") + 1)
                        ' One /days value fills both day boxes.
                        Form1.TextBox3.Text = Form1.TextBox1.Text
                    ElseIf Left(sArg, InStr(sArg, "=") - 1) = "/file" Then
                        Form1.sListToFile = Mid(sArg, InStr(sArg, "=") + 1)
                        ' Either /file or /email meets the auto-mode requirement for a report
                        ' destination.
                        bOutputExist = True
                    ElseIf Left(sArg, InStr(sArg, "=") - 1) = "/email" Then
                        Form1.sMail = Mid(sArg, InStr(sArg, "=") + 1)
                        bOutputExist = True
                    Else
                        Dialog_usage.ShowDialog()
                        Exit Function
                    End If
                Else
                    Dialog_usage.ShowDialog()
                    Exit Function
                End If
            Next
            ' Auto mode refuses to run unless both a report and a destination are set.
            If bAuto Then


                If Not bReport Then
                    MsgBox("/report= is not set, this is required, use /? for help")
                    Exit Function
                End If
                If Not bOutputExist Then
                    MsgBox("/file or /email is not set, no way to send report output, use /? for help")
                    Exit Function
                End If

                If Not lRun Then Form1.WindowState = FormWindowState.Minimized
                ' Clearing here means only errors raised while showing the form or running the
                ' report count toward the exit code.
                Err.Clear()
                Form1.Show()
                Form1.button_run.PerformClick()
                ' button_run_Click handles its own errors and leaves "ERR..." or "ERROR ..." in Label2.
                Dim iExit As Integer = 0
                ' The exit code is 1 if an error was suppressed or Label2 starts with "ERR", and 0
                ' otherwise.
                If Err.Number <> 0 OrElse Left(Form1.Label2.Text, 3) = "ERR" Then iExit = 1
                Application.DoEvents()
                ' DoEvents first processes pending window messages, then a visible window stays up
                ' three seconds before returning.
                If lRun Then Thread.Sleep(3000)
                Return iExit

            End If
        End If

        ' Without /auto, any parsed settings are preloaded into the modal form, and Main returns 0
        ' when it closes.
        Form1.ShowDialog()
        Application.DoEvents()
    End Function


End Module
