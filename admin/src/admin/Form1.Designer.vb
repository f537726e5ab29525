Imports dratavan
Namespace Global.admin
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents mobile As System.Windows.Forms.TextBox
    Friend WithEvents deleteuser As System.Windows.Forms.Button
    Friend WithEvents last As System.Windows.Forms.TextBox
    Friend WithEvents first As System.Windows.Forms.TextBox
    Friend WithEvents adduser As System.Windows.Forms.Button
    Friend WithEvents enableuser As System.Windows.Forms.Button
    Friend WithEvents disableuser As System.Windows.Forms.Button
    Friend WithEvents userid As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents adduserret As System.Windows.Forms.TextBox
    Friend WithEvents enableret As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents disableret As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents deleteret As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents pin As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mobile = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.deleteuser = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.last = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.first = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.userid = New System.Windows.Forms.TextBox()
        Me.adduser = New System.Windows.Forms.Button()
        Me.enableuser = New System.Windows.Forms.Button()
        Me.disableuser = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.adduserret = New System.Windows.Forms.TextBox()
        Me.enableret = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.disableret = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.deleteret = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.pin = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'mobile
        '
        Me.mobile.Location = New System.Drawing.Point(496, 10)
        Me.mobile.Name = "mobile"
        Me.mobile.Size = New System.Drawing.Size(104, 20)
        Me.mobile.TabIndex = 46
        Me.mobile.Text = "01234567890"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(456, 14)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(39, 16)
        Me.Label10.TabIndex = 45
        Me.Label10.Text = "Mobile"
        '
        'deleteuser
        '
        Me.deleteuser.Location = New System.Drawing.Point(8, 200)
        Me.deleteuser.Name = "deleteuser"
        Me.deleteuser.Size = New System.Drawing.Size(91, 22)
        Me.deleteuser.TabIndex = 42
        Me.deleteuser.Text = "Delete User"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(336, 14)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(31, 16)
        Me.Label8.TabIndex = 41
        Me.Label8.Text = "Last"
        '
        'last
        '
        Me.last.Location = New System.Drawing.Point(376, 10)
        Me.last.Name = "last"
        Me.last.Size = New System.Drawing.Size(66, 20)
        Me.last.TabIndex = 40
        Me.last.Text = "Smith"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(224, 14)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(28, 16)
        Me.Label7.TabIndex = 39
        Me.Label7.Text = "First"
        '
        'first
        '
        Me.first.Location = New System.Drawing.Point(256, 10)
        Me.first.Name = "first"
        Me.first.Size = New System.Drawing.Size(66, 20)
        Me.first.TabIndex = 38
        Me.first.Text = "John"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(112, 14)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(43, 16)
        Me.Label6.TabIndex = 37
        Me.Label6.Text = "UserID"
        '
        'userid
        '
        Me.userid.Location = New System.Drawing.Point(152, 10)
        Me.userid.Name = "userid"
        Me.userid.Size = New System.Drawing.Size(66, 20)
        Me.userid.TabIndex = 36
        Me.userid.Text = "jsmith"
        '
        'adduser
        '
        Me.adduser.Location = New System.Drawing.Point(8, 8)
        Me.adduser.Name = "adduser"
        Me.adduser.Size = New System.Drawing.Size(91, 22)
        Me.adduser.TabIndex = 35
        Me.adduser.Text = "Add User"
        '
        'enableuser
        '
        Me.enableuser.Location = New System.Drawing.Point(8, 72)
        Me.enableuser.Name = "enableuser"
        Me.enableuser.Size = New System.Drawing.Size(91, 22)
        Me.enableuser.TabIndex = 47
        Me.enableuser.Text = "Enable User"
        '
        'disableuser
        '
        Me.disableuser.Location = New System.Drawing.Point(8, 136)
        Me.disableuser.Name = "disableuser"
        Me.disableuser.Size = New System.Drawing.Size(91, 22)
        Me.disableuser.TabIndex = 48
        Me.disableuser.Text = "Disable User"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(56, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 16)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "Return"
        '
        'adduserret
        '
        Me.adduserret.Location = New System.Drawing.Point(96, 36)
        Me.adduserret.Name = "adduserret"
        Me.adduserret.Size = New System.Drawing.Size(456, 20)
        Me.adduserret.TabIndex = 50
        '
        'enableret
        '
        Me.enableret.Location = New System.Drawing.Point(96, 100)
        Me.enableret.Name = "enableret"
        Me.enableret.Size = New System.Drawing.Size(456, 20)
        Me.enableret.TabIndex = 52
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(56, 104)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(43, 16)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "Return"
        '
        'disableret
        '
        Me.disableret.Location = New System.Drawing.Point(96, 164)
        Me.disableret.Name = "disableret"
        Me.disableret.Size = New System.Drawing.Size(456, 20)
        Me.disableret.TabIndex = 54
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(56, 168)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(43, 16)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "Return"
        '
        'deleteret
        '
        Me.deleteret.Location = New System.Drawing.Point(96, 228)
        Me.deleteret.Name = "deleteret"
        Me.deleteret.Size = New System.Drawing.Size(456, 20)
        Me.deleteret.TabIndex = 56
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(56, 232)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(43, 16)
        Me.Label4.TabIndex = 55
        Me.Label4.Text = "Return"
        '
        'pin
        '
        Me.pin.Location = New System.Drawing.Point(640, 10)
        Me.pin.Name = "pin"
        Me.pin.Size = New System.Drawing.Size(64, 20)
        Me.pin.TabIndex = 58
        Me.pin.Text = "1234"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(616, 14)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(24, 16)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "PIN"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(712, 261)
        Me.Controls.Add(Me.pin)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.deleteret)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.disableret)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.enableret)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.adduserret)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.disableuser)
        Me.Controls.Add(Me.enableuser)
        Me.Controls.Add(Me.mobile)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.deleteuser)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.last)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.first)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.userid)
        Me.Controls.Add(Me.adduser)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
