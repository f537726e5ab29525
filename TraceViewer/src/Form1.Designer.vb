<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.CheckBoxenv = New System.Windows.Forms.CheckBox()
        Me.CheckBoxenvm = New System.Windows.Forms.CheckBox()
        Me.CheckBoxseldap = New System.Windows.Forms.CheckBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.CheckBoxseldapremote = New System.Windows.Forms.CheckBox()
        Me.CheckBoxlicense = New System.Windows.Forms.CheckBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.TextBoxSearch = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBoxThread = New System.Windows.Forms.TextBox()
        Me.CheckBoxAES = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(13, 3)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(102, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Open Trace File"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'CheckBoxenv
        '
        Me.CheckBoxenv.AutoSize = True
        Me.CheckBoxenv.Location = New System.Drawing.Point(130, 7)
        Me.CheckBoxenv.Name = "CheckBoxenv"
        Me.CheckBoxenv.Size = New System.Drawing.Size(44, 17)
        Me.CheckBoxenv.TabIndex = 1
        Me.CheckBoxenv.Text = "env"
        Me.CheckBoxenv.UseVisualStyleBackColor = True
        '
        'CheckBoxenvm
        '
        Me.CheckBoxenvm.AutoSize = True
        Me.CheckBoxenvm.Location = New System.Drawing.Point(181, 7)
        Me.CheckBoxenvm.Name = "CheckBoxenvm"
        Me.CheckBoxenvm.Size = New System.Drawing.Size(52, 17)
        Me.CheckBoxenvm.TabIndex = 2
        Me.CheckBoxenvm.Text = "envm"
        Me.CheckBoxenvm.UseVisualStyleBackColor = True
        '
        'CheckBoxseldap
        '
        Me.CheckBoxseldap.AutoSize = True
        Me.CheckBoxseldap.Location = New System.Drawing.Point(358, 7)
        Me.CheckBoxseldap.Name = "CheckBoxseldap"
        Me.CheckBoxseldap.Size = New System.Drawing.Size(57, 17)
        Me.CheckBoxseldap.TabIndex = 3
        Me.CheckBoxseldap.Text = "seldap"
        Me.CheckBoxseldap.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.AcceptsReturn = True
        Me.TextBox1.AcceptsTab = True
        Me.TextBox1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(13, 33)
        Me.TextBox1.MaxLength = 5000000
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(1095, 771)
        Me.TextBox1.TabIndex = 400
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Text|*.txt|All files|*.*"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(788, 3)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(102, 23)
        Me.Button2.TabIndex = 5
        Me.Button2.Text = "Apply Filter"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'CheckBoxseldapremote
        '
        Me.CheckBoxseldapremote.AutoSize = True
        Me.CheckBoxseldapremote.Location = New System.Drawing.Point(240, 7)
        Me.CheckBoxseldapremote.Name = "CheckBoxseldapremote"
        Me.CheckBoxseldapremote.Size = New System.Drawing.Size(112, 17)
        Me.CheckBoxseldapremote.TabIndex = 6
        Me.CheckBoxseldapremote.Text = "seldap.remoteldap"
        Me.CheckBoxseldapremote.UseVisualStyleBackColor = True
        '
        'CheckBoxlicense
        '
        Me.CheckBoxlicense.AutoSize = True
        Me.CheckBoxlicense.Location = New System.Drawing.Point(421, 7)
        Me.CheckBoxlicense.Name = "CheckBoxlicense"
        Me.CheckBoxlicense.Size = New System.Drawing.Size(59, 17)
        Me.CheckBoxlicense.TabIndex = 7
        Me.CheckBoxlicense.Text = "license"
        Me.CheckBoxlicense.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(897, 3)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(102, 23)
        Me.Button3.TabIndex = 8
        Me.Button3.Text = "Save To File"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "Text|*.txt|All files|*.*"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(1006, 3)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(102, 23)
        Me.Button4.TabIndex = 9
        Me.Button4.Text = "Clear File"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'TextBoxSearch
        '
        Me.TextBoxSearch.Location = New System.Drawing.Point(592, 5)
        Me.TextBoxSearch.Name = "TextBoxSearch"
        Me.TextBoxSearch.Size = New System.Drawing.Size(100, 20)
        Me.TextBoxSearch.TabIndex = 10
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(545, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Search"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(704, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Thread"
        '
        'TextBoxThread
        '
        Me.TextBoxThread.Location = New System.Drawing.Point(751, 5)
        Me.TextBoxThread.Name = "TextBoxThread"
        Me.TextBoxThread.Size = New System.Drawing.Size(30, 20)
        Me.TextBoxThread.TabIndex = 13
        '
        'CheckBoxAES
        '
        Me.CheckBoxAES.AutoSize = True
        Me.CheckBoxAES.Location = New System.Drawing.Point(486, 7)
        Me.CheckBoxAES.Name = "CheckBoxAES"
        Me.CheckBoxAES.Size = New System.Drawing.Size(43, 17)
        Me.CheckBoxAES.TabIndex = 401
        Me.CheckBoxAES.Text = "aes"
        Me.CheckBoxAES.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(1125, 816)
        Me.Controls.Add(Me.CheckBoxAES)
        Me.Controls.Add(Me.TextBoxThread)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxSearch)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.CheckBoxlicense)
        Me.Controls.Add(Me.CheckBoxseldapremote)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.CheckBoxseldap)
        Me.Controls.Add(Me.CheckBoxenvm)
        Me.Controls.Add(Me.CheckBoxenv)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Trace Viewer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents CheckBoxenv As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxenvm As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxseldap As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents CheckBoxseldapremote As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxlicense As System.Windows.Forms.CheckBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents TextBoxSearch As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBoxThread As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxAES As System.Windows.Forms.CheckBox

End Class
