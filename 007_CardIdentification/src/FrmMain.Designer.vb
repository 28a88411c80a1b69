<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSN = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.butSet = New System.Windows.Forms.Button()
        Me.lblWorkStatus = New System.Windows.Forms.Label()
        Me.LblTip = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(38, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "控制器SN："
        '
        'txtSN
        '
        Me.txtSN.Location = New System.Drawing.Point(109, 17)
        Me.txtSN.Name = "txtSN"
        Me.txtSN.ReadOnly = True
        Me.txtSN.Size = New System.Drawing.Size(200, 21)
        Me.txtSN.TabIndex = 1
        Me.txtSN.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(38, 77)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "工作状态："
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(38, 49)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 12)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "控卡状态："
        '
        'butSet
        '
        Me.butSet.Location = New System.Drawing.Point(94, 104)
        Me.butSet.Name = "butSet"
        Me.butSet.Size = New System.Drawing.Size(149, 23)
        Me.butSet.TabIndex = 6
        Me.butSet.Text = "控卡"
        Me.butSet.UseVisualStyleBackColor = True
        '
        'lblWorkStatus
        '
        Me.lblWorkStatus.BackColor = System.Drawing.Color.White
        Me.lblWorkStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblWorkStatus.Location = New System.Drawing.Point(109, 45)
        Me.lblWorkStatus.Name = "lblWorkStatus"
        Me.lblWorkStatus.Size = New System.Drawing.Size(200, 21)
        Me.lblWorkStatus.TabIndex = 9
        Me.lblWorkStatus.Text = "status"
        Me.lblWorkStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblTip
        '
        Me.LblTip.BackColor = System.Drawing.Color.White
        Me.LblTip.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblTip.Location = New System.Drawing.Point(109, 73)
        Me.LblTip.Name = "LblTip"
        Me.LblTip.Size = New System.Drawing.Size(200, 21)
        Me.LblTip.TabIndex = 10
        Me.LblTip.Text = "status"
        Me.LblTip.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(337, 139)
        Me.Controls.Add(Me.LblTip)
        Me.Controls.Add(Me.lblWorkStatus)
        Me.Controls.Add(Me.butSet)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtSN)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "控制器控卡管理软件 v1.7"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSN As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents butSet As System.Windows.Forms.Button
    Friend WithEvents lblWorkStatus As System.Windows.Forms.Label
    Friend WithEvents LblTip As System.Windows.Forms.Label

End Class
