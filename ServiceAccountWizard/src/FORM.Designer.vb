<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FORM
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FORM))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.USERNAME = New System.Windows.Forms.TextBox()
        Me.GETDNBUTTON = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DN = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OU = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LabelServiceAccount = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CheckBox_PrimaryTelexNumber = New System.Windows.Forms.CheckBox()
        Me.CheckBox_TelexNumber = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.CheckBox_mail = New System.Windows.Forms.CheckBox()
        Me.CheckBox_mobile = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.CheckBox_ResetPassword = New System.Windows.Forms.CheckBox()
        Me.CheckBox_ChangePassword = New System.Windows.Forms.CheckBox()
        Me.APPLY = New System.Windows.Forms.Button()
        Me.OUTPUT = New System.Windows.Forms.TextBox()
        Me.CheckBox_pwdLastSet = New System.Windows.Forms.CheckBox()
        Me.CheckBox_userAccountControl = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.LabelComplete = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 119)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(132, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Service account name:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'USERNAME
        '
        Me.USERNAME.Location = New System.Drawing.Point(150, 119)
        Me.USERNAME.Name = "USERNAME"
        Me.USERNAME.Size = New System.Drawing.Size(100, 20)
        Me.USERNAME.TabIndex = 1
        '
        'GETDNBUTTON
        '
        Me.GETDNBUTTON.Location = New System.Drawing.Point(260, 117)
        Me.GETDNBUTTON.Name = "GETDNBUTTON"
        Me.GETDNBUTTON.Size = New System.Drawing.Size(75, 23)
        Me.GETDNBUTTON.TabIndex = 2
        Me.GETDNBUTTON.Text = "Get DN"
        Me.GETDNBUTTON.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 149)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(132, 20)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Service account DN:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'DN
        '
        Me.DN.Location = New System.Drawing.Point(150, 149)
        Me.DN.Name = "DN"
        Me.DN.Size = New System.Drawing.Size(470, 20)
        Me.DN.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 89)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(588, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "First create the user manually in AD Users and Computers.  Enter the username bel" & _
    "ow, and click ""Get DN"" to get its full DN."
        '
        'OU
        '
        Me.OU.Location = New System.Drawing.Point(150, 275)
        Me.OU.Name = "OU"
        Me.OU.Size = New System.Drawing.Size(470, 20)
        Me.OU.TabIndex = 8
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(10, 210)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(639, 33)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Leave blank to apply permissions at the root of the AD ( Highly Recommended )."
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(10, 275)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(132, 20)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "OU:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LabelServiceAccount
        '
        Me.LabelServiceAccount.AutoSize = True
        Me.LabelServiceAccount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelServiceAccount.Location = New System.Drawing.Point(10, 68)
        Me.LabelServiceAccount.Name = "LabelServiceAccount"
        Me.LabelServiceAccount.Size = New System.Drawing.Size(124, 16)
        Me.LabelServiceAccount.TabIndex = 12
        Me.LabelServiceAccount.Text = "Service Account:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(10, 190)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(143, 16)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Organizational Unit:"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(10, 235)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(627, 33)
        Me.Label11.TabIndex = 15
        Me.Label11.Text = "Only apply the permissions at specific OU if only non-priviliged users will be en" & _
    "rolled with LorviLin  (ie No Domain Admins, Enterpise Admins, etc)"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(12, 311)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(97, 16)
        Me.Label10.TabIndex = 16
        Me.Label10.Text = "Permissions:"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(10, 335)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(341, 22)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Select the required write permissions:"
        '
        'CheckBox_PrimaryTelexNumber
        '
        Me.CheckBox_PrimaryTelexNumber.AutoSize = True
        Me.CheckBox_PrimaryTelexNumber.Checked = True
        Me.CheckBox_PrimaryTelexNumber.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_PrimaryTelexNumber.Location = New System.Drawing.Point(15, 390)
        Me.CheckBox_PrimaryTelexNumber.Name = "CheckBox_PrimaryTelexNumber"
        Me.CheckBox_PrimaryTelexNumber.Size = New System.Drawing.Size(123, 17)
        Me.CheckBox_PrimaryTelexNumber.TabIndex = 18
        Me.CheckBox_PrimaryTelexNumber.Text = "PrimaryTelexNumber"
        Me.CheckBox_PrimaryTelexNumber.UseVisualStyleBackColor = True
        '
        'CheckBox_TelexNumber
        '
        Me.CheckBox_TelexNumber.AutoSize = True
        Me.CheckBox_TelexNumber.Checked = True
        Me.CheckBox_TelexNumber.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_TelexNumber.Location = New System.Drawing.Point(15, 415)
        Me.CheckBox_TelexNumber.Name = "CheckBox_TelexNumber"
        Me.CheckBox_TelexNumber.Size = New System.Drawing.Size(85, 17)
        Me.CheckBox_TelexNumber.TabIndex = 19
        Me.CheckBox_TelexNumber.Text = "telexNumber"
        Me.CheckBox_TelexNumber.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 365)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(122, 22)
        Me.Label4.TabIndex = 20
        Me.Label4.Text = "Always required:"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(162, 365)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(89, 22)
        Me.Label8.TabIndex = 21
        Me.Label8.Text = "Optional:"
        '
        'CheckBox_mail
        '
        Me.CheckBox_mail.AutoSize = True
        Me.CheckBox_mail.Location = New System.Drawing.Point(165, 415)
        Me.CheckBox_mail.Name = "CheckBox_mail"
        Me.CheckBox_mail.Size = New System.Drawing.Size(44, 17)
        Me.CheckBox_mail.TabIndex = 23
        Me.CheckBox_mail.Text = "mail"
        Me.CheckBox_mail.UseVisualStyleBackColor = True
        '
        'CheckBox_mobile
        '
        Me.CheckBox_mobile.AutoSize = True
        Me.CheckBox_mobile.Location = New System.Drawing.Point(165, 390)
        Me.CheckBox_mobile.Name = "CheckBox_mobile"
        Me.CheckBox_mobile.Size = New System.Drawing.Size(56, 17)
        Me.CheckBox_mobile.TabIndex = 22
        Me.CheckBox_mobile.Text = "mobile"
        Me.CheckBox_mobile.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(312, 365)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(150, 22)
        Me.Label12.TabIndex = 24
        Me.Label12.Text = "Required for SecurPassword:"
        '
        'CheckBox_ResetPassword
        '
        Me.CheckBox_ResetPassword.AutoSize = True
        Me.CheckBox_ResetPassword.Location = New System.Drawing.Point(315, 390)
        Me.CheckBox_ResetPassword.Name = "CheckBox_ResetPassword"
        Me.CheckBox_ResetPassword.Size = New System.Drawing.Size(103, 17)
        Me.CheckBox_ResetPassword.TabIndex = 25
        Me.CheckBox_ResetPassword.Text = "Reset Password"
        Me.CheckBox_ResetPassword.UseVisualStyleBackColor = True
        '
        'CheckBox_ChangePassword
        '
        Me.CheckBox_ChangePassword.AutoSize = True
        Me.CheckBox_ChangePassword.Location = New System.Drawing.Point(315, 415)
        Me.CheckBox_ChangePassword.Name = "CheckBox_ChangePassword"
        Me.CheckBox_ChangePassword.Size = New System.Drawing.Size(112, 17)
        Me.CheckBox_ChangePassword.TabIndex = 26
        Me.CheckBox_ChangePassword.Text = "Change Password"
        Me.CheckBox_ChangePassword.UseVisualStyleBackColor = True
        '
        'APPLY
        '
        Me.APPLY.Location = New System.Drawing.Point(511, 457)
        Me.APPLY.Name = "APPLY"
        Me.APPLY.Size = New System.Drawing.Size(75, 23)
        Me.APPLY.TabIndex = 27
        Me.APPLY.Text = "Apply"
        Me.APPLY.UseVisualStyleBackColor = True
        '
        'OUTPUT
        '
        Me.OUTPUT.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OUTPUT.Location = New System.Drawing.Point(13, 490)
        Me.OUTPUT.Multiline = True
        Me.OUTPUT.Name = "OUTPUT"
        Me.OUTPUT.Size = New System.Drawing.Size(607, 171)
        Me.OUTPUT.TabIndex = 28
        '
        'CheckBox_pwdLastSet
        '
        Me.CheckBox_pwdLastSet.AutoSize = True
        Me.CheckBox_pwdLastSet.Location = New System.Drawing.Point(315, 438)
        Me.CheckBox_pwdLastSet.Name = "CheckBox_pwdLastSet"
        Me.CheckBox_pwdLastSet.Size = New System.Drawing.Size(82, 17)
        Me.CheckBox_pwdLastSet.TabIndex = 29
        Me.CheckBox_pwdLastSet.Text = "pwdLastSet"
        Me.CheckBox_pwdLastSet.UseVisualStyleBackColor = True
        '
        'CheckBox_userAccountControl
        '
        Me.CheckBox_userAccountControl.AutoSize = True
        Me.CheckBox_userAccountControl.Location = New System.Drawing.Point(315, 461)
        Me.CheckBox_userAccountControl.Name = "CheckBox_userAccountControl"
        Me.CheckBox_userAccountControl.Size = New System.Drawing.Size(119, 17)
        Me.CheckBox_userAccountControl.TabIndex = 30
        Me.CheckBox_userAccountControl.Text = "userAccountControl"
        Me.CheckBox_userAccountControl.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(10, 9)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(587, 48)
        Me.Label13.TabIndex = 31
        Me.Label13.Text = "This wizard MUST only be run on a Domain Controller (DC)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "If thi" & _
    "s host is not a DC copy CONFIG\ServiceAccountWizard.exe to your DC and run it" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " "
        '
        'LabelComplete
        '
        Me.LabelComplete.AutoSize = True
        Me.LabelComplete.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelComplete.ForeColor = System.Drawing.Color.Green
        Me.LabelComplete.Location = New System.Drawing.Point(592, 460)
        Me.LabelComplete.Name = "LabelComplete"
        Me.LabelComplete.Size = New System.Drawing.Size(28, 16)
        Me.LabelComplete.TabIndex = 32
        Me.LabelComplete.Text = "OK"
        Me.LabelComplete.Visible = False
        '
        'FORM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(632, 673)
        Me.Controls.Add(Me.LabelComplete)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.CheckBox_userAccountControl)
        Me.Controls.Add(Me.CheckBox_pwdLastSet)
        Me.Controls.Add(Me.OUTPUT)
        Me.Controls.Add(Me.APPLY)
        Me.Controls.Add(Me.CheckBox_ChangePassword)
        Me.Controls.Add(Me.CheckBox_ResetPassword)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.CheckBox_mail)
        Me.Controls.Add(Me.CheckBox_mobile)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.CheckBox_TelexNumber)
        Me.Controls.Add(Me.CheckBox_PrimaryTelexNumber)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.LabelServiceAccount)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.OU)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.DN)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.GETDNBUTTON)
        Me.Controls.Add(Me.USERNAME)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FORM"
        Me.Text = "LorviLin Service Permissions Account Wizard"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents USERNAME As System.Windows.Forms.TextBox
    Friend WithEvents GETDNBUTTON As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents DN As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents OU As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents LabelServiceAccount As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents CheckBox_PrimaryTelexNumber As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox_TelexNumber As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents CheckBox_mail As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox_mobile As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents CheckBox_ResetPassword As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox_ChangePassword As System.Windows.Forms.CheckBox
    Friend WithEvents APPLY As System.Windows.Forms.Button
    Friend WithEvents OUTPUT As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox_pwdLastSet As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox_userAccountControl As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents LabelComplete As System.Windows.Forms.Label

End Class
