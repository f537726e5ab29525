<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Public ToolTip1 As System.Windows.Forms.ToolTip
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.LabelUpdateOK = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TextboxPort2 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextboxPort1 = New System.Windows.Forms.TextBox()
        Me.TextboxSecret2 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextboxSecret1 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.Text3 = New System.Windows.Forms.TextBox()
        Me.TestButton2 = New System.Windows.Forms.Button()
        Me.TestButton1 = New System.Windows.Forms.Button()
        Me.Command4 = New System.Windows.Forms.Button()
        Me.TextboxServer2 = New System.Windows.Forms.TextBox()
        Me.TextboxServer1 = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.LabelIISOK = New System.Windows.Forms.Label()
        Me.ButonIISUpdate = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.CheckBoxIISTrace = New System.Windows.Forms.CheckBox()
        Me.CheckBoxIISInstall = New System.Windows.Forms.CheckBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.LabelRDUpdateOK = New System.Windows.Forms.Label()
        Me.ButtonRDUpdate = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.TextBoxDomain = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.CertificateDropdown = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.CheckBoxRDGatewaySign = New System.Windows.Forms.CheckBox()
        Me.TextBoxWebApp = New System.Windows.Forms.TextBox()
        Me.TextBoxWebSite = New System.Windows.Forms.TextBox()
        Me.CheckBoxRDWebTrace = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRDWebProtect = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.TextBoxRDSession = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TextBoxRDIdle = New System.Windows.Forms.TextBox()
        Me.CheckBoxRDGatewayTrace = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRDGatewayProtect = New System.Windows.Forms.CheckBox()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.ButtonADFSManager = New System.Windows.Forms.Button()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.LabelADFSOK = New System.Windows.Forms.Label()
        Me.ButtonADFSUpdate = New System.Windows.Forms.Button()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.TextBoxs4 = New System.Windows.Forms.TextBox()
        Me.TextBoxs3 = New System.Windows.Forms.TextBox()
        Me.TextBoxs2 = New System.Windows.Forms.TextBox()
        Me.TextBoxs1 = New System.Windows.Forms.TextBox()
        Me.LabelADFSRadius = New System.Windows.Forms.Label()
        Me.CheckBoxADFSPin = New System.Windows.Forms.CheckBox()
        Me.CheckBoxADFSTrace = New System.Windows.Forms.CheckBox()
        Me.CheckBoxADFSInstall = New System.Windows.Forms.CheckBox()
        Me.cdlgOpen = New System.Windows.Forms.OpenFileDialog()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.TabControl1.SuspendLayout
        Me.TabPage1.SuspendLayout
        Me.Frame2.SuspendLayout
        Me.TabPage2.SuspendLayout
        Me.GroupBox5.SuspendLayout
        CType(Me.PictureBox1,System.ComponentModel.ISupportInitialize).BeginInit
        Me.TabPage3.SuspendLayout
        Me.GroupBox2.SuspendLayout
        Me.GroupBox1.SuspendLayout
        Me.TabPage4.SuspendLayout
        CType(Me.PictureBox2,System.ComponentModel.ISupportInitialize).BeginInit
        Me.GroupBox3.SuspendLayout
        Me.GroupBox4.SuspendLayout
        CType(Me.PictureBox3,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SuspendLayout
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(2, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(629, 438)
        Me.TabControl1.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.TabControl1, "Select the tab you want to configure")
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.LabelUpdateOK)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.TextboxPort2)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.TextboxPort1)
        Me.TabPage1.Controls.Add(Me.TextboxSecret2)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.TextboxSecret1)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.Frame2)
        Me.TabPage1.Controls.Add(Me.Command4)
        Me.TabPage1.Controls.Add(Me.TextboxServer2)
        Me.TabPage1.Controls.Add(Me.TextboxServer1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(621, 412)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "LorviLin Servers"
        Me.TabPage1.UseVisualStyleBackColor = true
        '
        'LabelUpdateOK
        '
        Me.LabelUpdateOK.AutoSize = true
        Me.LabelUpdateOK.ForeColor = System.Drawing.Color.DarkGreen
        Me.LabelUpdateOK.Location = New System.Drawing.Point(197, 380)
        Me.LabelUpdateOK.Name = "LabelUpdateOK"
        Me.LabelUpdateOK.Size = New System.Drawing.Size(113, 13)
        Me.LabelUpdateOK.TabIndex = 22
        Me.LabelUpdateOK.Text = "Update Completed OK"
        Me.LabelUpdateOK.Visible = false
        '
        'Label7
        '
        Me.Label7.AutoSize = true
        Me.Label7.Location = New System.Drawing.Point(54, 290)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(66, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Server2 Port"
        '
        'TextboxPort2
        '
        Me.TextboxPort2.AcceptsReturn = true
        Me.TextboxPort2.BackColor = System.Drawing.SystemColors.Window
        Me.TextboxPort2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextboxPort2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextboxPort2.Location = New System.Drawing.Point(177, 287)
        Me.TextboxPort2.MaxLength = 0
        Me.TextboxPort2.Name = "TextboxPort2"
        Me.TextboxPort2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextboxPort2.Size = New System.Drawing.Size(173, 20)
        Me.TextboxPort2.TabIndex = 20
        Me.TextboxPort2.Text = "1812"
        '
        'Label5
        '
        Me.Label5.AutoSize = true
        Me.Label5.Location = New System.Drawing.Point(54, 196)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(66, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Server1 Port"
        '
        'TextboxPort1
        '
        Me.TextboxPort1.AcceptsReturn = true
        Me.TextboxPort1.BackColor = System.Drawing.SystemColors.Window
        Me.TextboxPort1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextboxPort1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextboxPort1.Location = New System.Drawing.Point(177, 193)
        Me.TextboxPort1.MaxLength = 0
        Me.TextboxPort1.Name = "TextboxPort1"
        Me.TextboxPort1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextboxPort1.Size = New System.Drawing.Size(173, 20)
        Me.TextboxPort1.TabIndex = 17
        Me.TextboxPort1.Text = "1812"
        '
        'TextboxSecret2
        '
        Me.TextboxSecret2.AcceptsReturn = true
        Me.TextboxSecret2.BackColor = System.Drawing.SystemColors.Window
        Me.TextboxSecret2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextboxSecret2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextboxSecret2.Location = New System.Drawing.Point(177, 262)
        Me.TextboxSecret2.MaxLength = 0
        Me.TextboxSecret2.Name = "TextboxSecret2"
        Me.TextboxSecret2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextboxSecret2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextboxSecret2.Size = New System.Drawing.Size(173, 20)
        Me.TextboxSecret2.TabIndex = 19
        Me.TextboxSecret2.UseSystemPasswordChar = true
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(54, 265)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(115, 13)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Server2 Shared Secret"
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.Location = New System.Drawing.Point(54, 237)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(98, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Server2 IP Address"
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.Location = New System.Drawing.Point(54, 169)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(115, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Server1 Shared Secret"
        '
        'TextboxSecret1
        '
        Me.TextboxSecret1.AcceptsReturn = true
        Me.TextboxSecret1.BackColor = System.Drawing.SystemColors.Window
        Me.TextboxSecret1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextboxSecret1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextboxSecret1.Location = New System.Drawing.Point(177, 166)
        Me.TextboxSecret1.MaxLength = 0
        Me.TextboxSecret1.Name = "TextboxSecret1"
        Me.TextboxSecret1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextboxSecret1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextboxSecret1.Size = New System.Drawing.Size(173, 20)
        Me.TextboxSecret1.TabIndex = 16
        Me.TextboxSecret1.UseSystemPasswordChar = true
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Location = New System.Drawing.Point(54, 141)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(98, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Server1 IP Address"
        '
        'Label6
        '
        Me.Label6.AutoSize = true
        Me.Label6.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label6.Location = New System.Drawing.Point(60, 32)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(369, 52)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = resources.GetString("Label6.Text")
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.Text3)
        Me.Frame2.Controls.Add(Me.TestButton2)
        Me.Frame2.Controls.Add(Me.TestButton1)
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(360, 121)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(245, 282)
        Me.Frame2.TabIndex = 11
        Me.Frame2.TabStop = false
        Me.Frame2.Text = "Test Server"
        '
        'Text3
        '
        Me.Text3.AcceptsReturn = true
        Me.Text3.BackColor = System.Drawing.SystemColors.Window
        Me.Text3.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.Text3.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Text3.Location = New System.Drawing.Point(7, 197)
        Me.Text3.MaxLength = 0
        Me.Text3.Multiline = true
        Me.Text3.Name = "Text3"
        Me.Text3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text3.Size = New System.Drawing.Size(230, 72)
        Me.Text3.TabIndex = 0
        Me.Text3.TabStop = false
        '
        'TestButton2
        '
        Me.TestButton2.BackColor = System.Drawing.SystemColors.Control
        Me.TestButton2.Cursor = System.Windows.Forms.Cursors.Default
        Me.TestButton2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.TestButton2.Location = New System.Drawing.Point(12, 141)
        Me.TestButton2.Name = "TestButton2"
        Me.TestButton2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TestButton2.Size = New System.Drawing.Size(89, 20)
        Me.TestButton2.TabIndex = 1
        Me.TestButton2.TabStop = false
        Me.TestButton2.Text = "Test Server 2"
        Me.TestButton2.UseVisualStyleBackColor = false
        '
        'TestButton1
        '
        Me.TestButton1.BackColor = System.Drawing.SystemColors.Control
        Me.TestButton1.Cursor = System.Windows.Forms.Cursors.Default
        Me.TestButton1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.TestButton1.Location = New System.Drawing.Point(12, 45)
        Me.TestButton1.Name = "TestButton1"
        Me.TestButton1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TestButton1.Size = New System.Drawing.Size(89, 20)
        Me.TestButton1.TabIndex = 0
        Me.TestButton1.TabStop = false
        Me.TestButton1.Text = "Test Server 1"
        Me.TestButton1.UseVisualStyleBackColor = false
        '
        'Command4
        '
        Me.Command4.BackColor = System.Drawing.SystemColors.Control
        Me.Command4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Command4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Command4.Location = New System.Drawing.Point(37, 371)
        Me.Command4.Name = "Command4"
        Me.Command4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Command4.Size = New System.Drawing.Size(145, 30)
        Me.Command4.TabIndex = 21
        Me.Command4.Text = "update"
        Me.Command4.UseVisualStyleBackColor = false
        '
        'TextboxServer2
        '
        Me.TextboxServer2.AcceptsReturn = true
        Me.TextboxServer2.BackColor = System.Drawing.SystemColors.Window
        Me.TextboxServer2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextboxServer2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextboxServer2.Location = New System.Drawing.Point(177, 234)
        Me.TextboxServer2.MaxLength = 0
        Me.TextboxServer2.Name = "TextboxServer2"
        Me.TextboxServer2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextboxServer2.Size = New System.Drawing.Size(173, 20)
        Me.TextboxServer2.TabIndex = 18
        '
        'TextboxServer1
        '
        Me.TextboxServer1.AcceptsReturn = true
        Me.TextboxServer1.BackColor = System.Drawing.SystemColors.Window
        Me.TextboxServer1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextboxServer1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextboxServer1.Location = New System.Drawing.Point(177, 138)
        Me.TextboxServer1.MaxLength = 0
        Me.TextboxServer1.Name = "TextboxServer1"
        Me.TextboxServer1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextboxServer1.Size = New System.Drawing.Size(173, 20)
        Me.TextboxServer1.TabIndex = 10
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.LabelIISOK)
        Me.TabPage2.Controls.Add(Me.ButonIISUpdate)
        Me.TabPage2.Controls.Add(Me.GroupBox5)
        Me.TabPage2.Controls.Add(Me.Button1)
        Me.TabPage2.Controls.Add(Me.PictureBox1)
        Me.TabPage2.Controls.Add(Me.Label8)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(621, 412)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "IIS Authentication"
        Me.TabPage2.UseVisualStyleBackColor = true
        '
        'LabelIISOK
        '
        Me.LabelIISOK.AutoSize = true
        Me.LabelIISOK.ForeColor = System.Drawing.Color.DarkGreen
        Me.LabelIISOK.Location = New System.Drawing.Point(191, 376)
        Me.LabelIISOK.Name = "LabelIISOK"
        Me.LabelIISOK.Size = New System.Drawing.Size(113, 13)
        Me.LabelIISOK.TabIndex = 29
        Me.LabelIISOK.Text = "Update Completed OK"
        Me.LabelIISOK.Visible = false
        '
        'ButonIISUpdate
        '
        Me.ButonIISUpdate.BackColor = System.Drawing.SystemColors.Control
        Me.ButonIISUpdate.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButonIISUpdate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButonIISUpdate.Location = New System.Drawing.Point(37, 367)
        Me.ButonIISUpdate.Name = "ButonIISUpdate"
        Me.ButonIISUpdate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ButonIISUpdate.Size = New System.Drawing.Size(145, 30)
        Me.ButonIISUpdate.TabIndex = 28
        Me.ButonIISUpdate.Text = "update"
        Me.ButonIISUpdate.UseVisualStyleBackColor = false
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.CheckBoxIISTrace)
        Me.GroupBox5.Controls.Add(Me.CheckBoxIISInstall)
        Me.GroupBox5.Location = New System.Drawing.Point(13, 53)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(322, 298)
        Me.GroupBox5.TabIndex = 16
        Me.GroupBox5.TabStop = false
        Me.GroupBox5.Text = "IIS Plugin"
        '
        'CheckBoxIISTrace
        '
        Me.CheckBoxIISTrace.AutoSize = true
        Me.CheckBoxIISTrace.Location = New System.Drawing.Point(262, 275)
        Me.CheckBoxIISTrace.Name = "CheckBoxIISTrace"
        Me.CheckBoxIISTrace.Size = New System.Drawing.Size(54, 17)
        Me.CheckBoxIISTrace.TabIndex = 3
        Me.CheckBoxIISTrace.Text = "Trace"
        Me.CheckBoxIISTrace.UseVisualStyleBackColor = true
        '
        'CheckBoxIISInstall
        '
        Me.CheckBoxIISInstall.AutoSize = true
        Me.CheckBoxIISInstall.Location = New System.Drawing.Point(24, 31)
        Me.CheckBoxIISInstall.Name = "CheckBoxIISInstall"
        Me.CheckBoxIISInstall.Size = New System.Drawing.Size(181, 17)
        Me.CheckBoxIISInstall.TabIndex = 1
        Me.CheckBoxIISInstall.Text = "Include LorviLin Plugin in IIS"
        Me.CheckBoxIISInstall.UseVisualStyleBackColor = true
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(347, 371)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(255, 23)
        Me.Button1.TabIndex = 15
        Me.Button1.Text = "Start IIS Manager"
        Me.Button1.UseVisualStyleBackColor = true
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"),System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(347, 4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(255, 357)
        Me.PictureBox1.TabIndex = 14
        Me.PictureBox1.TabStop = false
        '
        'Label8
        '
        Me.Label8.AutoSize = true
        Me.Label8.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label8.Location = New System.Drawing.Point(20, 18)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(284, 13)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "IIS Plugin to Authenticate Web Pages or Web Applications"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.LabelRDUpdateOK)
        Me.TabPage3.Controls.Add(Me.ButtonRDUpdate)
        Me.TabPage3.Controls.Add(Me.Label9)
        Me.TabPage3.Controls.Add(Me.GroupBox2)
        Me.TabPage3.Controls.Add(Me.GroupBox1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(621, 412)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "RDWeb & RDGateway"
        Me.TabPage3.UseVisualStyleBackColor = true
        '
        'LabelRDUpdateOK
        '
        Me.LabelRDUpdateOK.AutoSize = true
        Me.LabelRDUpdateOK.ForeColor = System.Drawing.Color.DarkGreen
        Me.LabelRDUpdateOK.Location = New System.Drawing.Point(406, 379)
        Me.LabelRDUpdateOK.Name = "LabelRDUpdateOK"
        Me.LabelRDUpdateOK.Size = New System.Drawing.Size(113, 13)
        Me.LabelRDUpdateOK.TabIndex = 23
        Me.LabelRDUpdateOK.Text = "Update Completed OK"
        Me.LabelRDUpdateOK.Visible = false
        '
        'ButtonRDUpdate
        '
        Me.ButtonRDUpdate.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonRDUpdate.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButtonRDUpdate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonRDUpdate.Location = New System.Drawing.Point(243, 370)
        Me.ButtonRDUpdate.Name = "ButtonRDUpdate"
        Me.ButtonRDUpdate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ButtonRDUpdate.Size = New System.Drawing.Size(145, 30)
        Me.ButtonRDUpdate.TabIndex = 60
        Me.ButtonRDUpdate.Text = "update"
        Me.ButtonRDUpdate.UseVisualStyleBackColor = false
        '
        'Label9
        '
        Me.Label9.AutoSize = true
        Me.Label9.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label9.Location = New System.Drawing.Point(24, 14)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(357, 52)
        Me.Label9.TabIndex = 14
        Me.Label9.Text = "You must protect both the RD Gateway and RD Web Access roles"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"Enable both if this server hosts all the"& _ 
            "se roles"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"Note:"& _ 
            " Requires clients that support Remote Desktop Protocol 8.1 or higher"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.TextBoxDomain)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.CertificateDropdown)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.CheckBoxRDGatewaySign)
        Me.GroupBox2.Controls.Add(Me.TextBoxWebApp)
        Me.GroupBox2.Controls.Add(Me.TextBoxWebSite)
        Me.GroupBox2.Controls.Add(Me.CheckBoxRDWebTrace)
        Me.GroupBox2.Controls.Add(Me.CheckBoxRDWebProtect)
        Me.GroupBox2.Location = New System.Drawing.Point(18, 191)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(596, 166)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = false
        Me.GroupBox2.Text = "RD Web Access"
        '
        'TextBoxDomain
        '
        Me.TextBoxDomain.Location = New System.Drawing.Point(170, 132)
        Me.TextBoxDomain.Name = "TextBoxDomain"
        Me.TextBoxDomain.Size = New System.Drawing.Size(92, 20)
        Me.TextBoxDomain.TabIndex = 22
        '
        'Label12
        '
        Me.Label12.AutoSize = true
        Me.Label12.Location = New System.Drawing.Point(15, 135)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(151, 13)
        Me.Label12.TabIndex = 21
        Me.Label12.Text = "Default NetBios Domain Name"
        '
        'Label11
        '
        Me.Label11.AutoSize = true
        Me.Label11.Location = New System.Drawing.Point(34, 79)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(152, 13)
        Me.Label11.TabIndex = 8
        Me.Label11.Text = "Select Certificate To Sign With"
        '
        'CertificateDropdown
        '
        Me.CertificateDropdown.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CertificateDropdown.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.CertificateDropdown.FormattingEnabled = true
        Me.CertificateDropdown.Location = New System.Drawing.Point(34, 98)
        Me.CertificateDropdown.Name = "CertificateDropdown"
        Me.CertificateDropdown.Size = New System.Drawing.Size(556, 22)
        Me.CertificateDropdown.TabIndex = 12
        '
        'Label10
        '
        Me.Label10.AutoSize = true
        Me.Label10.Location = New System.Drawing.Point(263, 31)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(12, 13)
        Me.Label10.TabIndex = 6
        Me.Label10.Text = "/"
        '
        'CheckBoxRDGatewaySign
        '
        Me.CheckBoxRDGatewaySign.AutoSize = true
        Me.CheckBoxRDGatewaySign.Location = New System.Drawing.Point(18, 51)
        Me.CheckBoxRDGatewaySign.Name = "CheckBoxRDGatewaySign"
        Me.CheckBoxRDGatewaySign.Size = New System.Drawing.Size(97, 17)
        Me.CheckBoxRDGatewaySign.TabIndex = 10
        Me.CheckBoxRDGatewaySign.Text = "Sign RDP Files"
        Me.CheckBoxRDGatewaySign.UseVisualStyleBackColor = true
        '
        'TextBoxWebApp
        '
        Me.TextBoxWebApp.Location = New System.Drawing.Point(280, 28)
        Me.TextBoxWebApp.Name = "TextBoxWebApp"
        Me.TextBoxWebApp.Size = New System.Drawing.Size(92, 20)
        Me.TextBoxWebApp.TabIndex = 5
        Me.TextBoxWebApp.Text = "RDWeb"
        '
        'TextBoxWebSite
        '
        Me.TextBoxWebSite.Location = New System.Drawing.Point(165, 28)
        Me.TextBoxWebSite.Name = "TextBoxWebSite"
        Me.TextBoxWebSite.Size = New System.Drawing.Size(92, 20)
        Me.TextBoxWebSite.TabIndex = 4
        Me.TextBoxWebSite.Text = "Default Web Site"
        '
        'CheckBoxRDWebTrace
        '
        Me.CheckBoxRDWebTrace.AutoSize = true
        Me.CheckBoxRDWebTrace.Location = New System.Drawing.Point(536, 135)
        Me.CheckBoxRDWebTrace.Name = "CheckBoxRDWebTrace"
        Me.CheckBoxRDWebTrace.Size = New System.Drawing.Size(54, 17)
        Me.CheckBoxRDWebTrace.TabIndex = 40
        Me.CheckBoxRDWebTrace.Text = "Trace"
        Me.CheckBoxRDWebTrace.UseVisualStyleBackColor = true
        '
        'CheckBoxRDWebProtect
        '
        Me.CheckBoxRDWebProtect.AutoSize = true
        Me.CheckBoxRDWebProtect.Location = New System.Drawing.Point(18, 28)
        Me.CheckBoxRDWebProtect.Name = "CheckBoxRDWebProtect"
        Me.CheckBoxRDWebProtect.Size = New System.Drawing.Size(150, 17)
        Me.CheckBoxRDWebProtect.TabIndex = 1
        Me.CheckBoxRDWebProtect.Text = "Enable 2FA Protection on "
        Me.CheckBoxRDWebProtect.UseVisualStyleBackColor = true
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.TextBoxRDSession)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.TextBoxRDIdle)
        Me.GroupBox1.Controls.Add(Me.CheckBoxRDGatewayTrace)
        Me.GroupBox1.Controls.Add(Me.CheckBoxRDGatewayProtect)
        Me.GroupBox1.Location = New System.Drawing.Point(18, 75)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(596, 110)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = false
        Me.GroupBox1.Text = "RD Gateway"
        '
        'Label15
        '
        Me.Label15.AutoSize = true
        Me.Label15.Location = New System.Drawing.Point(17, 79)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(136, 13)
        Me.Label15.TabIndex = 26
        Me.Label15.Text = "Session Timeout ( minutes )"
        '
        'TextBoxRDSession
        '
        Me.TextBoxRDSession.Location = New System.Drawing.Point(163, 75)
        Me.TextBoxRDSession.Name = "TextBoxRDSession"
        Me.TextBoxRDSession.Size = New System.Drawing.Size(52, 20)
        Me.TextBoxRDSession.TabIndex = 3
        '
        'Label13
        '
        Me.Label13.AutoSize = true
        Me.Label13.Location = New System.Drawing.Point(38, 48)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(116, 13)
        Me.Label13.TabIndex = 24
        Me.Label13.Text = "Idle Timeout ( minutes )"
        '
        'TextBoxRDIdle
        '
        Me.TextBoxRDIdle.Location = New System.Drawing.Point(163, 46)
        Me.TextBoxRDIdle.Name = "TextBoxRDIdle"
        Me.TextBoxRDIdle.Size = New System.Drawing.Size(52, 20)
        Me.TextBoxRDIdle.TabIndex = 2
        '
        'CheckBoxRDGatewayTrace
        '
        Me.CheckBoxRDGatewayTrace.AutoSize = true
        Me.CheckBoxRDGatewayTrace.Location = New System.Drawing.Point(536, 79)
        Me.CheckBoxRDGatewayTrace.Name = "CheckBoxRDGatewayTrace"
        Me.CheckBoxRDGatewayTrace.Size = New System.Drawing.Size(54, 17)
        Me.CheckBoxRDGatewayTrace.TabIndex = 5
        Me.CheckBoxRDGatewayTrace.Text = "Trace"
        Me.CheckBoxRDGatewayTrace.UseVisualStyleBackColor = true
        '
        'CheckBoxRDGatewayProtect
        '
        Me.CheckBoxRDGatewayProtect.AutoSize = true
        Me.CheckBoxRDGatewayProtect.Location = New System.Drawing.Point(18, 20)
        Me.CheckBoxRDGatewayProtect.Name = "CheckBoxRDGatewayProtect"
        Me.CheckBoxRDGatewayProtect.Size = New System.Drawing.Size(132, 17)
        Me.CheckBoxRDGatewayProtect.TabIndex = 0
        Me.CheckBoxRDGatewayProtect.Text = "Enable 2FA Protection"
        Me.CheckBoxRDGatewayProtect.UseVisualStyleBackColor = true
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.PictureBox3)
        Me.TabPage4.Controls.Add(Me.ButtonADFSManager)
        Me.TabPage4.Controls.Add(Me.PictureBox2)
        Me.TabPage4.Controls.Add(Me.LabelADFSOK)
        Me.TabPage4.Controls.Add(Me.ButtonADFSUpdate)
        Me.TabPage4.Controls.Add(Me.Label14)
        Me.TabPage4.Controls.Add(Me.GroupBox3)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(621, 412)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "ADFS"
        Me.TabPage4.UseVisualStyleBackColor = true
        '
        'ButtonADFSManager
        '
        Me.ButtonADFSManager.Location = New System.Drawing.Point(352, 368)
        Me.ButtonADFSManager.Name = "ButtonADFSManager"
        Me.ButtonADFSManager.Size = New System.Drawing.Size(255, 28)
        Me.ButtonADFSManager.TabIndex = 30
        Me.ButtonADFSManager.Text = "Start ADFS Manager"
        Me.ButtonADFSManager.UseVisualStyleBackColor = true
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"),System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(352, 13)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(255, 344)
        Me.PictureBox2.TabIndex = 28
        Me.PictureBox2.TabStop = false
        '
        'LabelADFSOK
        '
        Me.LabelADFSOK.AutoSize = true
        Me.LabelADFSOK.ForeColor = System.Drawing.Color.DarkGreen
        Me.LabelADFSOK.Location = New System.Drawing.Point(192, 376)
        Me.LabelADFSOK.Name = "LabelADFSOK"
        Me.LabelADFSOK.Size = New System.Drawing.Size(113, 13)
        Me.LabelADFSOK.TabIndex = 27
        Me.LabelADFSOK.Text = "Update Completed OK"
        Me.LabelADFSOK.Visible = false
        '
        'ButtonADFSUpdate
        '
        Me.ButtonADFSUpdate.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonADFSUpdate.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButtonADFSUpdate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonADFSUpdate.Location = New System.Drawing.Point(37, 367)
        Me.ButtonADFSUpdate.Name = "ButtonADFSUpdate"
        Me.ButtonADFSUpdate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ButtonADFSUpdate.Size = New System.Drawing.Size(145, 30)
        Me.ButtonADFSUpdate.TabIndex = 26
        Me.ButtonADFSUpdate.Text = "update"
        Me.ButtonADFSUpdate.UseVisualStyleBackColor = false
        '
        'Label14
        '
        Me.Label14.AutoSize = true
        Me.Label14.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label14.Location = New System.Drawing.Point(18, 8)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(299, 26)
        Me.Label14.TabIndex = 25
        Me.Label14.Text = "Multi Factor Plugin for ADFS on Windows 2012 R2 and higher"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.GroupBox4)
        Me.GroupBox3.Controls.Add(Me.LabelADFSRadius)
        Me.GroupBox3.Controls.Add(Me.CheckBoxADFSPin)
        Me.GroupBox3.Controls.Add(Me.CheckBoxADFSTrace)
        Me.GroupBox3.Controls.Add(Me.CheckBoxADFSInstall)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 37)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(322, 320)
        Me.GroupBox3.TabIndex = 24
        Me.GroupBox3.TabStop = false
        Me.GroupBox3.Text = "ADFS Plugin"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label16)
        Me.GroupBox4.Controls.Add(Me.TextBoxs4)
        Me.GroupBox4.Controls.Add(Me.TextBoxs3)
        Me.GroupBox4.Controls.Add(Me.TextBoxs2)
        Me.GroupBox4.Controls.Add(Me.TextBoxs1)
        Me.GroupBox4.Location = New System.Drawing.Point(9, 174)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(307, 141)
        Me.GroupBox4.TabIndex = 30
        Me.GroupBox4.TabStop = false
        Me.GroupBox4.Text = "Strings"
        '
        'Label16
        '
        Me.Label16.AutoSize = true
        Me.Label16.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label16.Location = New System.Drawing.Point(10, 120)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(264, 13)
        Me.Label16.TabIndex = 4
        Me.Label16.Text = "Passcode prompt is set via server (config - tokentypes)"
        '
        'TextBoxs4
        '
        Me.TextBoxs4.Location = New System.Drawing.Point(9, 94)
        Me.TextBoxs4.Name = "TextBoxs4"
        Me.TextBoxs4.Size = New System.Drawing.Size(292, 20)
        Me.TextBoxs4.TabIndex = 3
        '
        'TextBoxs3
        '
        Me.TextBoxs3.Location = New System.Drawing.Point(9, 68)
        Me.TextBoxs3.Name = "TextBoxs3"
        Me.TextBoxs3.Size = New System.Drawing.Size(292, 20)
        Me.TextBoxs3.TabIndex = 2
        '
        'TextBoxs2
        '
        Me.TextBoxs2.Location = New System.Drawing.Point(9, 42)
        Me.TextBoxs2.Name = "TextBoxs2"
        Me.TextBoxs2.Size = New System.Drawing.Size(292, 20)
        Me.TextBoxs2.TabIndex = 1
        '
        'TextBoxs1
        '
        Me.TextBoxs1.Location = New System.Drawing.Point(9, 16)
        Me.TextBoxs1.Name = "TextBoxs1"
        Me.TextBoxs1.Size = New System.Drawing.Size(292, 20)
        Me.TextBoxs1.TabIndex = 0
        '
        'LabelADFSRadius
        '
        Me.LabelADFSRadius.AutoSize = true
        Me.LabelADFSRadius.Font = New System.Drawing.Font("Microsoft Sans Serif", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.LabelADFSRadius.ForeColor = System.Drawing.Color.MidnightBlue
        Me.LabelADFSRadius.Location = New System.Drawing.Point(15, 73)
        Me.LabelADFSRadius.Name = "LabelADFSRadius"
        Me.LabelADFSRadius.Size = New System.Drawing.Size(285, 75)
        Me.LabelADFSRadius.TabIndex = 29
        Me.LabelADFSRadius.Text = "Make sure the sever radius setting are as follows:"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&" "& _ 
            "Select  ""Authenticate passcode only""" & Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&" Select ""Two Step (passcode on a separate dial"& _ 
            "og)"""
        '
        'CheckBoxADFSPin
        '
        Me.CheckBoxADFSPin.AutoSize = true
        Me.CheckBoxADFSPin.Location = New System.Drawing.Point(18, 35)
        Me.CheckBoxADFSPin.Name = "CheckBoxADFSPin"
        Me.CheckBoxADFSPin.Size = New System.Drawing.Size(275, 17)
        Me.CheckBoxADFSPin.TabIndex = 3
        Me.CheckBoxADFSPin.Text = "LorviLin PIN is used (displays an addtional page)"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)
        Me.ToolTip1.SetToolTip(Me.CheckBoxADFSPin, "Select this if your LorviLin server config settings for ""PIN Managment"" have Secu"& _ 
                "rEnvoy selected in any of your domains"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10))
        Me.CheckBoxADFSPin.UseVisualStyleBackColor = true
        '
        'CheckBoxADFSTrace
        '
        Me.CheckBoxADFSTrace.AutoSize = true
        Me.CheckBoxADFSTrace.Location = New System.Drawing.Point(248, 15)
        Me.CheckBoxADFSTrace.Name = "CheckBoxADFSTrace"
        Me.CheckBoxADFSTrace.Size = New System.Drawing.Size(54, 17)
        Me.CheckBoxADFSTrace.TabIndex = 2
        Me.CheckBoxADFSTrace.Text = "Trace"
        Me.CheckBoxADFSTrace.UseVisualStyleBackColor = true
        '
        'CheckBoxADFSInstall
        '
        Me.CheckBoxADFSInstall.AutoSize = true
        Me.CheckBoxADFSInstall.Location = New System.Drawing.Point(18, 15)
        Me.CheckBoxADFSInstall.Name = "CheckBoxADFSInstall"
        Me.CheckBoxADFSInstall.Size = New System.Drawing.Size(196, 17)
        Me.CheckBoxADFSInstall.TabIndex = 0
        Me.CheckBoxADFSInstall.Text = "Include LorviLin Plugin in ADFS"
        Me.CheckBoxADFSInstall.UseVisualStyleBackColor = true
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"),System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(352, 13)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(255, 344)
        Me.PictureBox3.TabIndex = 31
        Me.PictureBox3.TabStop = false
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(632, 437)
        Me.Controls.Add(Me.TabControl1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "Form1"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Microsoft Server Agent Config"
        Me.TabControl1.ResumeLayout(false)
        Me.TabPage1.ResumeLayout(false)
        Me.TabPage1.PerformLayout
        Me.Frame2.ResumeLayout(false)
        Me.Frame2.PerformLayout
        Me.TabPage2.ResumeLayout(false)
        Me.TabPage2.PerformLayout
        Me.GroupBox5.ResumeLayout(false)
        Me.GroupBox5.PerformLayout
        CType(Me.PictureBox1,System.ComponentModel.ISupportInitialize).EndInit
        Me.TabPage3.ResumeLayout(false)
        Me.TabPage3.PerformLayout
        Me.GroupBox2.ResumeLayout(false)
        Me.GroupBox2.PerformLayout
        Me.GroupBox1.ResumeLayout(false)
        Me.GroupBox1.PerformLayout
        Me.TabPage4.ResumeLayout(false)
        Me.TabPage4.PerformLayout
        CType(Me.PictureBox2,System.ComponentModel.ISupportInitialize).EndInit
        Me.GroupBox3.ResumeLayout(false)
        Me.GroupBox3.PerformLayout
        Me.GroupBox4.ResumeLayout(false)
        Me.GroupBox4.PerformLayout
        CType(Me.PictureBox3,System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents TextboxPort2 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents TextboxPort1 As System.Windows.Forms.TextBox
    Public WithEvents TextboxSecret2 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Frame2 As System.Windows.Forms.GroupBox
    Public WithEvents Text3 As System.Windows.Forms.TextBox
    Public WithEvents TestButton2 As System.Windows.Forms.Button
    Public WithEvents TestButton1 As System.Windows.Forms.Button
    Public WithEvents Command4 As System.Windows.Forms.Button
    Public WithEvents TextboxServer2 As System.Windows.Forms.TextBox
    Public WithEvents TextboxServer1 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxRDWebTrace As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRDWebProtect As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxRDGatewayTrace As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRDGatewaySign As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRDGatewayProtect As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxWebApp As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxWebSite As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents ButtonRDUpdate As System.Windows.Forms.Button
    Friend WithEvents CertificateDropdown As System.Windows.Forms.ComboBox
    Public WithEvents TextboxSecret1 As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TextBoxDomain As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents LabelUpdateOK As System.Windows.Forms.Label
    Friend WithEvents LabelRDUpdateOK As System.Windows.Forms.Label
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents LabelADFSOK As System.Windows.Forms.Label
    Public WithEvents ButtonADFSUpdate As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxADFSPin As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxADFSTrace As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxADFSInstall As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonADFSManager As System.Windows.Forms.Button
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents LabelADFSRadius As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents TextBoxRDSession As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TextBoxRDIdle As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBoxs4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxs3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxs2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxs1 As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents LabelIISOK As System.Windows.Forms.Label
    Public WithEvents ButonIISUpdate As System.Windows.Forms.Button
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxIISInstall As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxIISTrace As System.Windows.Forms.CheckBox
    Public cdlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox

End Class
