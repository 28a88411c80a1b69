<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLogin
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLogin))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtUser = New System.Windows.Forms.TextBox()
        Me.TxtPassword = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ButLogin = New System.Windows.Forms.Button()
        Me.ButExit = New System.Windows.Forms.Button()
        Me.TmrIni = New System.Windows.Forms.Timer(Me.components)
        Me.LblTip = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(103, 66)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "用户名："
        '
        'TxtUser
        '
        Me.TxtUser.Location = New System.Drawing.Point(162, 63)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.ReadOnly = True
        Me.TxtUser.Size = New System.Drawing.Size(108, 21)
        Me.TxtUser.TabIndex = 1
        Me.TxtUser.Text = "SYSTEM"
        '
        'TxtPassword
        '
        Me.TxtPassword.Location = New System.Drawing.Point(162, 90)
        Me.TxtPassword.Name = "TxtPassword"
        Me.TxtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPassword.Size = New System.Drawing.Size(108, 21)
        Me.TxtPassword.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(115, 93)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "密码："
        '
        'ButLogin
        '
        Me.ButLogin.Location = New System.Drawing.Point(107, 117)
        Me.ButLogin.Name = "ButLogin"
        Me.ButLogin.Size = New System.Drawing.Size(75, 23)
        Me.ButLogin.TabIndex = 5
        Me.ButLogin.Text = "登录"
        Me.ButLogin.UseVisualStyleBackColor = True
        '
        'ButExit
        '
        Me.ButExit.Location = New System.Drawing.Point(190, 117)
        Me.ButExit.Name = "ButExit"
        Me.ButExit.Size = New System.Drawing.Size(75, 23)
        Me.ButExit.TabIndex = 6
        Me.ButExit.Text = "退出"
        Me.ButExit.UseVisualStyleBackColor = True
        '
        'TmrIni
        '
        '
        'LblTip
        '
        Me.LblTip.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.LblTip.Font = New System.Drawing.Font("宋体", 12.0!)
        Me.LblTip.Location = New System.Drawing.Point(0, 143)
        Me.LblTip.Name = "LblTip"
        Me.LblTip.Size = New System.Drawing.Size(372, 54)
        Me.LblTip.TabIndex = 8
        Me.LblTip.Text = "tip"
        Me.LblTip.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("宋体", 18.0!)
        Me.Label4.Location = New System.Drawing.Point(73, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(226, 24)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "控制器控卡管理软件"
        '
        'FrmLogin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(372, 197)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.LblTip)
        Me.Controls.Add(Me.ButExit)
        Me.Controls.Add(Me.ButLogin)
        Me.Controls.Add(Me.TxtPassword)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtUser)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FrmLogin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "控制器控卡管理软件 v1.7"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtUser As System.Windows.Forms.TextBox
    Friend WithEvents TxtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ButLogin As System.Windows.Forms.Button
    Friend WithEvents ButExit As System.Windows.Forms.Button
    Friend WithEvents TmrIni As System.Windows.Forms.Timer
    Friend WithEvents LblTip As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label

End Class
