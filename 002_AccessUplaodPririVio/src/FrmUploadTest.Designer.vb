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
        Me.ButPOSTPeople = New System.Windows.Forms.Button()
        Me.ButPOSTWorkGroup = New System.Windows.Forms.Button()
        Me.ButPOSTPeopleGroup = New System.Windows.Forms.Button()
        Me.ButPOSTCardRecord = New System.Windows.Forms.Button()
        Me.TxtLog = New System.Windows.Forms.TextBox()
        Me.butUploadPeopleFile = New System.Windows.Forms.Button()
        Me.ButPOSTPeopleDelete = New System.Windows.Forms.Button()
        Me.ButPOSTWorkGroupDelete = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ButPOSTPeople
        '
        Me.ButPOSTPeople.Location = New System.Drawing.Point(229, 12)
        Me.ButPOSTPeople.Name = "ButPOSTPeople"
        Me.ButPOSTPeople.Size = New System.Drawing.Size(180, 42)
        Me.ButPOSTPeople.TabIndex = 0
        Me.ButPOSTPeople.Text = "上传现场人员基本信息"
        Me.ButPOSTPeople.UseVisualStyleBackColor = True
        '
        'ButPOSTWorkGroup
        '
        Me.ButPOSTWorkGroup.Location = New System.Drawing.Point(32, 12)
        Me.ButPOSTWorkGroup.Name = "ButPOSTWorkGroup"
        Me.ButPOSTWorkGroup.Size = New System.Drawing.Size(180, 42)
        Me.ButPOSTWorkGroup.TabIndex = 1
        Me.ButPOSTWorkGroup.Text = "上传班组入场信息"
        Me.ButPOSTWorkGroup.UseVisualStyleBackColor = True
        '
        'ButPOSTPeopleGroup
        '
        Me.ButPOSTPeopleGroup.Location = New System.Drawing.Point(601, 12)
        Me.ButPOSTPeopleGroup.Name = "ButPOSTPeopleGroup"
        Me.ButPOSTPeopleGroup.Size = New System.Drawing.Size(180, 42)
        Me.ButPOSTPeopleGroup.TabIndex = 2
        Me.ButPOSTPeopleGroup.Text = "上传人员入场信息"
        Me.ButPOSTPeopleGroup.UseVisualStyleBackColor = True
        '
        'ButPOSTCardRecord
        '
        Me.ButPOSTCardRecord.Location = New System.Drawing.Point(32, 122)
        Me.ButPOSTCardRecord.Name = "ButPOSTCardRecord"
        Me.ButPOSTCardRecord.Size = New System.Drawing.Size(180, 42)
        Me.ButPOSTCardRecord.TabIndex = 3
        Me.ButPOSTCardRecord.Text = "上传人员出入刷卡记录"
        Me.ButPOSTCardRecord.UseVisualStyleBackColor = True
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
        'butUploadPeopleFile
        '
        Me.butUploadPeopleFile.Location = New System.Drawing.Point(415, 12)
        Me.butUploadPeopleFile.Name = "butUploadPeopleFile"
        Me.butUploadPeopleFile.Size = New System.Drawing.Size(180, 42)
        Me.butUploadPeopleFile.TabIndex = 5
        Me.butUploadPeopleFile.Text = "上传人员头像照片"
        Me.butUploadPeopleFile.UseVisualStyleBackColor = True
        '
        'ButPOSTPeopleDelete
        '
        Me.ButPOSTPeopleDelete.Location = New System.Drawing.Point(601, 60)
        Me.ButPOSTPeopleDelete.Name = "ButPOSTPeopleDelete"
        Me.ButPOSTPeopleDelete.Size = New System.Drawing.Size(180, 42)
        Me.ButPOSTPeopleDelete.TabIndex = 6
        Me.ButPOSTPeopleDelete.Text = "上传人员离场记录"
        Me.ButPOSTPeopleDelete.UseVisualStyleBackColor = True
        '
        'ButPOSTWorkGroupDelete
        '
        Me.ButPOSTWorkGroupDelete.Location = New System.Drawing.Point(32, 60)
        Me.ButPOSTWorkGroupDelete.Name = "ButPOSTWorkGroupDelete"
        Me.ButPOSTWorkGroupDelete.Size = New System.Drawing.Size(180, 42)
        Me.ButPOSTWorkGroupDelete.TabIndex = 7
        Me.ButPOSTWorkGroupDelete.Text = "上传班组离场记录"
        Me.ButPOSTWorkGroupDelete.UseVisualStyleBackColor = True
        '
        'FrmUploadTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(885, 485)
        Me.Controls.Add(Me.ButPOSTWorkGroupDelete)
        Me.Controls.Add(Me.ButPOSTPeopleDelete)
        Me.Controls.Add(Me.butUploadPeopleFile)
        Me.Controls.Add(Me.TxtLog)
        Me.Controls.Add(Me.ButPOSTCardRecord)
        Me.Controls.Add(Me.ButPOSTPeopleGroup)
        Me.Controls.Add(Me.ButPOSTWorkGroup)
        Me.Controls.Add(Me.ButPOSTPeople)
        Me.Name = "FrmUploadTest"
        Me.Text = "FrmUploadTest"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButPOSTPeople As System.Windows.Forms.Button
    Friend WithEvents ButPOSTWorkGroup As System.Windows.Forms.Button
    Friend WithEvents ButPOSTPeopleGroup As System.Windows.Forms.Button
    Friend WithEvents ButPOSTCardRecord As System.Windows.Forms.Button
    Friend WithEvents TxtLog As System.Windows.Forms.TextBox
    Friend WithEvents butUploadPeopleFile As System.Windows.Forms.Button
    Friend WithEvents ButPOSTPeopleDelete As System.Windows.Forms.Button
    Friend WithEvents ButPOSTWorkGroupDelete As System.Windows.Forms.Button

End Class
