<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FBD = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.SERVERIP = New System.Windows.Forms.ComboBox()
        Me.R3 = New System.Windows.Forms.RadioButton()
        Me.R2 = New System.Windows.Forms.RadioButton()
        Me.R1 = New System.Windows.Forms.RadioButton()
        Me.Password = New System.Windows.Forms.TextBox()
        Me.Username = New System.Windows.Forms.TextBox()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.DataPath = New System.Windows.Forms.TextBox()
        Me.DataName = New System.Windows.Forms.TextBox()
        Me.CreateButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.State = New System.Windows.Forms.Label()
        Me.JumpButton = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(22, 202)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(91, 14)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "数据库密码："
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(22, 118)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(91, 14)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "数据库地址："
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(22, 160)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(91, 14)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "数据库用户："
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(22, 76)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 14)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "数据库名称："
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(22, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(91, 14)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "服务器地址："
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.SERVERIP)
        Me.GroupBox1.Controls.Add(Me.R3)
        Me.GroupBox1.Controls.Add(Me.R2)
        Me.GroupBox1.Controls.Add(Me.R1)
        Me.GroupBox1.Controls.Add(Me.Password)
        Me.GroupBox1.Controls.Add(Me.Username)
        Me.GroupBox1.Controls.Add(Me.BrowseButton)
        Me.GroupBox1.Controls.Add(Me.DataPath)
        Me.GroupBox1.Controls.Add(Me.DataName)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 1)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(410, 238)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        '
        'SERVERIP
        '
        Me.SERVERIP.FormattingEnabled = True
        Me.SERVERIP.Location = New System.Drawing.Point(109, 21)
        Me.SERVERIP.Name = "SERVERIP"
        Me.SERVERIP.Size = New System.Drawing.Size(267, 20)
        Me.SERVERIP.TabIndex = 13
        '
        'R3
        '
        Me.R3.Checked = True
        Me.R3.Location = New System.Drawing.Point(258, 45)
        Me.R3.Name = "R3"
        Me.R3.Size = New System.Drawing.Size(75, 19)
        Me.R3.TabIndex = 12
        Me.R3.TabStop = True
        Me.R3.Text = "应用实例"
        '
        'R2
        '
        Me.R2.Location = New System.Drawing.Point(182, 45)
        Me.R2.Name = "R2"
        Me.R2.Size = New System.Drawing.Size(75, 19)
        Me.R2.TabIndex = 11
        Me.R2.Text = "命名实例"
        '
        'R1
        '
        Me.R1.Location = New System.Drawing.Point(109, 45)
        Me.R1.Name = "R1"
        Me.R1.Size = New System.Drawing.Size(75, 19)
        Me.R1.TabIndex = 10
        Me.R1.Text = "默认实例"
        '
        'Password
        '
        Me.Password.Location = New System.Drawing.Point(109, 197)
        Me.Password.Name = "Password"
        Me.Password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.Password.Size = New System.Drawing.Size(224, 21)
        Me.Password.TabIndex = 9
        Me.Password.Text = "sa"
        '
        'Username
        '
        Me.Username.Location = New System.Drawing.Point(109, 154)
        Me.Username.Name = "Username"
        Me.Username.Size = New System.Drawing.Size(224, 21)
        Me.Username.TabIndex = 8
        Me.Username.Text = "sa"
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(337, 115)
        Me.BrowseButton.Name = "BrowseButton"
        Me.BrowseButton.Size = New System.Drawing.Size(39, 20)
        Me.BrowseButton.TabIndex = 7
        Me.BrowseButton.Text = "..."
        '
        'DataPath
        '
        Me.DataPath.Enabled = False
        Me.DataPath.Location = New System.Drawing.Point(109, 114)
        Me.DataPath.Name = "DataPath"
        Me.DataPath.Size = New System.Drawing.Size(224, 21)
        Me.DataPath.TabIndex = 7
        Me.DataPath.Text = "D:\DATA"
        '
        'DataName
        '
        Me.DataName.Location = New System.Drawing.Point(109, 72)
        Me.DataName.Name = "DataName"
        Me.DataName.Size = New System.Drawing.Size(267, 21)
        Me.DataName.TabIndex = 6
        '
        'CreateButton
        '
        Me.CreateButton.Location = New System.Drawing.Point(222, 245)
        Me.CreateButton.Name = "CreateButton"
        Me.CreateButton.Size = New System.Drawing.Size(75, 30)
        Me.CreateButton.TabIndex = 5
        Me.CreateButton.Text = "创建或升级"
        '
        'CloseButton
        '
        Me.CloseButton.Location = New System.Drawing.Point(356, 245)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(61, 30)
        Me.CloseButton.TabIndex = 6
        Me.CloseButton.Text = "取消"
        '
        'State
        '
        Me.State.ForeColor = System.Drawing.Color.Red
        Me.State.Location = New System.Drawing.Point(4, 253)
        Me.State.Name = "State"
        Me.State.Size = New System.Drawing.Size(216, 19)
        Me.State.TabIndex = 7
        Me.State.Text = "状态："
        '
        'JumpButton
        '
        Me.JumpButton.Location = New System.Drawing.Point(296, 245)
        Me.JumpButton.Name = "JumpButton"
        Me.JumpButton.Size = New System.Drawing.Size(61, 30)
        Me.JumpButton.TabIndex = 5
        Me.JumpButton.Text = "跳过"
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(208, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(423, 281)
        Me.Controls.Add(Me.State)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.JumpButton)
        Me.Controls.Add(Me.CreateButton)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Main"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "创建数据库"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents FBD As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Password As System.Windows.Forms.TextBox
    Friend WithEvents Username As System.Windows.Forms.TextBox
    Friend WithEvents DataPath As System.Windows.Forms.TextBox
    Friend WithEvents CreateButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents R3 As System.Windows.Forms.RadioButton
    Friend WithEvents R2 As System.Windows.Forms.RadioButton
    Friend WithEvents R1 As System.Windows.Forms.RadioButton
    Friend WithEvents State As System.Windows.Forms.Label
    Friend WithEvents SERVERIP As System.Windows.Forms.ComboBox
    Friend WithEvents DataName As System.Windows.Forms.TextBox
    Friend WithEvents JumpButton As System.Windows.Forms.Button

End Class
