<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmUpload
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
        Me.ButLogin = New System.Windows.Forms.Button()
        Me.ButAddHouse = New System.Windows.Forms.Button()
        Me.ButEditHouse = New System.Windows.Forms.Button()
        Me.ButDeleteHouse = New System.Windows.Forms.Button()
        Me.TxtLog = New System.Windows.Forms.TextBox()
        Me.butDeletePeople = New System.Windows.Forms.Button()
        Me.butEditPeople = New System.Windows.Forms.Button()
        Me.butAddPeople = New System.Windows.Forms.Button()
        Me.butDeleteCard = New System.Windows.Forms.Button()
        Me.butEditCard = New System.Windows.Forms.Button()
        Me.butAddCard = New System.Windows.Forms.Button()
        Me.butCardRecord = New System.Windows.Forms.Button()
        Me.ButUploadImage = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ButLogin
        '
        Me.ButLogin.Location = New System.Drawing.Point(12, 12)
        Me.ButLogin.Name = "ButLogin"
        Me.ButLogin.Size = New System.Drawing.Size(138, 40)
        Me.ButLogin.TabIndex = 0
        Me.ButLogin.Text = "登录"
        Me.ButLogin.UseVisualStyleBackColor = True
        '
        'ButAddHouse
        '
        Me.ButAddHouse.Location = New System.Drawing.Point(12, 58)
        Me.ButAddHouse.Name = "ButAddHouse"
        Me.ButAddHouse.Size = New System.Drawing.Size(138, 40)
        Me.ButAddHouse.TabIndex = 1
        Me.ButAddHouse.Text = "新增房屋"
        Me.ButAddHouse.UseVisualStyleBackColor = True
        '
        'ButEditHouse
        '
        Me.ButEditHouse.Location = New System.Drawing.Point(156, 58)
        Me.ButEditHouse.Name = "ButEditHouse"
        Me.ButEditHouse.Size = New System.Drawing.Size(138, 40)
        Me.ButEditHouse.TabIndex = 2
        Me.ButEditHouse.Text = "修改房屋"
        Me.ButEditHouse.UseVisualStyleBackColor = True
        '
        'ButDeleteHouse
        '
        Me.ButDeleteHouse.Location = New System.Drawing.Point(300, 58)
        Me.ButDeleteHouse.Name = "ButDeleteHouse"
        Me.ButDeleteHouse.Size = New System.Drawing.Size(138, 40)
        Me.ButDeleteHouse.TabIndex = 3
        Me.ButDeleteHouse.Text = "删除房屋"
        Me.ButDeleteHouse.UseVisualStyleBackColor = True
        '
        'TxtLog
        '
        Me.TxtLog.Location = New System.Drawing.Point(3, 245)
        Me.TxtLog.MaxLength = 0
        Me.TxtLog.Multiline = True
        Me.TxtLog.Name = "TxtLog"
        Me.TxtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtLog.Size = New System.Drawing.Size(788, 435)
        Me.TxtLog.TabIndex = 4
        Me.TxtLog.WordWrap = False
        '
        'butDeletePeople
        '
        Me.butDeletePeople.Location = New System.Drawing.Point(300, 104)
        Me.butDeletePeople.Name = "butDeletePeople"
        Me.butDeletePeople.Size = New System.Drawing.Size(138, 40)
        Me.butDeletePeople.TabIndex = 7
        Me.butDeletePeople.Text = "删除人员"
        Me.butDeletePeople.UseVisualStyleBackColor = True
        '
        'butEditPeople
        '
        Me.butEditPeople.Location = New System.Drawing.Point(156, 104)
        Me.butEditPeople.Name = "butEditPeople"
        Me.butEditPeople.Size = New System.Drawing.Size(138, 40)
        Me.butEditPeople.TabIndex = 6
        Me.butEditPeople.Text = "修改人员"
        Me.butEditPeople.UseVisualStyleBackColor = True
        '
        'butAddPeople
        '
        Me.butAddPeople.Location = New System.Drawing.Point(12, 104)
        Me.butAddPeople.Name = "butAddPeople"
        Me.butAddPeople.Size = New System.Drawing.Size(138, 40)
        Me.butAddPeople.TabIndex = 5
        Me.butAddPeople.Text = "新增人员"
        Me.butAddPeople.UseVisualStyleBackColor = True
        '
        'butDeleteCard
        '
        Me.butDeleteCard.Location = New System.Drawing.Point(300, 150)
        Me.butDeleteCard.Name = "butDeleteCard"
        Me.butDeleteCard.Size = New System.Drawing.Size(138, 40)
        Me.butDeleteCard.TabIndex = 10
        Me.butDeleteCard.Text = "删除门卡"
        Me.butDeleteCard.UseVisualStyleBackColor = True
        '
        'butEditCard
        '
        Me.butEditCard.Location = New System.Drawing.Point(156, 150)
        Me.butEditCard.Name = "butEditCard"
        Me.butEditCard.Size = New System.Drawing.Size(138, 40)
        Me.butEditCard.TabIndex = 9
        Me.butEditCard.Text = "修改门卡"
        Me.butEditCard.UseVisualStyleBackColor = True
        '
        'butAddCard
        '
        Me.butAddCard.Location = New System.Drawing.Point(12, 150)
        Me.butAddCard.Name = "butAddCard"
        Me.butAddCard.Size = New System.Drawing.Size(138, 40)
        Me.butAddCard.TabIndex = 8
        Me.butAddCard.Text = "新增门卡"
        Me.butAddCard.UseVisualStyleBackColor = True
        '
        'butCardRecord
        '
        Me.butCardRecord.Location = New System.Drawing.Point(512, 58)
        Me.butCardRecord.Name = "butCardRecord"
        Me.butCardRecord.Size = New System.Drawing.Size(138, 40)
        Me.butCardRecord.TabIndex = 11
        Me.butCardRecord.Text = "新增出入记录"
        Me.butCardRecord.UseVisualStyleBackColor = True
        '
        'ButUploadImage
        '
        Me.ButUploadImage.Location = New System.Drawing.Point(512, 104)
        Me.ButUploadImage.Name = "ButUploadImage"
        Me.ButUploadImage.Size = New System.Drawing.Size(138, 40)
        Me.ButUploadImage.TabIndex = 12
        Me.ButUploadImage.Text = "上传记录照片"
        Me.ButUploadImage.UseVisualStyleBackColor = True
        '
        'FrmUpload
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(803, 692)
        Me.Controls.Add(Me.ButUploadImage)
        Me.Controls.Add(Me.butCardRecord)
        Me.Controls.Add(Me.butDeleteCard)
        Me.Controls.Add(Me.butEditCard)
        Me.Controls.Add(Me.butAddCard)
        Me.Controls.Add(Me.butDeletePeople)
        Me.Controls.Add(Me.butEditPeople)
        Me.Controls.Add(Me.butAddPeople)
        Me.Controls.Add(Me.TxtLog)
        Me.Controls.Add(Me.ButDeleteHouse)
        Me.Controls.Add(Me.ButEditHouse)
        Me.Controls.Add(Me.ButAddHouse)
        Me.Controls.Add(Me.ButLogin)
        Me.Name = "FrmUpload"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButLogin As System.Windows.Forms.Button
    Friend WithEvents ButAddHouse As System.Windows.Forms.Button
    Friend WithEvents ButEditHouse As System.Windows.Forms.Button
    Friend WithEvents ButDeleteHouse As System.Windows.Forms.Button
    Friend WithEvents TxtLog As System.Windows.Forms.TextBox
    Friend WithEvents butDeletePeople As System.Windows.Forms.Button
    Friend WithEvents butEditPeople As System.Windows.Forms.Button
    Friend WithEvents butAddPeople As System.Windows.Forms.Button
    Friend WithEvents butDeleteCard As System.Windows.Forms.Button
    Friend WithEvents butEditCard As System.Windows.Forms.Button
    Friend WithEvents butAddCard As System.Windows.Forms.Button
    Friend WithEvents butCardRecord As System.Windows.Forms.Button
    Friend WithEvents ButUploadImage As System.Windows.Forms.Button

End Class
