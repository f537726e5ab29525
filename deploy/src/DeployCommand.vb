' Reads command-line switches into settings on a Form1 instance, then either shows that form for
' interactive use or drives it unattended by clicking its buttons in a fixed order. With /auto,
' Main first clicks Button1 or Button16, waits, and then clicks either Button2 alone or a pair of
' buttons picked by the /deploy value. With /unmanage it clicks Button16 and then Button9. The
' waits between clicks are fixed sleeps with message pumping, so each step relies on the previous
' click having finished within that time. Main returns 1 on a runtime error or a missing import
' file, and otherwise 0.
Option Strict Off

Imports adminAPI
Imports System.DirectoryServices
Imports System.Web
Imports System.IO
Imports System.web.HttpUtility


Module DeployCommand
    ''' <summary>
    ''' Text for the help dialog. The example lines show that a filter value may itself contain "="
    ''' signs.
    ''' </summary>
    Const usageText As String = _
"Command line options:" & vbCrLf & vbCrLf & _
"/auto                                            Must be set to use command line options" & vbCrLf & _
"/default=one, realtime, softtoken, day or ice    Optional, defaults to onetime" & vbCrLf & _
"/day=(number of days)                            Required if /default=day" & vbCrLf & _
"/domain=(Domain Name)                            Optional, defaults to primary domain" & vbCrLf & _
"/base=(DN)                                       Optional, location in tree to search, default top" & vbCrLf & _
"/filter=(filter text)                            Optional, the search filter, default is no filter" & vbCrLf & _
"/deploy=sms, email                               Optional, step 3&4 deploy method, default is sms" & vbCrLf & _
"/sendto=sms, email                               Optional, step 1 delivery method, default is sms" & vbCrLf & _
"/unmanage                                        Optional, if set will unmanage all selected users" & vbCrLf & _
"/hidegui                                         Optional, if set will hide the graphical interface" & vbCrLf & _
"/listtofile=(file name)                          Optional, if set will list selected users to this file" & vbCrLf & _
"/findmanaged                                     Optional, finds managed users" & vbCrLf & _
"/import=(file location)                          Optional, import users from CSV" & vbCrLf & _
"/debug                                           Optional, if set will enable debug" & vbCrLf & vbCrLf & _
"Example: " & vbCrLf & _
"deploy /auto /filter=cn=a*" & vbCrLf & _
"deploy /auto /filter=memberOf=cn=vpn,cn=dev,cn=com /deploy=email" & vbCrLf

    ''' <summary>
    ''' Shows the help text in a fixed-size modal dialog. When bError is True the text is prefixed
    ''' with "Error in Command Line".
    ''' </summary>
    Public Sub usage(ByVal bError As Boolean)

        Dim fOrm As New Windows.Forms.Form
        Dim l As New Windows.Forms.Label
        fOrm.Width = 720
        fOrm.Height = 400
        fOrm.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        fOrm.MinimizeBox = False
        fOrm.MaximizeBox = False
        fOrm.Text = "Deployment Wizard"
        l.Top = 0
        l.Left = 0
        l.AutoSize = True
        l.TextAlign = ContentAlignment.TopLeft

        If bError Then
            l.Text = "Error in Command Line" & vbCrLf & usageText
        Else
            l.Text = usageText
        End If

        ' A fixed-width font keeps the option descriptions lined up in columns.
        l.Font = New Font("Courier New", 8)

        fOrm.Controls.Add(l)
        ' Blocks until the user closes the dialog, so callers that exit right after it only do so
        ' once the help has been dismissed.
        fOrm.ShowDialog()

    End Sub


    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment. The Integer result is the process exit
    ''' code, and Exit Function leaves it at 0.
    ''' </summary>
    <STAThread()> _
    Public Function Main(ByVal args() As String) As Integer
        ' Any runtime error ends the run before the later automated steps, and Main then
        ' returns 1.
        On Error GoTo Failed
        Dim bAuto As Boolean
        Dim bShowGUI As Boolean
        Dim bUnmanage As Boolean
        Dim bsms As Boolean
        Dim bFindManaged As Boolean
        ' Unless switches say otherwise, the GUI is shown and /deploy is treated as sms.
        bShowGUI = True
        bsms = True
        bFindManaged = False

        ' Create an instance of the main form.
        Dim f As Form1 = New Form1
        ' With no arguments, control skips to ShowForm and the form opens interactively.
        If args.Length > 0 Then
            Dim arg As String
            For Each arg In args
                ' Matching is exact and case-sensitive. "/AUTO" contains no "=", so it ends up in
                ' usage(True) and Main exits.
                If arg = "/auto" Then
                    bAuto = True
                ElseIf arg = "/debug" Then
                    f.bDebug = True
                ElseIf arg = "/hidegui" Then
                    bShowGUI = False
                ElseIf arg = "/unmanage" Then
                    bUnmanage = True
                ElseIf arg = "/findmanaged" Then
                    bFindManaged = True
                ElseIf arg = "/?" Then
                    usage(False)
                    Exit Function
                ElseIf InStr(arg, "=") > 0 Then
                    ' The key is the text before the first "=", and the value is everything after
                    ' it. For example, "/filter=memberOf=cn=vpn" gives the key "/filter" and the
                    ' value "memberOf=cn=vpn".
                    Select Case Left$(arg, InStr(arg, "=") - 1)
                        Case "/default"
                            Select Case Mid$(arg, InStr(arg, "=") + 1)
                                ' "one" leaves the form's radio buttons in their initial state.
                                Case "one"
                                    ' one is set by default
                                Case "day"
                                    f.RadioButton2.Checked = True
                                Case "softtoken"
                                    f.RadioButton3.Checked = True
                                Case "ice"
                                    f.CheckBox1.Checked = True
                                Case "realtime"
                                    f.RealTime.Checked = True
                                    f.RealTime.Visible = True
                                ' A bad value only shows a message box. Parsing goes on, and the
                                ' run can still proceed.
                                Case Else
                                    MsgBox("Incorrect use of the command line option /default")
                            End Select
                        Case "/day"
                            ' Copied as text with no numeric check.
                            f.Days.Text = Mid$(arg, InStr(arg, "=") + 1)
                        Case "/domain"
                            f.sDomain = Mid$(arg, InStr(arg, "=") + 1)
                        Case "/base"
                            f.TextBox1.Text = Mid$(arg, InStr(arg, "=") + 1)
                        Case "/filter"
                            f.TextBox3.Text = Mid$(arg, InStr(arg, "=") + 1)
                        Case "/deploy"
                            Select Case Mid$(arg, InStr(arg, "=") + 1)
                                Case "sms"
                                    bsms = True
                                Case "email"
                                    bsms = False
                                Case Else
                                    MsgBox("Incorrect use of the command line option /deploy should be /deploy=sms or /deploy=email")
                            End Select
                        Case "/sendto"
                            Select Case Mid$(arg, InStr(arg, "=") + 1)
                                Case "sms"
                                    f.SendMobile.Checked = True
                                Case "email"
                                    f.SendEmail.Checked = True
                                Case Else
                                    MsgBox("Incorrect use of the command line option /sentto should be /sendto=sms or /sendto=email")
                            End Select
                        Case "/listtofile"
                            f.sListToFile = Mid$(arg, InStr(arg, "=") + 1)
                        Case "/import"
                            Dim sFile As String
                            sFile = Mid$(arg, InStr(arg, "=") + 1)
                            ' A missing import file shows a message and ends the run, so no
                            ' search is started.
                            If File.Exists(sFile) Then
                                f.sImportFile = f.getfile(sFile)
                                Split(f.sImportFile, vbCrLf)
                                ' With bImport set, the automated phase skips the first button
                                ' click, because the data comes from the file.
                                f.bImport = True
                                f.bButton1 = True
                            Else
                                MsgBox("Import file " & sFile & " not found")
                                Return 1
                            End If
                        ' An unknown key shows the error usage and exits with 0, and the form is
                        ' never shown.
                        Case Else
                            usage(True)
                            Exit Function
                    End Select
                Else
                    usage(True)
                    Exit Function
                End If
            Next
            ' Without /auto and /debug, the error usage is shown and Main then falls through to
            ' the exit below, so the form never opens. /debug without /auto takes the Else branch
            ' and opens the form interactively.
            If bAuto = False And f.bDebug = False Then
                usage(True)
            ElseIf bAuto = True Then
                f.bAuto = True
                ' /hidegui only minimizes the window. It is still created and shown.
                If bShowGUI = False Then
                    f.WindowState = FormWindowState.Minimized
                End If
                ' Show is non-modal, so Main keeps control and can click buttons on the form.
                f.Show()

                If Not bUnmanage Then
                    If Not f.bImport Then
                        If bFindManaged = False Then
                            f.Button1.PerformClick()
                        Else
                            f.Button16.PerformClick()
                        End If
                    End If

                    ' Waits five seconds in total and pumps pending messages three times, so the
                    ' first click's work can be processed before the next step.
                    Threading.Thread.Sleep(1000)
                    Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(1000)
                    Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(1000)
                    Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(2000)

                    ' An empty sListToFile runs the two deploy clicks. Otherwise only Button2 is
                    ' clicked.
                    If f.sListToFile = "" Then
                        If bsms = True Then
                            ' /deploy=sms picks Button3 and then Button5. /deploy=email picks
                            ' Button11 and then Button6.
                            f.Button3.PerformClick()
                        Else
                            f.Button11.PerformClick()
                        End If
                        ' The same five-second wait and message pumping as above, this time
                        ' between the two deploy clicks.
                        Threading.Thread.Sleep(1000)
                        Windows.Forms.Application.DoEvents()
                        Threading.Thread.Sleep(1000)
                        Windows.Forms.Application.DoEvents()
                        Threading.Thread.Sleep(1000)
                        Windows.Forms.Application.DoEvents()
                        Threading.Thread.Sleep(2000)

                        If bsms = True Then
                            f.Button5.PerformClick()
                        Else
                            f.Button6.PerformClick()
                        End If
                        ' Pumps messages once more, because Main returns straight after this click
                        ' and the form is not shown modally.
                        Windows.Forms.Application.DoEvents()
                    Else
                        f.Button2.PerformClick()
                        Windows.Forms.Application.DoEvents()
                    End If
                Else
                    ' The /unmanage path ignores /import, /findmanaged, /listtofile and /deploy.
                    ' It clicks Button16, waits five seconds, pumps messages and then clicks
                    ' Button9.
                    f.Button16.PerformClick()
                    Threading.Thread.Sleep(5000)
                    Windows.Forms.Application.DoEvents()
                    f.Button9.PerformClick()
                End If
            Else
                GoTo ShowForm
            End If
            ' When the GUI is visible, the form stays on screen for five more seconds before Main
            ' returns.
            If bShowGUI = True Then
                Threading.Thread.Sleep(5000)
            End If
            Exit Function
        End If

ShowForm:
        ' Runs the form modally until the user closes it.
        f.ShowDialog()
        Windows.Forms.Application.DoEvents()
        Exit Function

' Reached through On Error from any runtime error in Main, so the exit code is 1.
Failed:
        Return 1


    End Function


End Module
