<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Dialog_usage
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(560, 400)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Command line options:" & vbCrLf &
            "/auto            run the report and exit (needs /report= and /file= or /email=)" & vbCrLf &
            "/report=N        the report to run, N from the list below" & vbCrLf &
            "/file=path       write the report (CSV) to this file" & vbCrLf &
            "/email=address   mail the report to this address" & vbCrLf &
            "/domain=name     the domain name or number (default: all domains)" & vbCrLf &
            "/ldapbase=base   the LDAP search base, e.g. OU=Test Users,DC=domain,DC=local" & vbCrLf &
            "/days=N          the days of reports 15 and 16" & vbCrLf &
            "/hidegui         minimise the window (with /auto)" & vbCrLf &
            "/debug           write a debug log" & vbCrLf & vbCrLf &
            "Reports:" & vbCrLf &
            "1 All Managed Users, 2 Disabled Users, 3 Enabled Users, 4 ICE Users," & vbCrLf &
            "5 Real Time Passcode Users, 6 Preload Passcode Users, 7 Soft Token Users," & vbCrLf &
            "8 Day Code Users, 9 Temporary Passcode Users, 10 Static Password Users," & vbCrLf &
            "11 Full Administrators, 12 Helpdesk Administrators, 13 Config Administrators," & vbCrLf &
            "14 Log Administrators, 15 Users Not Authenticated In Last Days," & vbCrLf &
            "16 Users Authenticated In Last Days, 17 Users Sending Via Email," & vbCrLf &
            "18 Users Sending Via Public Mobile, 19 Users Sending Via Private Mobile," & vbCrLf &
            "20 Users Waiting To Enrol, 21 Users Without Secret Questions, 22 Custom LDAP Filter," & vbCrLf &
            "23 SecurAccess / SecurPassword Users, 24 Voice Call Users, 25 Authentication Type"
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(497, 415)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 1
        Me.OK_Button.Text = "OK"
        '
        'Dialog_usage
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 450)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Dialog_usage"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Usage"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button

End Class
