<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmUploadTest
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
        Me.ButCheckWebMD5 = New System.Windows.Forms.Button()
        Me.TxtLog = New System.Windows.Forms.TextBox()
        Me.ButGetBaseDataTable = New System.Windows.Forms.Button()
        Me.ButUploadPeople = New System.Windows.Forms.Button()
        Me.butUploadWorkRecord = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ButCheckWebMD5
        '
        Me.ButCheckWebMD5.Location = New System.Drawing.Point(32, 12)
        Me.ButCheckWebMD5.Name = "ButCheckWebMD5"
        Me.ButCheckWebMD5.Size = New System.Drawing.Size(127, 42)
        Me.ButCheckWebMD5.TabIndex = 1
        Me.ButCheckWebMD5.Text = "获取实名制对接状态"
        Me.ButCheckWebMD5.UseVisualStyleBackColor = True
        '
        'TxtLog
        '
        Me.TxtLog.Location = New System.Drawing.Point(32, 190)
        Me.TxtLog.MaxLength = 0
        Me.TxtLog.Multiline = True
        Me.TxtLog.Name = "TxtLog"
        Me.TxtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TxtLog.Size = New System.Drawing.Size(841, 283)
        Me.TxtLog.TabIndex = 4
        Me.TxtLog.WordWrap = False
        '
        'ButGetBaseDataTable
        '
        Me.ButGetBaseDataTable.Location = New System.Drawing.Point(165, 12)
        Me.ButGetBaseDataTable.Name = "ButGetBaseDataTable"
        Me.ButGetBaseDataTable.Size = New System.Drawing.Size(127, 42)
        Me.ButGetBaseDataTable.TabIndex = 5
        Me.ButGetBaseDataTable.Text = "获取基础数据字典"
        Me.ButGetBaseDataTable.UseVisualStyleBackColor = True
        '
        'ButUploadPeople
        '
        Me.ButUploadPeople.Location = New System.Drawing.Point(298, 12)
        Me.ButUploadPeople.Name = "ButUploadPeople"
        Me.ButUploadPeople.Size = New System.Drawing.Size(127, 42)
        Me.ButUploadPeople.TabIndex = 6
        Me.ButUploadPeople.Text = "上传人员信息"
        Me.ButUploadPeople.UseVisualStyleBackColor = True
        '
        'butUploadWorkRecord
        '
        Me.butUploadWorkRecord.Location = New System.Drawing.Point(431, 12)
        Me.butUploadWorkRecord.Name = "butUploadWorkRecord"
        Me.butUploadWorkRecord.Size = New System.Drawing.Size(133, 42)
        Me.butUploadWorkRecord.TabIndex = 7
        Me.butUploadWorkRecord.Text = "上传刷卡记录"
        Me.butUploadWorkRecord.UseVisualStyleBackColor = True
        '
        'FrmUploadTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(885, 485)
        Me.Controls.Add(Me.butUploadWorkRecord)
        Me.Controls.Add(Me.ButUploadPeople)
        Me.Controls.Add(Me.ButGetBaseDataTable)
        Me.Controls.Add(Me.TxtLog)
        Me.Controls.Add(Me.ButCheckWebMD5)
        Me.Name = "FrmUploadTest"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "深圳市住房和建设局云平台"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButCheckWebMD5 As System.Windows.Forms.Button
    Friend WithEvents TxtLog As System.Windows.Forms.TextBox
    Friend WithEvents ButGetBaseDataTable As System.Windows.Forms.Button
    Friend WithEvents ButUploadPeople As System.Windows.Forms.Button
    Friend WithEvents butUploadWorkRecord As System.Windows.Forms.Button

End Class
