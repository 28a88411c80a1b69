<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDB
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmDB))
        Me.ButConnect = New System.Windows.Forms.Button()
        Me.BuTransform = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ButSelectAccess = New System.Windows.Forms.Button()
        Me.TxtAccessPath = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.TxtDBPassword = New System.Windows.Forms.TextBox()
        Me.LblDBPassword = New System.Windows.Forms.Label()
        Me.TxtDBUser = New System.Windows.Forms.TextBox()
        Me.LblDBUser = New System.Windows.Forms.Label()
        Me.RadSQLUser = New System.Windows.Forms.RadioButton()
        Me.RadWindow = New System.Windows.Forms.RadioButton()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TxtDataBaseName = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TxtSQLPath = New System.Windows.Forms.TextBox()
        Me.ButTestConnectSQL = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.OpenDlg = New System.Windows.Forms.OpenFileDialog()
        Me.Psbar = New System.Windows.Forms.ProgressBar()
        Me.LblTip = New System.Windows.Forms.Label()
        Me.TxtLog = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButConnect
        '
        Me.ButConnect.Location = New System.Drawing.Point(165, 118)
        Me.ButConnect.Name = "ButConnect"
        Me.ButConnect.Size = New System.Drawing.Size(104, 29)
        Me.ButConnect.TabIndex = 0
        Me.ButConnect.Text = "测试数据库"
        Me.ButConnect.UseVisualStyleBackColor = True
        '
        'BuTransform
        '
        Me.BuTransform.Location = New System.Drawing.Point(393, 222)
        Me.BuTransform.Name = "BuTransform"
        Me.BuTransform.Size = New System.Drawing.Size(146, 35)
        Me.BuTransform.TabIndex = 1
        Me.BuTransform.Text = "转换"
        Me.BuTransform.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ButSelectAccess)
        Me.GroupBox1.Controls.Add(Me.TxtAccessPath)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.ButConnect)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(285, 163)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "数据源"
        '
        'ButSelectAccess
        '
        Me.ButSelectAccess.Location = New System.Drawing.Point(25, 118)
        Me.ButSelectAccess.Name = "ButSelectAccess"
        Me.ButSelectAccess.Size = New System.Drawing.Size(118, 29)
        Me.ButSelectAccess.TabIndex = 4
        Me.ButSelectAccess.Text = "选择数据库"
        Me.ButSelectAccess.UseVisualStyleBackColor = True
        '
        'TxtAccessPath
        '
        Me.TxtAccessPath.Location = New System.Drawing.Point(103, 52)
        Me.TxtAccessPath.Multiline = True
        Me.TxtAccessPath.Name = "TxtAccessPath"
        Me.TxtAccessPath.ReadOnly = True
        Me.TxtAccessPath.Size = New System.Drawing.Size(176, 60)
        Me.TxtAccessPath.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 52)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 12)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "数据库路径："
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(102, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "ACCESS"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "数据库类型："
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.TxtDBPassword)
        Me.GroupBox2.Controls.Add(Me.LblDBPassword)
        Me.GroupBox2.Controls.Add(Me.TxtDBUser)
        Me.GroupBox2.Controls.Add(Me.LblDBUser)
        Me.GroupBox2.Controls.Add(Me.RadSQLUser)
        Me.GroupBox2.Controls.Add(Me.RadWindow)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.TxtDataBaseName)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.TxtSQLPath)
        Me.GroupBox2.Controls.Add(Me.ButTestConnectSQL)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Location = New System.Drawing.Point(332, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(598, 163)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "目标数据库"
        '
        'TxtDBPassword
        '
        Me.TxtDBPassword.Location = New System.Drawing.Point(374, 76)
        Me.TxtDBPassword.Name = "TxtDBPassword"
        Me.TxtDBPassword.Size = New System.Drawing.Size(166, 21)
        Me.TxtDBPassword.TabIndex = 15
        Me.TxtDBPassword.Text = "123"
        '
        'LblDBPassword
        '
        Me.LblDBPassword.AutoSize = True
        Me.LblDBPassword.Location = New System.Drawing.Point(291, 80)
        Me.LblDBPassword.Name = "LblDBPassword"
        Me.LblDBPassword.Size = New System.Drawing.Size(77, 12)
        Me.LblDBPassword.TabIndex = 14
        Me.LblDBPassword.Text = "数据库密码："
        '
        'TxtDBUser
        '
        Me.TxtDBUser.Location = New System.Drawing.Point(373, 49)
        Me.TxtDBUser.Name = "TxtDBUser"
        Me.TxtDBUser.Size = New System.Drawing.Size(166, 21)
        Me.TxtDBUser.TabIndex = 13
        Me.TxtDBUser.Text = "Admin"
        '
        'LblDBUser
        '
        Me.LblDBUser.AutoSize = True
        Me.LblDBUser.Location = New System.Drawing.Point(291, 53)
        Me.LblDBUser.Name = "LblDBUser"
        Me.LblDBUser.Size = New System.Drawing.Size(77, 12)
        Me.LblDBUser.TabIndex = 12
        Me.LblDBUser.Text = "数据库用户："
        '
        'RadSQLUser
        '
        Me.RadSQLUser.AutoSize = True
        Me.RadSQLUser.Checked = True
        Me.RadSQLUser.Location = New System.Drawing.Point(493, 25)
        Me.RadSQLUser.Name = "RadSQLUser"
        Me.RadSQLUser.Size = New System.Drawing.Size(95, 16)
        Me.RadSQLUser.TabIndex = 11
        Me.RadSQLUser.TabStop = True
        Me.RadSQLUser.Text = "用户密码验证"
        Me.RadSQLUser.UseVisualStyleBackColor = True
        '
        'RadWindow
        '
        Me.RadWindow.AutoSize = True
        Me.RadWindow.Location = New System.Drawing.Point(374, 25)
        Me.RadWindow.Name = "RadWindow"
        Me.RadWindow.Size = New System.Drawing.Size(113, 16)
        Me.RadWindow.TabIndex = 10
        Me.RadWindow.Text = "Windows身份验证"
        Me.RadWindow.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(291, 27)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(77, 12)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "数据库类型："
        '
        'TxtDataBaseName
        '
        Me.TxtDataBaseName.Location = New System.Drawing.Point(104, 76)
        Me.TxtDataBaseName.Name = "TxtDataBaseName"
        Me.TxtDataBaseName.Size = New System.Drawing.Size(166, 21)
        Me.TxtDataBaseName.TabIndex = 7
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(21, 80)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(77, 12)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "数据库名称："
        '
        'TxtSQLPath
        '
        Me.TxtSQLPath.Location = New System.Drawing.Point(103, 49)
        Me.TxtSQLPath.Name = "TxtSQLPath"
        Me.TxtSQLPath.Size = New System.Drawing.Size(166, 21)
        Me.TxtSQLPath.TabIndex = 5
        Me.TxtSQLPath.Text = "127.0.0.1,1433"
        '
        'ButTestConnectSQL
        '
        Me.ButTestConnectSQL.Location = New System.Drawing.Point(240, 118)
        Me.ButTestConnectSQL.Name = "ButTestConnectSQL"
        Me.ButTestConnectSQL.Size = New System.Drawing.Size(118, 29)
        Me.ButTestConnectSQL.TabIndex = 4
        Me.ButTestConnectSQL.Text = "测试数据库"
        Me.ButTestConnectSQL.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 53)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 12)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "数据库地址："
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(102, 27)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 12)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "SQL Server"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(20, 27)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(77, 12)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "数据库类型："
        '
        'OpenDlg
        '
        Me.OpenDlg.FileName = "OpenFileDialog1"
        '
        'Psbar
        '
        Me.Psbar.Location = New System.Drawing.Point(12, 181)
        Me.Psbar.Name = "Psbar"
        Me.Psbar.Size = New System.Drawing.Size(918, 19)
        Me.Psbar.TabIndex = 4
        '
        'LblTip
        '
        Me.LblTip.AutoSize = True
        Me.LblTip.Location = New System.Drawing.Point(10, 209)
        Me.LblTip.Name = "LblTip"
        Me.LblTip.Size = New System.Drawing.Size(29, 12)
        Me.LblTip.TabIndex = 5
        Me.LblTip.Text = "待机"
        '
        'TxtLog
        '
        Me.TxtLog.Location = New System.Drawing.Point(12, 263)
        Me.TxtLog.Multiline = True
        Me.TxtLog.Name = "TxtLog"
        Me.TxtLog.ReadOnly = True
        Me.TxtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtLog.Size = New System.Drawing.Size(925, 350)
        Me.TxtLog.TabIndex = 6
        '
        'FrmDB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(939, 625)
        Me.Controls.Add(Me.TxtLog)
        Me.Controls.Add(Me.LblTip)
        Me.Controls.Add(Me.Psbar)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BuTransform)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmDB"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "数据迁移工具 v6.80 2018年1月6日"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButConnect As System.Windows.Forms.Button
    Friend WithEvents BuTransform As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ButSelectAccess As System.Windows.Forms.Button
    Friend WithEvents TxtAccessPath As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TxtDataBaseName As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TxtSQLPath As System.Windows.Forms.TextBox
    Friend WithEvents ButTestConnectSQL As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TxtDBPassword As System.Windows.Forms.TextBox
    Friend WithEvents LblDBPassword As System.Windows.Forms.Label
    Friend WithEvents TxtDBUser As System.Windows.Forms.TextBox
    Friend WithEvents LblDBUser As System.Windows.Forms.Label
    Friend WithEvents RadSQLUser As System.Windows.Forms.RadioButton
    Friend WithEvents RadWindow As System.Windows.Forms.RadioButton
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents OpenDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Psbar As System.Windows.Forms.ProgressBar
    Friend WithEvents LblTip As System.Windows.Forms.Label
    Friend WithEvents TxtLog As System.Windows.Forms.TextBox

End Class
