<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmEdit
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmEdit))
        Me.stcPanel = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel2 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.lblReaderType = New DevComponents.DotNetBar.LabelX()
        Me.butStop = New DevComponents.DotNetBar.ButtonX()
        Me.prStep = New DevComponents.DotNetBar.Controls.ProgressBarX()
        Me.txtCardCount = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.butExit1 = New DevComponents.DotNetBar.ButtonX()
        Me.butDecode = New DevComponents.DotNetBar.ButtonX()
        Me.ButEncode = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        Me.lblStatus = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.txtSecretkey = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LblSecretkey = New DevComponents.DotNetBar.LabelX()
        Me.stbEncrypt = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel1 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.butExit = New DevComponents.DotNetBar.ButtonX()
        Me.butSave = New DevComponents.DotNetBar.ButtonX()
        Me.sgSection = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.stbICPassword = New DevComponents.DotNetBar.SuperTabItem()
        CType(Me.stcPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stcPanel.SuspendLayout()
        Me.SuperTabControlPanel2.SuspendLayout()
        Me.SuperTabControlPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'stcPanel
        '
        '
        '
        '
        Me.stcPanel.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.stcPanel.ControlBox.MenuBox.Name = ""
        Me.stcPanel.ControlBox.Name = ""
        Me.stcPanel.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stcPanel.ControlBox.MenuBox, Me.stcPanel.ControlBox.CloseBox})
        Me.stcPanel.Controls.Add(Me.SuperTabControlPanel1)
        Me.stcPanel.Controls.Add(Me.SuperTabControlPanel2)
        Me.stcPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.stcPanel.Location = New System.Drawing.Point(0, 0)
        Me.stcPanel.Name = "stcPanel"
        Me.stcPanel.ReorderTabsEnabled = True
        Me.stcPanel.SelectedTabFont = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Bold)
        Me.stcPanel.SelectedTabIndex = 1
        Me.stcPanel.Size = New System.Drawing.Size(515, 460)
        Me.stcPanel.TabFont = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.stcPanel.TabIndex = 0
        Me.stcPanel.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stbICPassword, Me.stbEncrypt})
        Me.stcPanel.Text = "SuperTabControl1"
        '
        'SuperTabControlPanel2
        '
        Me.SuperTabControlPanel2.Controls.Add(Me.lblReaderType)
        Me.SuperTabControlPanel2.Controls.Add(Me.butStop)
        Me.SuperTabControlPanel2.Controls.Add(Me.prStep)
        Me.SuperTabControlPanel2.Controls.Add(Me.txtCardCount)
        Me.SuperTabControlPanel2.Controls.Add(Me.butExit1)
        Me.SuperTabControlPanel2.Controls.Add(Me.butDecode)
        Me.SuperTabControlPanel2.Controls.Add(Me.ButEncode)
        Me.SuperTabControlPanel2.Controls.Add(Me.LabelX5)
        Me.SuperTabControlPanel2.Controls.Add(Me.lblStatus)
        Me.SuperTabControlPanel2.Controls.Add(Me.LabelX2)
        Me.SuperTabControlPanel2.Controls.Add(Me.LabelX1)
        Me.SuperTabControlPanel2.Controls.Add(Me.txtSecretkey)
        Me.SuperTabControlPanel2.Controls.Add(Me.LblSecretkey)
        Me.SuperTabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel2.Location = New System.Drawing.Point(0, 0)
        Me.SuperTabControlPanel2.Name = "SuperTabControlPanel2"
        Me.SuperTabControlPanel2.Size = New System.Drawing.Size(515, 460)
        Me.SuperTabControlPanel2.TabIndex = 0
        Me.SuperTabControlPanel2.TabItem = Me.stbEncrypt
        '
        'lblReaderType
        '
        Me.lblReaderType.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblReaderType.BackgroundStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblReaderType.BackgroundStyle.BorderBottomColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.lblReaderType.BackgroundStyle.BorderBottomWidth = 1
        Me.lblReaderType.BackgroundStyle.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.lblReaderType.BackgroundStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblReaderType.BackgroundStyle.BorderLeftColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.lblReaderType.BackgroundStyle.BorderLeftWidth = 1
        Me.lblReaderType.BackgroundStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblReaderType.BackgroundStyle.BorderRightWidth = 1
        Me.lblReaderType.BackgroundStyle.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblReaderType.BackgroundStyle.BorderTopWidth = 1
        Me.lblReaderType.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblReaderType.Location = New System.Drawing.Point(192, 45)
        Me.lblReaderType.Name = "lblReaderType"
        Me.lblReaderType.Size = New System.Drawing.Size(225, 23)
        Me.lblReaderType.TabIndex = 14
        Me.lblReaderType.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'butStop
        '
        Me.butStop.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butStop.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butStop.Location = New System.Drawing.Point(220, 210)
        Me.butStop.Name = "butStop"
        Me.butStop.Size = New System.Drawing.Size(75, 23)
        Me.butStop.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.butStop.TabIndex = 13
        Me.butStop.Text = "停止"
        '
        'prStep
        '
        '
        '
        '
        Me.prStep.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.prStep.Location = New System.Drawing.Point(12, 181)
        Me.prStep.Name = "prStep"
        Me.prStep.Size = New System.Drawing.Size(491, 23)
        Me.prStep.TabIndex = 12
        Me.prStep.Text = "ProgressBarX1"
        '
        'txtCardCount
        '
        '
        '
        '
        Me.txtCardCount.Border.Class = "TextBoxBorder"
        Me.txtCardCount.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtCardCount.Location = New System.Drawing.Point(192, 103)
        Me.txtCardCount.MaxLength = 4
        Me.txtCardCount.Name = "txtCardCount"
        Me.txtCardCount.ReadOnly = True
        Me.txtCardCount.Size = New System.Drawing.Size(225, 21)
        Me.txtCardCount.TabIndex = 11
        '
        'butExit1
        '
        Me.butExit1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butExit1.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butExit1.Location = New System.Drawing.Point(319, 148)
        Me.butExit1.Name = "butExit1"
        Me.butExit1.Size = New System.Drawing.Size(75, 23)
        Me.butExit1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.butExit1.TabIndex = 10
        Me.butExit1.Text = "退出"
        '
        'butDecode
        '
        Me.butDecode.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butDecode.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butDecode.Location = New System.Drawing.Point(220, 148)
        Me.butDecode.Name = "butDecode"
        Me.butDecode.Size = New System.Drawing.Size(75, 23)
        Me.butDecode.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.butDecode.TabIndex = 9
        Me.butDecode.Text = "解密"
        '
        'ButEncode
        '
        Me.ButEncode.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButEncode.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.ButEncode.Location = New System.Drawing.Point(121, 148)
        Me.ButEncode.Name = "ButEncode"
        Me.ButEncode.Size = New System.Drawing.Size(75, 23)
        Me.ButEncode.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButEncode.TabIndex = 8
        Me.ButEncode.Text = "加密"
        '
        'LabelX5
        '
        Me.LabelX5.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX5.Location = New System.Drawing.Point(97, 102)
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.Size = New System.Drawing.Size(95, 23)
        Me.LabelX5.TabIndex = 6
        Me.LabelX5.Text = "已加密数量："
        Me.LabelX5.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblStatus.BackgroundStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblStatus.BackgroundStyle.BorderBottomColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.lblStatus.BackgroundStyle.BorderBottomWidth = 1
        Me.lblStatus.BackgroundStyle.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.lblStatus.BackgroundStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblStatus.BackgroundStyle.BorderLeftColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.lblStatus.BackgroundStyle.BorderLeftWidth = 1
        Me.lblStatus.BackgroundStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblStatus.BackgroundStyle.BorderRightWidth = 1
        Me.lblStatus.BackgroundStyle.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.lblStatus.BackgroundStyle.BorderTopWidth = 1
        Me.lblStatus.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblStatus.Location = New System.Drawing.Point(192, 74)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(225, 23)
        Me.lblStatus.TabIndex = 5
        Me.lblStatus.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'LabelX2
        '
        Me.LabelX2.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(97, 74)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(95, 23)
        Me.LabelX2.TabIndex = 4
        Me.LabelX2.Text = "状态："
        Me.LabelX2.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'LabelX1
        '
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(97, 45)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(95, 23)
        Me.LabelX1.TabIndex = 2
        Me.LabelX1.Text = "发卡器类型："
        Me.LabelX1.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'txtSecretkey
        '
        '
        '
        '
        Me.txtSecretkey.Border.Class = "TextBoxBorder"
        Me.txtSecretkey.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtSecretkey.Location = New System.Drawing.Point(192, 18)
        Me.txtSecretkey.MaxLength = 4
        Me.txtSecretkey.Name = "txtSecretkey"
        Me.txtSecretkey.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSecretkey.Size = New System.Drawing.Size(225, 21)
        Me.txtSecretkey.TabIndex = 1
        '
        'LblSecretkey
        '
        Me.LblSecretkey.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LblSecretkey.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LblSecretkey.Location = New System.Drawing.Point(12, 17)
        Me.LblSecretkey.Name = "LblSecretkey"
        Me.LblSecretkey.Size = New System.Drawing.Size(180, 23)
        Me.LblSecretkey.TabIndex = 0
        Me.LblSecretkey.Text = "（解密时使用）二次加密密码："
        Me.LblSecretkey.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'stbEncrypt
        '
        Me.stbEncrypt.AttachedControl = Me.SuperTabControlPanel2
        Me.stbEncrypt.GlobalItem = False
        Me.stbEncrypt.Name = "stbEncrypt"
        Me.stbEncrypt.Text = "加密/解密"
        '
        'SuperTabControlPanel1
        '
        Me.SuperTabControlPanel1.Controls.Add(Me.Panel1)
        Me.SuperTabControlPanel1.Controls.Add(Me.sgSection)
        Me.SuperTabControlPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel1.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel1.Name = "SuperTabControlPanel1"
        Me.SuperTabControlPanel1.Size = New System.Drawing.Size(515, 432)
        Me.SuperTabControlPanel1.TabIndex = 1
        Me.SuperTabControlPanel1.TabItem = Me.stbICPassword
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.LabelX3)
        Me.Panel1.Controls.Add(Me.butExit)
        Me.Panel1.Controls.Add(Me.butSave)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 401)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(515, 31)
        Me.Panel1.TabIndex = 1
        '
        'LabelX3
        '
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Font = New System.Drawing.Font("宋体", 9.0!)
        Me.LabelX3.Location = New System.Drawing.Point(3, 5)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(342, 23)
        Me.LabelX3.TabIndex = 2
        Me.LabelX3.Text = "一卡通软件或消费软件发卡后，不可再改。"
        '
        'butExit
        '
        Me.butExit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butExit.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butExit.Location = New System.Drawing.Point(432, 4)
        Me.butExit.Name = "butExit"
        Me.butExit.Size = New System.Drawing.Size(75, 23)
        Me.butExit.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.butExit.TabIndex = 1
        Me.butExit.Text = "退出"
        '
        'butSave
        '
        Me.butSave.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butSave.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butSave.Location = New System.Drawing.Point(351, 4)
        Me.butSave.Name = "butSave"
        Me.butSave.Size = New System.Drawing.Size(75, 23)
        Me.butSave.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.butSave.TabIndex = 0
        Me.butSave.Text = "保存"
        '
        'sgSection
        '
        Me.sgSection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sgSection.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        Me.sgSection.Location = New System.Drawing.Point(0, 0)
        Me.sgSection.Name = "sgSection"
        Me.sgSection.Size = New System.Drawing.Size(515, 432)
        Me.sgSection.TabIndex = 0
        '
        'stbICPassword
        '
        Me.stbICPassword.AttachedControl = Me.SuperTabControlPanel1
        Me.stbICPassword.GlobalItem = False
        Me.stbICPassword.Name = "stbICPassword"
        Me.stbICPassword.Text = "IC卡密码表"
        '
        'FrmEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(515, 460)
        Me.Controls.Add(Me.stcPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FrmEdit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IC卡/CPU卡密钥编辑器 ver1.7"
        CType(Me.stcPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.stcPanel.ResumeLayout(False)
        Me.SuperTabControlPanel2.ResumeLayout(False)
        Me.SuperTabControlPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents stcPanel As DevComponents.DotNetBar.SuperTabControl
    Friend WithEvents SuperTabControlPanel1 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents sgSection As DevComponents.DotNetBar.SuperGrid.SuperGridControl
    Friend WithEvents stbICPassword As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents SuperTabControlPanel2 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents stbEncrypt As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents txtSecretkey As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LblSecretkey As DevComponents.DotNetBar.LabelX
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents butExit As DevComponents.DotNetBar.ButtonX
    Friend WithEvents butSave As DevComponents.DotNetBar.ButtonX
    Friend WithEvents butExit1 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents butDecode As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ButEncode As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblStatus As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtCardCount As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents prStep As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents butStop As DevComponents.DotNetBar.ButtonX
    Friend WithEvents lblReaderType As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX

End Class
