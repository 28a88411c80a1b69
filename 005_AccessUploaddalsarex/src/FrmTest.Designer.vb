<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmTest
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
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.butDelteEmpl = New System.Windows.Forms.Button()
        Me.ButEmplReg = New System.Windows.Forms.Button()
        Me.ButDoorRegister = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ButGetAddrList = New System.Windows.Forms.Button()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.dgvAddr = New System.Windows.Forms.DataGridView()
        Me.coldzbmsqm = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colxxdz = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.collb = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.butUploadCardRecord = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        CType(Me.dgvAddr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(877, 719)
        Me.TabControl1.TabIndex = 1
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.butUploadCardRecord)
        Me.TabPage2.Controls.Add(Me.butDelteEmpl)
        Me.TabPage2.Controls.Add(Me.ButEmplReg)
        Me.TabPage2.Controls.Add(Me.ButDoorRegister)
        Me.TabPage2.Controls.Add(Me.Button1)
        Me.TabPage2.Controls.Add(Me.ButGetAddrList)
        Me.TabPage2.Controls.Add(Me.txtLog)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(869, 693)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "命令交互"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'butDelteEmpl
        '
        Me.butDelteEmpl.Location = New System.Drawing.Point(458, 6)
        Me.butDelteEmpl.Name = "butDelteEmpl"
        Me.butDelteEmpl.Size = New System.Drawing.Size(131, 42)
        Me.butDelteEmpl.TabIndex = 7
        Me.butDelteEmpl.Text = "注销人员"
        Me.butDelteEmpl.UseVisualStyleBackColor = True
        '
        'ButEmplReg
        '
        Me.ButEmplReg.Location = New System.Drawing.Point(321, 6)
        Me.ButEmplReg.Name = "ButEmplReg"
        Me.ButEmplReg.Size = New System.Drawing.Size(131, 42)
        Me.ButEmplReg.TabIndex = 6
        Me.ButEmplReg.Text = "登记人员"
        Me.ButEmplReg.UseVisualStyleBackColor = True
        '
        'ButDoorRegister
        '
        Me.ButDoorRegister.Location = New System.Drawing.Point(184, 6)
        Me.ButDoorRegister.Name = "ButDoorRegister"
        Me.ButDoorRegister.Size = New System.Drawing.Size(131, 42)
        Me.ButDoorRegister.TabIndex = 5
        Me.ButDoorRegister.Text = "登记门禁设备"
        Me.ButDoorRegister.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(738, 94)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(111, 22)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "xml序列化"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ButGetAddrList
        '
        Me.ButGetAddrList.Location = New System.Drawing.Point(6, 6)
        Me.ButGetAddrList.Name = "ButGetAddrList"
        Me.ButGetAddrList.Size = New System.Drawing.Size(172, 42)
        Me.ButGetAddrList.TabIndex = 3
        Me.ButGetAddrList.Text = "获取门禁系统地址列表"
        Me.ButGetAddrList.UseVisualStyleBackColor = True
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(9, 122)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(852, 563)
        Me.txtLog.TabIndex = 0
        Me.txtLog.WordWrap = False
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.dgvAddr)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(869, 693)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "门禁系统地址列表"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'dgvAddr
        '
        Me.dgvAddr.AllowUserToAddRows = False
        Me.dgvAddr.AllowUserToDeleteRows = False
        Me.dgvAddr.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAddr.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.coldzbmsqm, Me.colxxdz, Me.collb})
        Me.dgvAddr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvAddr.Location = New System.Drawing.Point(3, 3)
        Me.dgvAddr.Name = "dgvAddr"
        Me.dgvAddr.ReadOnly = True
        Me.dgvAddr.RowTemplate.Height = 23
        Me.dgvAddr.Size = New System.Drawing.Size(863, 687)
        Me.dgvAddr.TabIndex = 3
        '
        'coldzbmsqm
        '
        Me.coldzbmsqm.HeaderText = "地址授权码"
        Me.coldzbmsqm.Name = "coldzbmsqm"
        Me.coldzbmsqm.ReadOnly = True
        Me.coldzbmsqm.Width = 200
        '
        'colxxdz
        '
        Me.colxxdz.HeaderText = "详细地址"
        Me.colxxdz.Name = "colxxdz"
        Me.colxxdz.ReadOnly = True
        Me.colxxdz.Width = 400
        '
        'collb
        '
        Me.collb.HeaderText = "地址类别"
        Me.collb.Name = "collb"
        Me.collb.ReadOnly = True
        Me.collb.Width = 150
        '
        'butUploadCardRecord
        '
        Me.butUploadCardRecord.Location = New System.Drawing.Point(595, 6)
        Me.butUploadCardRecord.Name = "butUploadCardRecord"
        Me.butUploadCardRecord.Size = New System.Drawing.Size(172, 42)
        Me.butUploadCardRecord.TabIndex = 8
        Me.butUploadCardRecord.Text = "上传出入记录"
        Me.butUploadCardRecord.UseVisualStyleBackColor = True
        '
        'FrmTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(877, 719)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "FrmTest"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FrmTest"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        CType(Me.dgvAddr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents ButGetAddrList As System.Windows.Forms.Button
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents dgvAddr As System.Windows.Forms.DataGridView
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents coldzbmsqm As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colxxdz As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents collb As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ButDoorRegister As System.Windows.Forms.Button
    Friend WithEvents ButEmplReg As System.Windows.Forms.Button
    Friend WithEvents butDelteEmpl As System.Windows.Forms.Button
    Friend WithEvents butUploadCardRecord As System.Windows.Forms.Button
End Class
