Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Days As System.Windows.Forms.TextBox
    Friend WithEvents RealTime As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents SendEmail As System.Windows.Forms.RadioButton
    Friend WithEvents SendMobile As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents ThreeCodes As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents MobileStepGroup As System.Windows.Forms.GroupBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents SmsDeployGroup As System.Windows.Forms.GroupBox
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents SmsStepIcon As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents SmsDeployIcon As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents SmsTitleLabel As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents Button17 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Button19 As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button20 As System.Windows.Forms.Button
    Friend WithEvents PictureBox7 As System.Windows.Forms.PictureBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Button18 = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.Button17 = New System.Windows.Forms.Button
        Me.MobileStepGroup = New System.Windows.Forms.GroupBox
        Me.Button13 = New System.Windows.Forms.Button
        Me.Button4 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.Button11 = New System.Windows.Forms.Button
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.ThreeCodes = New System.Windows.Forms.CheckBox
        Me.RadioButton4 = New System.Windows.Forms.RadioButton
        Me.RadioButton3 = New System.Windows.Forms.RadioButton
        Me.GroupBox8 = New System.Windows.Forms.GroupBox
        Me.SendEmail = New System.Windows.Forms.RadioButton
        Me.SendMobile = New System.Windows.Forms.RadioButton
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Days = New System.Windows.Forms.TextBox
        Me.RealTime = New System.Windows.Forms.CheckBox
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.SmsDeployGroup = New System.Windows.Forms.GroupBox
        Me.Button5 = New System.Windows.Forms.Button
        Me.Button6 = New System.Windows.Forms.Button
        Me.Button10 = New System.Windows.Forms.Button
        Me.Button7 = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Button8 = New System.Windows.Forms.Button
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.Button19 = New System.Windows.Forms.Button
        Me.Button16 = New System.Windows.Forms.Button
        Me.Button9 = New System.Windows.Forms.Button
        Me.Button12 = New System.Windows.Forms.Button
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.Button15 = New System.Windows.Forms.Button
        Me.Button14 = New System.Windows.Forms.Button
        Me.GroupBox7 = New System.Windows.Forms.GroupBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.SmsStepIcon = New System.Windows.Forms.PictureBox
        Me.PictureBox3 = New System.Windows.Forms.PictureBox
        Me.SmsDeployIcon = New System.Windows.Forms.PictureBox
        Me.PictureBox5 = New System.Windows.Forms.PictureBox
        Me.PictureBox6 = New System.Windows.Forms.PictureBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.SmsTitleLabel = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.Button20 = New System.Windows.Forms.Button
        Me.PictureBox7 = New System.Windows.Forms.PictureBox
        Me.GroupBox1.SuspendLayout()
        Me.MobileStepGroup.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.SmsDeployGroup.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SmsStepIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SmsDeployIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(8, 56)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(296, 20)
        Me.TextBox1.TabIndex = 25
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(144, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "LDAP Search Base DN"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.Button18)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.TextBox3)
        Me.GroupBox1.Controls.Add(Me.Button2)
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.TextBox1)
        Me.GroupBox1.Controls.Add(Me.ComboBox1)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 269)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(320, 208)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Step 2"
        '
        'Label14
        '
        Me.Label14.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label14.Location = New System.Drawing.Point(128, 160)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(184, 16)
        Me.Label14.TabIndex = 51
        Me.Label14.Text = "OR     userid,mobile_number"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label13
        '
        Me.Label13.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label13.Location = New System.Drawing.Point(144, 144)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(168, 16)
        Me.Label13.TabIndex = 19
        Me.Label13.Text = "Format: userid"
        '
        'Button18
        '
        Me.Button18.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button18.Location = New System.Drawing.Point(160, 120)
        Me.Button18.Name = "Button18"
        Me.Button18.Size = New System.Drawing.Size(152, 23)
        Me.Button18.TabIndex = 45
        Me.Button18.Text = "Import users from list"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(48, 16)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Domain"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(144, 16)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "LDAP User Search Filter"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(8, 96)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(296, 20)
        Me.TextBox3.TabIndex = 30
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(8, 176)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(304, 23)
        Me.Button2.TabIndex = 50
        Me.Button2.Text = "List selected users to file (optional)"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(8, 120)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(136, 23)
        Me.Button1.TabIndex = 35
        Me.Button1.Text = "Find unmanaged users"
        '
        'ComboBox1
        '
        Me.ComboBox1.Location = New System.Drawing.Point(64, 16)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(240, 21)
        Me.ComboBox1.TabIndex = 20
        Me.ComboBox1.Text = "ComboBox1"
        '
        'Button17
        '
        Me.Button17.Location = New System.Drawing.Point(8, 48)
        Me.Button17.Name = "Button17"
        Me.Button17.Size = New System.Drawing.Size(224, 23)
        Me.Button17.TabIndex = 40
        Me.Button17.Text = "Resend email to uncompleted enrolments"
        '
        'MobileStepGroup
        '
        Me.MobileStepGroup.Controls.Add(Me.Button13)
        Me.MobileStepGroup.Controls.Add(Me.Button4)
        Me.MobileStepGroup.Controls.Add(Me.Button3)
        Me.MobileStepGroup.Location = New System.Drawing.Point(8, 504)
        Me.MobileStepGroup.Name = "MobileStepGroup"
        Me.MobileStepGroup.Size = New System.Drawing.Size(152, 112)
        Me.MobileStepGroup.TabIndex = 3
        Me.MobileStepGroup.TabStop = False
        Me.MobileStepGroup.Text = "Step 3"
        '
        'Button13
        '
        Me.Button13.Location = New System.Drawing.Point(8, 80)
        Me.Button13.Name = "Button13"
        Me.Button13.Size = New System.Drawing.Size(136, 24)
        Me.Button13.TabIndex = 65
        Me.Button13.Text = "List selected to file"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(8, 48)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(136, 23)
        Me.Button4.TabIndex = 60
        Me.Button4.Text = "List missing to file"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(8, 16)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(136, 23)
        Me.Button3.TabIndex = 55
        Me.Button3.Text = "Find mobiles"
        '
        'Button11
        '
        Me.Button11.Location = New System.Drawing.Point(8, 16)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(136, 23)
        Me.Button11.TabIndex = 75
        Me.Button11.Text = "Find emails"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.ThreeCodes)
        Me.GroupBox3.Controls.Add(Me.RadioButton4)
        Me.GroupBox3.Controls.Add(Me.RadioButton3)
        Me.GroupBox3.Controls.Add(Me.GroupBox8)
        Me.GroupBox3.Controls.Add(Me.Label16)
        Me.GroupBox3.Controls.Add(Me.Label15)
        Me.GroupBox3.Controls.Add(Me.Days)
        Me.GroupBox3.Controls.Add(Me.RealTime)
        Me.GroupBox3.Controls.Add(Me.RadioButton2)
        Me.GroupBox3.Controls.Add(Me.RadioButton1)
        Me.GroupBox3.Controls.Add(Me.CheckBox1)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 92)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(320, 153)
        Me.GroupBox3.TabIndex = 4
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Step 1 Defaults"
        '
        'ThreeCodes
        '
        Me.ThreeCodes.AutoSize = True
        Me.ThreeCodes.Location = New System.Drawing.Point(122, 68)
        Me.ThreeCodes.Name = "ThreeCodes"
        Me.ThreeCodes.Size = New System.Drawing.Size(87, 17)
        Me.ThreeCodes.TabIndex = 23
        Me.ThreeCodes.Text = "Three Codes"
        Me.ThreeCodes.UseVisualStyleBackColor = True
        Me.ThreeCodes.Visible = False
        '
        'RadioButton4
        '
        Me.RadioButton4.Location = New System.Drawing.Point(16, 127)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(104, 24)
        Me.RadioButton4.TabIndex = 22
        Me.RadioButton4.Text = "Voice Call"
        '
        'RadioButton3
        '
        Me.RadioButton3.Location = New System.Drawing.Point(16, 107)
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.Size = New System.Drawing.Size(104, 24)
        Me.RadioButton3.TabIndex = 21
        Me.RadioButton3.Text = "Soft Token"
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.SendEmail)
        Me.GroupBox8.Controls.Add(Me.SendMobile)
        Me.GroupBox8.Location = New System.Drawing.Point(9, 32)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(295, 31)
        Me.GroupBox8.TabIndex = 20
        Me.GroupBox8.TabStop = False
        '
        'SendEmail
        '
        Me.SendEmail.AutoSize = True
        Me.SendEmail.Location = New System.Drawing.Point(122, 9)
        Me.SendEmail.Name = "SendEmail"
        Me.SendEmail.Size = New System.Drawing.Size(98, 17)
        Me.SendEmail.TabIndex = 25
        Me.SendEmail.Text = "Send To E-Mail"
        Me.SendEmail.UseVisualStyleBackColor = True
        '
        'SendMobile
        '
        Me.SendMobile.AutoSize = True
        Me.SendMobile.Checked = True
        Me.SendMobile.Location = New System.Drawing.Point(7, 9)
        Me.SendMobile.Name = "SendMobile"
        Me.SendMobile.Size = New System.Drawing.Size(100, 17)
        Me.SendMobile.TabIndex = 24
        Me.SendMobile.TabStop = True
        Me.SendMobile.Text = "Send To Mobile"
        Me.SendMobile.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(102, 91)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(62, 13)
        Me.Label16.TabIndex = 19
        Me.Label16.Text = "Code Every"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(196, 91)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(31, 13)
        Me.Label15.TabIndex = 18
        Me.Label15.Text = "Days"
        '
        'Days
        '
        Me.Days.Location = New System.Drawing.Point(164, 89)
        Me.Days.Name = "Days"
        Me.Days.Size = New System.Drawing.Size(28, 20)
        Me.Days.TabIndex = 17
        '
        'RealTime
        '
        Me.RealTime.AutoSize = True
        Me.RealTime.Location = New System.Drawing.Point(220, 69)
        Me.RealTime.Name = "RealTime"
        Me.RealTime.Size = New System.Drawing.Size(96, 17)
        Me.RealTime.TabIndex = 16
        Me.RealTime.Text = "Use Real Time"
        Me.RealTime.UseVisualStyleBackColor = True
        Me.RealTime.Visible = False
        '
        'RadioButton2
        '
        Me.RadioButton2.Location = New System.Drawing.Point(16, 85)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(104, 24)
        Me.RadioButton2.TabIndex = 15
        Me.RadioButton2.Text = "Day Code"
        '
        'RadioButton1
        '
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(16, 64)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(104, 24)
        Me.RadioButton1.TabIndex = 10
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "One Time Code"
        '
        'CheckBox1
        '
        Me.CheckBox1.Location = New System.Drawing.Point(16, 15)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(168, 21)
        Me.CheckBox1.TabIndex = 5
        Me.CheckBox1.Text = "ICE (In Case of Emergency)"
        '
        'SmsDeployGroup
        '
        Me.SmsDeployGroup.Controls.Add(Me.Button5)
        Me.SmsDeployGroup.Location = New System.Drawing.Point(8, 656)
        Me.SmsDeployGroup.Name = "SmsDeployGroup"
        Me.SmsDeployGroup.Size = New System.Drawing.Size(152, 48)
        Me.SmsDeployGroup.TabIndex = 5
        Me.SmsDeployGroup.TabStop = False
        Me.SmsDeployGroup.Text = "Step 4"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(8, 16)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(136, 23)
        Me.Button5.TabIndex = 70
        Me.Button5.Text = "Deploy via SMS"
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(8, 16)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(136, 23)
        Me.Button6.TabIndex = 90
        Me.Button6.Text = "Deploy via email"
        '
        'Button10
        '
        Me.Button10.Location = New System.Drawing.Point(416, 104)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(80, 23)
        Me.Button10.TabIndex = 100
        Me.Button10.Text = "Stop"
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(512, 104)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(75, 23)
        Me.Button7.TabIndex = 105
        Me.Button7.Text = "Clear"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(344, 112)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Progress"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(344, 456)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 16)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Failures"
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(512, 449)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(75, 23)
        Me.Button8.TabIndex = 110
        Me.Button8.Text = "Clear"
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(336, 480)
        Me.TextBox4.Multiline = True
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox4.Size = New System.Drawing.Size(464, 136)
        Me.TextBox4.TabIndex = 205
        Me.TextBox4.TabStop = False
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Button19)
        Me.GroupBox5.Controls.Add(Me.Button16)
        Me.GroupBox5.Controls.Add(Me.Button9)
        Me.GroupBox5.Controls.Add(Me.Button17)
        Me.GroupBox5.Location = New System.Drawing.Point(336, 624)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(464, 80)
        Me.GroupBox5.TabIndex = 11
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Other Tools"
        '
        'Button19
        '
        Me.Button19.Location = New System.Drawing.Point(8, 16)
        Me.Button19.Name = "Button19"
        Me.Button19.Size = New System.Drawing.Size(224, 23)
        Me.Button19.TabIndex = 131
        Me.Button19.Text = "Count uncompleted user enrolments"
        '
        'Button16
        '
        Me.Button16.Location = New System.Drawing.Point(240, 15)
        Me.Button16.Name = "Button16"
        Me.Button16.Size = New System.Drawing.Size(216, 24)
        Me.Button16.TabIndex = 120
        Me.Button16.Text = "Find managed users"
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(240, 47)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(216, 24)
        Me.Button9.TabIndex = 130
        Me.Button9.Text = "Unmanage selected users"
        '
        'Button12
        '
        Me.Button12.Location = New System.Drawing.Point(600, 449)
        Me.Button12.Name = "Button12"
        Me.Button12.Size = New System.Drawing.Size(128, 23)
        Me.Button12.TabIndex = 115
        Me.Button12.Text = "Copy Failures To File"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(336, 136)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox2.Size = New System.Drawing.Size(464, 304)
        Me.TextBox2.TabIndex = 200
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.Button15)
        Me.GroupBox6.Controls.Add(Me.Button14)
        Me.GroupBox6.Controls.Add(Me.Button11)
        Me.GroupBox6.Location = New System.Drawing.Point(176, 504)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(152, 112)
        Me.GroupBox6.TabIndex = 17
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Step 3"
        '
        'Button15
        '
        Me.Button15.Location = New System.Drawing.Point(8, 80)
        Me.Button15.Name = "Button15"
        Me.Button15.Size = New System.Drawing.Size(136, 24)
        Me.Button15.TabIndex = 85
        Me.Button15.Text = "List selected to file"
        '
        'Button14
        '
        Me.Button14.Location = New System.Drawing.Point(8, 48)
        Me.Button14.Name = "Button14"
        Me.Button14.Size = New System.Drawing.Size(136, 23)
        Me.Button14.TabIndex = 80
        Me.Button14.Text = "List missing to file"
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.Button6)
        Me.GroupBox7.Location = New System.Drawing.Point(176, 656)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(152, 48)
        Me.GroupBox7.TabIndex = 18
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Step 4"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(152, 248)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox1.TabIndex = 19
        Me.PictureBox1.TabStop = False
        '
        'SmsStepIcon
        '
        Me.SmsStepIcon.Image = CType(resources.GetObject("sms2.Image"), System.Drawing.Image)
        Me.SmsStepIcon.Location = New System.Drawing.Point(72, 483)
        Me.SmsStepIcon.Name = "SmsStepIcon"
        Me.SmsStepIcon.Size = New System.Drawing.Size(32, 32)
        Me.SmsStepIcon.TabIndex = 20
        Me.SmsStepIcon.TabStop = False
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(232, 483)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox3.TabIndex = 21
        Me.PictureBox3.TabStop = False
        '
        'SmsDeployIcon
        '
        Me.SmsDeployIcon.Image = CType(resources.GetObject("sms3.Image"), System.Drawing.Image)
        Me.SmsDeployIcon.Location = New System.Drawing.Point(72, 632)
        Me.SmsDeployIcon.Name = "SmsDeployIcon"
        Me.SmsDeployIcon.Size = New System.Drawing.Size(32, 32)
        Me.SmsDeployIcon.TabIndex = 22
        Me.SmsDeployIcon.TabStop = False
        '
        'PictureBox5
        '
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(232, 632)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox5.TabIndex = 23
        Me.PictureBox5.TabStop = False
        '
        'PictureBox6
        '
        Me.PictureBox6.Image = CType(resources.GetObject("PictureBox6.Image"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(152, 71)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox6.TabIndex = 24
        Me.PictureBox6.TabStop = False
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(8, 72)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(72, 16)
        Me.Label7.TabIndex = 25
        Me.Label7.Text = "Start Here"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(8, 249)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(120, 16)
        Me.Label8.TabIndex = 26
        Me.Label8.Text = "User Search Filter"
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(139, 481)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(56, 16)
        Me.Label9.TabIndex = 27
        Me.Label9.Text = "Qualify"
        '
        'SmsTitleLabel
        '
        Me.SmsTitleLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SmsTitleLabel.Location = New System.Drawing.Point(32, 480)
        Me.SmsTitleLabel.Name = "SmsTitleLabel"
        Me.SmsTitleLabel.Size = New System.Drawing.Size(40, 16)
        Me.SmsTitleLabel.TabIndex = 28
        Me.SmsTitleLabel.Text = "SMS"
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(272, 480)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(48, 16)
        Me.Label11.TabIndex = 29
        Me.Label11.Text = "Email"
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(139, 632)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(61, 21)
        Me.Label12.TabIndex = 30
        Me.Label12.Text = "Deploy"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Location = New System.Drawing.Point(200, 616)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(112, 16)
        Me.LinkLabel1.TabIndex = 206
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Edit Email Message"
        '
        'Button20
        '
        Me.Button20.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button20.Location = New System.Drawing.Point(656, 104)
        Me.Button20.Name = "Button20"
        Me.Button20.Size = New System.Drawing.Size(144, 23)
        Me.Button20.TabIndex = 207
        Me.Button20.Text = "Help"
        '
        'PictureBox7
        '
        Me.PictureBox7.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(808, 67)
        Me.PictureBox7.TabIndex = 402
        Me.PictureBox7.TabStop = False
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(808, 706)
        Me.Controls.Add(Me.PictureBox7)
        Me.Controls.Add(Me.Button20)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.SmsTitleLabel)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.PictureBox6)
        Me.Controls.Add(Me.PictureBox5)
        Me.Controls.Add(Me.SmsDeployIcon)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.SmsStepIcon)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.GroupBox7)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.Button12)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.MobileStepGroup)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.SmsDeployGroup)
        Me.Controls.Add(Me.Button10)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Deployment Wizard"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.MobileStepGroup.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.SmsDeployGroup.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SmsStepIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SmsDeployIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
