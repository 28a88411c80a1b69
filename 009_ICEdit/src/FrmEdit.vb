' Edits a 16-sector card password table and drives a card reader to encode or decode cards with
' it. On load the sector rows are built from an encrypted XML file and then overlaid with values
' kept in the system table through BLL. Each grid row carries its SectionDetial in Tag, so grid
' edits change the same objects that mRW receives as SectionList. The encode and decode buttons
' validate and save the table, then start a polling loop: it issues one reader command per step,
' and mRW's events, run on the UI thread, pick the next step and set mCmdOver so the loop may
' continue. mRun blocks closing while the loop runs, and mSectionPasswordIsEdit prompts for a save
' on close.
Imports ICEdit.Model
Imports DataTool

Public Class FrmEdit
    ''' <summary>
    ''' 没有写卡的空卡密码
    ''' </summary>
    ''' <remarks></remarks>
    Public Const NULLCardPassword As String = "FFFFFFFFFFFF"

    ''' <summary>
    ''' Declared WithEvents so the Handles mRW.* handlers bind; those handlers reach the controls
    ''' through Invoke or BeginInvoke.
    ''' </summary>
    Private WithEvents mRW As CardOperate
    Private mErrCodeType() As String
    ''' <summary>
    ''' Indexed by the e_ReaderType value in mRW_SearchReaderResult; Load fills only indices 0 and 1
    ''' of the six slots.
    ''' </summary>
    Private mReaderTypeCode() As String

    ''' <summary>
    ''' Taken from the ICPassword system entry, or "2365" when it is absent; used as the decode
    ''' password unless txtSecretkey holds digits.
    ''' </summary>
    Private mICPassword As String
    ''' <summary>
    ''' Count read from ICWriteCount; any value above zero makes LoadSectionData lock the grid and
    ''' hide the save button.
    ''' </summary>
    Private mICWriteCount As Integer

    ''' <summary>
    ''' Exactly 16 entries, where list index i was built for sector i; it is also handed to mRW as
    ''' its SectionList.
    ''' </summary>
    Private mSectionList As List(Of SectionDetial)
    ''' <summary>
    ''' Position equals SectionType, so the combo's SelectedIndex, the stored type and the required
    ''' types 7 to 12 in SavePasswordList all index this list.
    ''' </summary>
    Private mSectionTypeTitle As List(Of String)
    ''' <summary>
    ''' Set to Not bvalue in SetEnabled, so it is True from a start button until the loop hands back
    ''' through SetEnabled(True).
    ''' </summary>
    Private mRun As Boolean '是否运行中

    ''' <summary>
    ''' Read by CardOperateThread on each pass; SetEnabled clears it again.
    ''' </summary>
    Private mStop As Boolean '强制停止
    ''' <summary>
    ''' Chooses EncodeCard or DecodeCard at step 2 and the status text shown when a card is found.
    ''' </summary>
    Private mIsEncode As Boolean
    Private mSectionPasswordIsEdit As Boolean '是否有修改密码表，仅用户点击保存按钮时清除状态

    '0：查找发卡器自动初始化；1：寻找新卡，初始化；2：读写卡,解密；
    Private mOperateStep As Integer
    ''' <summary>
    ''' Handshake flag: the loop clears it before issuing a command and only a result handler sets
    ''' it again, so a second command is never sent while one is pending.
    ''' </summary>
    Private mCmdOver As Boolean
    ''' <summary>
    ''' Last card number handled; a repeat of it is skipped, and a failed encode or decode resets it
    ''' to 0 so that card can be tried again.
    ''' </summary>
    Private mOldCard As Long
    ''' <summary>
    ''' Last success text, shown again when the same card is presented twice.
    ''' </summary>
    Private mOldCardStatus As String

    ''' <summary>
    ''' Successful encodes in this form session; it is only shown in txtCardCount.
    ''' </summary>
    Private EncodeTotal As Integer

    ''' <summary>
    ''' IniGrid must run before LoadSectionData because rows are added to the columns it creates,
    ''' and LoadSectionData must run before mRW is built because it fills mSectionList and
    ''' mICPassword.
    ''' </summary>
    Private Sub FrmEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '第一个Tab内容
        Call IniGrid()
        Call LoadSectionData()

        gIO = New QuabeRix.ConnectMain
        ' Set on the type itself before the instance is created.
        CardOperate.CardByteLen = 4
        mRW = New CardOperate
        mRW.SectionList = mSectionList
        ' Starting value only; ButEncode_Click sets it empty and butDecode_Click sets it again
        ' before each run.
        mRW.UserDefinePassword = mICPassword

        '=================================================
        ReDim mErrCodeType(10) '记录返回的错误值，比如0、1、2、3、4
        mErrCodeType(0) = "没有找到发卡器" '0
        mErrCodeType(1) = "参数错误" '1
        mErrCodeType(2) = "密码错误" '2
        mErrCodeType(3) = "卡片已离开"  '3
        mErrCodeType(4) = "数据块长度不正确错误"  '4

        ReDim mReaderTypeCode(5)
        mReaderTypeCode(0) = "FC502M" '0
        mReaderTypeCode(1) = "FC502MS" '1

        ' Shows the start buttons, hides stop and progress, and resets step, card and handshake
        ' state.
        Call SetEnabled(True)

        ' Stop and encode are never visible together, so the stop button takes the encode button's
        ' place.
        butStop.Top = ButEncode.Top
    End Sub

    ''' <summary>
    ''' Closing is refused while the loop runs because the loop still calls Invoke on this form;
    ''' after that an unsaved table may be saved, and a failed validation cancels the close.
    ''' </summary>
    Private Sub FrmEdit_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If mRun Then
            e.Cancel = True
            MsgBoxTip("请先停止加密/解密！")
            Exit Sub
        End If

        If mSectionPasswordIsEdit Then
            If MsgBox("密码表已修改，但未保存，是否立刻保存？", vbYesNo, "询问") = MsgBoxResult.Yes Then
                If Not SavePasswordList() Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If

        ' The reader is closed before gIO is released.
        mRW.CloseReader()
        mRW = Nothing
        gIO.Release()
        gIO = Nothing
    End Sub

#Region """扇区密码表"""
    ''' <summary>
    ''' Builds four columns from the parallel header and width lists, which must hold the same
    ''' number of items; column 0 (sector number) is read-only and column 3 (use) fills the
    ''' remaining width.
    ''' </summary>
    Private Sub IniGrid()
        Dim sHeader As String = "扇区,密码,启用,用途"
        Dim sColWidth As String = "40,120,40,200"
        Dim gp As DevComponents.DotNetBar.SuperGrid.GridPanel = Me.sgSection.PrimaryGrid
        '先准备列
        Me.sgSection.BeginUpdate()
        gp.Columns.Clear()
        gp.ShowEditingImage = False
        gp.ShowRowHeaders = False

        Dim fld() As String = sHeader.Split(",")
        Dim col() As String = sColWidth.Split(",")
        For i As Integer = 0 To fld.Length - 1
            Dim gc As DevComponents.DotNetBar.SuperGrid.GridColumn
            gc = New DevComponents.DotNetBar.SuperGrid.GridColumn(fld(i))
            ' ToInt32 is a string extension from the imported libraries.
            gc.Width = col(i).ToInt32
            gc.CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            If i = 0 Then
                gc.AllowEdit = False
            End If
            gc.ColumnSortMode = DevComponents.DotNetBar.SuperGrid.ColumnSortMode.None
            If i = 3 Then
                gc.AutoSizeMode = DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode.Fill
            End If
            gp.Columns.Add(gc)
        Next
        gp.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Cell
        gp.ShowRowGridIndex = False
        Me.sgSection.EndUpdate()

        gp = Nothing
        '=================================================
        '最后：显示第一个Tab
        Me.stcPanel.SelectedTabIndex = 0
        '=================================================
    End Sub

    ''' <summary>
    ''' Missing file, failed decryption or bad XML closes the form; otherwise 16 default rows are
    ''' overridden from XML values of the form "password|use|type", then from the database, and
    ''' finally shown in the grid.
    ''' </summary>
    Private Sub LoadSectionData()
        Dim sFile As String = _
IO.Path.Combine(Application.StartupPath, "SoftData.bin")

        If Not IO.File.Exists(sFile) Then
            MsgBox("系统加密文件已丢失！", MsgBoxStyle.Critical, "错误")
            Me.Close()
            Exit Sub
        End If
        Dim des As New DataTool.DES_y
        ' Decryption failure is signalled by an empty result, handled just below.
        Dim sXML As String = des.GetDecryptFile(sFile, "")
        If String.IsNullOrEmpty(sXML) Then '密码错误或系统级别警告
            Me.Close()
            Exit Sub
        End If

        Dim xmlData As New DataTool.XMLOpt
        If Not xmlData.LoadXMLOnString(sXML) Then
            Me.Close()
            Exit Sub
        End If

        mSectionList = New List(Of SectionDetial)(16) '记录
        With xmlData
            .SelectDocumentElement("Values")
            .SelectElement("CardPassword") '密码表
            Dim key As String
            Dim value As String
            For i As Integer = 0 To 15
                ' Keys run from Password00 to Password15 under Values/CardPassword.
                key = String.Format("Password{0:00}", i)
                value = .GetValue(key, "")

                '0000~0015,共16个扇区的   
                '扇区号,密码（Number,12位数字）,是否启用（Boolean）,用于（如：0:无用途,1:通用卡号，2:维根读头,3:宿舍楼，-1:无效）  
                Dim m_Row As New SectionDetial
                m_Row.SectionNum = i
                m_Row.SectionPassword = NULLCardPassword
                m_Row.Use = False
                ' Type 0 is the first title, the idle entry.
                m_Row.SectionType = 0 '默认是空的

                If Not String.IsNullOrEmpty(value) Then
                    ' A non-empty value needs at least two "|" separators, or va(1) and va(2)
                    ' throw IndexOutOfRangeException.
                    Dim va() As String = value.Split("|")
                    Dim sPwd As String = va(0)
                    ' A password that fails IsHex or has fewer than 12 characters is replaced by a
                    ' pattern holding the sector index as two digits, e.g. sector 3 gives
                    ' "131F0353FC11"; a longer hex value is kept as read.
                    If Not sPwd.IsHex Or sPwd.Length < 12 Then
                        sPwd = String.Format("131F{0:00}53FC11", i)
                    End If
                    m_Row.SectionPassword = sPwd
                    ' Use is True only for the exact text "1".
                    m_Row.Use = va(1) = "1"
                    m_Row.SectionType = va(2).ToInt32
                End If

                mSectionList.Add(m_Row)
            Next
        End With

        '=================================================
        '读取加密的IC密码表
        '-------------------------------------------------
        Call LoadICSectionDataFromDB()
        '-------------------------------------------------
        Me.txtSecretkey.Text = mICPassword

        '=================================================
        Me.sgSection.BeginUpdate()
        '-------------------------------------------------
        mSectionTypeTitle = New List(Of String)(30)
        ' The order of these 17 titles is stored data: SectionType 0 to 16 maps to them by
        ' position, so inserting or reordering entries changes the meaning of saved tables.
        mSectionTypeTitle.Add("空闲")
        mSectionTypeTitle.Add("通用卡号")
        mSectionTypeTitle.Add("维根读头")
        mSectionTypeTitle.Add("考勤系统")
        mSectionTypeTitle.Add("智能电气表")
        mSectionTypeTitle.Add("公交系统1")
        mSectionTypeTitle.Add("公交系统2")
        mSectionTypeTitle.Add("脱机门禁/楼宇对讲系统")
        mSectionTypeTitle.Add("脱机梯控")
        mSectionTypeTitle.Add("消费系统1")
        mSectionTypeTitle.Add("消费系统2")
        mSectionTypeTitle.Add("消费系统3")
        mSectionTypeTitle.Add("水控系统")
        mSectionTypeTitle.Add("酒店锁/家用锁")
        mSectionTypeTitle.Add("幼儿园系统")
        mSectionTypeTitle.Add("停车场系统")
        mSectionTypeTitle.Add("系统检验")
        For i As Integer = 0 To 15
            ' The grid row for index i shows the section at list index i.
            Dim LoadSection As SectionDetial = mSectionList(i)
            Dim m_Row As New DevComponents.DotNetBar.SuperGrid.GridRow
            '扇区号
            m_Row.Cells.Add(New DevComponents.DotNetBar.SuperGrid.GridCell(LoadSection.SectionNum)) '扇区号
            '扇区密码 //需要加密
            Dim citem As New DevComponents.DotNetBar.SuperGrid.GridCell(LoadSection.MaskPassword) '扇区密码
            ' The two EditorParams match the GridTextMaxEx constructor: maximum length 12 and the
            ' row's SectionDetial; the cell shows MaskPassword, never the real password.
            citem.EditorType = GetType(GridTextMaxEx)
            citem.EditorParams = New Object() {12, LoadSection}
            m_Row.Cells.Add(citem)
            'Boolean是否启用
            citem = New DevComponents.DotNetBar.SuperGrid.GridCell(LoadSection.Use) '是否启用
            citem.EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridCheckBoxXEditControl)
            m_Row.Cells.Add(citem)
            '用途
            citem = New DevComponents.DotNetBar.SuperGrid.GridCell(mSectionTypeTitle.Item(LoadSection.SectionType)) '用途
            citem.EditorType = GetType(GridComboBoxExEditControlEx)
            citem.EditorParams = New Object() {mSectionTypeTitle.ToArray}
            m_Row.Cells.Add(citem)
            '把这个Row对应的实际对象绑定在Row的tag上
            m_Row.Tag = LoadSection
            '注意：Section扇区号，不一定都是0~15的
            '在读取EEP数据时，发生数据库被篡改的情况下，扇区号可能就不是顺序排列的！
            sgSection.PrimaryGrid.Rows.Add(m_Row)
        Next

        Me.sgSection.EndUpdate()
        '-------------------------------------------------
        If mICWriteCount > 0 Then
            ' Once any card has been issued, the table stays read-only on this form.
            Me.sgSection.Enabled = False
            Me.butSave.Visible = False
        End If
        ' Cleared last so that values set during load do not count as unsaved edits.
        mSectionPasswordIsEdit = False
    End Sub

    '读取加密的IC密码表
    Private Sub LoadICSectionDataFromDB()
        ' The ICEditSave marker tells whether sectors were ever stored: without it all 16 current
        ' sections and the marker are written; with it each ICSection{i} is decoded into its
        ' section, missing ones are inserted and undecodable ones are overwritten with the current
        ' encoding. The IC password and the issued-card count are read after that.
        Dim _bll As New BLL
        Dim systemList As List(Of SystemInfo) = _bll.GetDetial

        ' ICEditSave only marks that the sector entries exist; its value is not read.
        Dim Find As SystemInfo = systemList.Find(Function(x As SystemInfo) x.SystemKey = "ICEditSave")
        If Find Is Nothing Then
            'ICSectionData不存在，就代表从来没有保存过密码表
            For i As Integer = 0 To 15 '0~15，共16个扇区的
                Dim sSection As SectionDetial = mSectionList(i)
                '记录扇区号->密码表(DES加密后)
                Dim sData As String = sSection.ToEncode
                _bll.InsertSystemInfo(String.Format("ICSection{0}", i), sData)
                Find = New SystemInfo
                Find.SystemKey = String.Format("ICSection{0}", i)
                Find.SystemValue = sData
                ' systemList mirrors each insert, so later Find calls on this list see the new
                ' entries.
                systemList.Add(Find)
            Next

            _bll.InsertSystemInfo("ICEditSave", "1")
            Find = New SystemInfo
            Find.SystemKey = "ICEditSave"
            Find.SystemValue = "1"
            systemList.Add(Find)
        Else
            '把加密和密码扇区set到mSectionList里面（被加密后的密码讲被set到mSectionList里面）
            For i As Integer = 0 To 15 '0~15，共16个扇区的
                Dim sKey As String = String.Format("ICSection{0}", i)
                Dim sSection As SectionDetial = mSectionList(i)

                ' Sector entries are looked up by key, so a sector stored under another index is
                ' still matched by its ICSection{i} name.
                Find = systemList.Find(Function(x As SystemInfo) x.SystemKey = sKey)
                If Find Is Nothing Then
                    Dim sData As String = sSection.ToEncode
                    _bll.InsertSystemInfo(String.Format("ICSection{0}", i), sData)
                    Find = New SystemInfo
                    Find.SystemKey = String.Format("ICSection{0}", i)
                    Find.SystemValue = sData
                    systemList.Add(Find)
                    Continue For
                End If

                Try
                    '读取加密的系统密码表（已保存过密码表）
                    sSection.Decode(Find.SystemValue)
                Catch ex As Exception
                    ' On a decode exception the stored value is replaced by the current section's
                    ' encoding, so the next load can decode it.
                    _bll.UpdateSystemInfo(Find.SystemKey, sSection.ToEncode)
                End Try
            Next
        End If

        '================================================================================
        '读取IC卡解密密码（如果系统表不存在ICPassword项,默认密码2365）
        Find = systemList.Find(Function(x As SystemInfo) x.SystemKey = "ICPassword")
        If Find Is Nothing Then
            mICPassword = "2365"
        Else
            ' The stored value goes through DecodeByte and is then read as ASCII text.
            Dim btmp() As Byte = DecodeByte(Find.SystemValue)
            mICPassword = System.Text.Encoding.ASCII.GetString(btmp)
        End If
        '================================================================================
        '读取已发卡数量
        Find = systemList.Find(Function(x As SystemInfo) x.SystemKey = "ICWriteCount")
        If Find Is Nothing Then
            ' First run: a zero count is created so later loads find the entry.
            _bll.InsertSystemInfo("ICWriteCount", "0")
            Find = New SystemInfo
            Find.SystemKey = "ICWriteCount"
            Find.SystemValue = "0"
            systemList.Add(Find)
            mICWriteCount = 0
        Else
            ' Any count above zero locks the table in LoadSectionData.
            mICWriteCount = Find.SystemValue.ToInt32
        End If
        '================================================================================
        _bll.Dispose()
    End Sub

#Region "event sgSection"
    ''' <summary>
    ''' Applies a finished cell edit to the row's SectionDetial and sets mSectionPasswordIsEdit only
    ''' when a value really changes; a password cell still showing the mask counts as untouched.
    ''' </summary>
    Private Sub sgSection_EndEdit(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.SuperGrid.GridEditEventArgs) Handles sgSection.EndEdit
        Dim loadSection As SectionDetial = TryCast(e.GridCell.GridRow.Tag, SectionDetial)
        Select Case e.GridCell.ColumnIndex
            Case 1
                Dim sTmp As String = e.GridCell.Value.ToString
                '================================================================================
                If Not sTmp = loadSection.MaskPassword Then
                    '检验输入的内容是合法的，比如必须是12位16进制文本
                    If String.IsNullOrEmpty(sTmp) Then
                        '设置为原值
                        e.GridCell.Value = loadSection.MaskPassword
                        ' An empty entry, which BeginEdit's cleared box gives when nothing is
                        ' typed, keeps the old password without a message.
                        Exit Sub
                    End If
                    If Not sTmp.IsHex Then
                        e.GridCell.Value = loadSection.MaskPassword
                        MsgBox("扇区密码必须为12位，字符范围：1234567890ABCDEF！", MsgBoxStyle.Information, "提示")
                        Exit Sub
                    End If
                    If sTmp.Length <> 12 Then
                        e.GridCell.Value = loadSection.MaskPassword
                        MsgBox("扇区密码必须为12位！", MsgBoxStyle.Information, "提示")
                        Exit Sub
                    End If
                    '修改扇区密码
                    If Not loadSection.SectionPassword = sTmp Then
                        loadSection.SectionPassword = sTmp
                        mSectionPasswordIsEdit = True
                    End If
                    ' The cell is reset to the mask in every accepted case so the real password is
                    ' never left on screen.
                    e.GridCell.Value = loadSection.MaskPassword
                End If
            Case 2
                '======================================================
                If loadSection.Use <> e.GridCell.Value Then
                    ' The cell value is an Object, hence the compare above and the CBool
                    ' conversion here.
                    loadSection.Use = CBool(e.GridCell.Value)
                    mSectionPasswordIsEdit = True
                End If
            Case 3
                Dim combo As DevComponents.DotNetBar.SuperGrid.GridComboBoxExEditControl = TryCast(e.EditControl, DevComponents.DotNetBar.SuperGrid.GridComboBoxExEditControl)
                '======================================================
                If loadSection.SectionType <> combo.SelectedIndex Then
                    loadSection.SectionType = combo.SelectedIndex
                    mSectionPasswordIsEdit = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs only while the grid is enabled; single clicks open the password and use editors at
    ''' once, and a click on the check box copies its value into Use.
    ''' </summary>
    Private Sub sgSection_CellClick(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.SuperGrid.GridCellClickEventArgs) Handles sgSection.CellClick
        If Me.sgSection.Enabled Then
            Select Case e.GridCell.ColumnIndex
                Case 1
                    e.GridCell.BeginEdit(True)
                    Exit Sub
                Case 2
                    Dim loadSection As SectionDetial = TryCast(e.GridCell.GridRow.Tag, SectionDetial)
                    If Not loadSection.Use = e.GridCell.Value Then
                        loadSection.Use = CBool(e.GridCell.Value)
                        mSectionPasswordIsEdit = True
                    End If
                Case 3
                    e.GridCell.BeginEdit(True)
                    Exit Sub
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Password editing starts from an empty box instead of the masked text, and the combo opens on
    ''' the section's current type.
    ''' </summary>
    Private Sub sgSection_BeginEdit(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.SuperGrid.GridEditEventArgs) Handles sgSection.BeginEdit
        Dim loadSection As SectionDetial = TryCast(e.GridCell.GridRow.Tag, SectionDetial)
        Select Case e.GridCell.ColumnIndex
            Case 1
                ' The editor is cast to the SuperGrid text editor base type, which GridTextMaxEx
                ' derives from.
                Dim btext As DevComponents.DotNetBar.SuperGrid.GridTextBoxXEditControl = TryCast(e.EditControl, DevComponents.DotNetBar.SuperGrid.GridTextBoxXEditControl)
                '======================================================
                btext.Text = String.Empty
            Case 3
                Dim combo As DevComponents.DotNetBar.SuperGrid.GridComboBoxExEditControl = TryCast(e.EditControl, DevComponents.DotNetBar.SuperGrid.GridComboBoxExEditControl)
                '======================================================
                combo.SelectedIndex = loadSection.SectionType
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Allows only digits, backspace (8) and Ctrl+C (3) in the key box; any other key is blanked.
    ''' </summary>
    Private Sub txtSecretkey_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSecretkey.KeyPress

        Dim sChr As String = e.KeyChar
        '限制输入的字符
        Dim Strings As String = "1234567890" & Chr(8) & Chr(3)

        If Len(Strings) > 0 Then
            If InStr(Strings, sChr) = 0 Then
                e.KeyChar = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the box when its text fails IsNum, which also covers text that did not come through
    ''' KeyPress.
    ''' </summary>
    Private Sub txtSecretkey_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSecretkey.TextChanged
        If Not txtSecretkey.Text.IsNum Then
            txtSecretkey.Text = String.Empty
        End If
    End Sub

    Private Sub butExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butExit.Click
        Me.Close()
    End Sub

    Private Sub butExit1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butExit1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The loop sees mStop on its next pass, about 100 ms later at most, and restores the form
    ''' through SetEnabled(True); disabling the button stops repeated clicks.
    ''' </summary>
    Private Sub butStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStop.Click
        mStop = True
        butStop.Enabled = False
    End Sub

    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        If SavePasswordList() Then
            MsgBox("保存成功！", MsgBoxStyle.Information, "提示")
        End If
    End Sub

    ''' <summary>
    ''' Every password must pass IsHex and be 12 characters long; an enabled sector with a type
    ''' above 0 must not share that type with any other sector, enabled or not; and types 7 to 12
    ''' must each be used by some enabled sector. Only then are all 16 entries written and the
    ''' unsaved flag cleared.
    ''' </summary>
    Private Function SavePasswordList() As Boolean
        Dim sData As String = String.Empty
        Dim ssct As SectionDetial

        ' Types still needing a sector; a found type is set to 0, which cannot be confused with a
        ' required type since they start at 7.
        Dim mRequestSection() As Integer = {7, 8, 9, 10, 11, 12} '必须个扇区，如果没有密码表，就不能发卡
        For i As Integer = 0 To 15
            ssct = mSectionList(i)
            sData = ssct.SectionPassword
            If Not sData.IsHex Or Not sData.Length = 12 Then
                MsgBoxErr(String.Format("密码表中的扇区{0}的扇区密码不正确，请輸入12位密码！", i))
                Return False
            End If

            '检查密码表是否正确
            If ssct.SectionType > 0 And ssct.Use Then
                '检查是否重复
                For Each ss As SectionDetial In mSectionList
                    ' Sectors are told apart by SectionNum, so two entries with the same number
                    ' would skip each other here.
                    If ss.SectionNum = ssct.SectionNum Then
                        '不检查自己
                        Continue For
                    End If
                    If ss.SectionType = ssct.SectionType Then
                        MsgBoxErr(String.Format("密码表中的扇区{0}的用途和其他扇区重复，请修正！", i))
                        Return False
                    End If
                Next
                Dim iIndex As Integer = Array.FindIndex(mRequestSection, Function(x As Integer) x = ssct.SectionType)
                ' E.g. with enabled types 7 to 11 only, the array ends as {0,0,0,0,0,12} and the
                ' check below names title 12.
                If iIndex >= 0 Then mRequestSection(iIndex) = 0 '找到必选项了
            End If
        Next
        '找出还有哪个必选是没有设置的?
        For i As Integer = 0 To mRequestSection.Count - 1
            If mRequestSection(i) > 0 Then
                ' The remaining value is a type, so it indexes mSectionTypeTitle for the message.
                MsgBoxErr(String.Format("密码表中缺少必选扇区‘{0}’，请修正！", mSectionTypeTitle(mRequestSection(i))))
                Return False
            End If
        Next

        Dim _bll As New BLL
        For i As Integer = 0 To 15 '0~15，共16个扇区的
            Dim sKey As String = String.Format("ICSection{0}", i)
            Dim sSection As SectionDetial = mSectionList(i)
            ' UpdateSystemInfo is used for every sector because LoadICSectionDataFromDB has
            ' already created all 16 keys.
            _bll.UpdateSystemInfo(sKey, sSection.ToEncode)
        Next
        _bll.Dispose()

        mSectionPasswordIsEdit = False
        Return True
    End Function

#End Region
#Region "IC读写卡"

    ''' <summary>
    ''' A table that fails validation stops the run before anything starts; encoding clears
    ''' UserDefinePassword, and SetEnabled(False) must come before the loop so it begins at step 0
    ''' with mCmdOver True.
    ''' </summary>
    Private Sub ButEncode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButEncode.Click
        If SavePasswordList() Then
            mRW.UserDefinePassword = String.Empty
            Me.lblReaderType.Text = String.Empty
            Call SetEnabled(False)
            mIsEncode = True
            Call ClearStatus()

            ' CardOperateThread is handed to NewTask; it runs until mStop is set.
            NewTask(Sub() Call CardOperateThread())
        End If
    End Sub

    ''' <summary>
    ''' Digits typed in txtSecretkey take precedence over the stored mICPassword as the decode
    ''' password; anything else clears the box and keeps the stored one.
    ''' </summary>
    Private Sub butDecode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butDecode.Click
        If SavePasswordList() Then
            mRW.UserDefinePassword = mICPassword
            Me.lblReaderType.Text = String.Empty
            Dim sTmp As String = Me.txtSecretkey.Text
            If sTmp.IsNum Then
                mRW.UserDefinePassword = sTmp
            Else
                Me.txtSecretkey.Text = String.Empty
            End If
            Call SetEnabled(False)
            mIsEncode = False
            Call ClearStatus()

            NewTask(Sub() Call CardOperateThread())
        End If
    End Sub

    Private Sub ClearStatus()
        Me.lblReaderType.Text = "正在检测读卡器...."
        Me.lblReaderType.ForeColor = Color.Blue
        Me.lblStatus.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Toggles the start or stop controls and also resets the run state, so each run starts at step
    ''' 0 with no remembered card and mCmdOver True.
    ''' </summary>
    Private Sub SetEnabled(ByVal bvalue As Boolean)
        Me.butSave.Enabled = bvalue
        Me.butExit.Enabled = bvalue

        Me.butExit1.Visible = bvalue
        Me.butDecode.Visible = bvalue
        Me.ButEncode.Visible = bvalue
        Me.butStop.Visible = Not bvalue

        Me.prStep.Visible = Not bvalue '隐藏进度条

        mRun = Not bvalue
        mStop = False
        Me.butStop.Enabled = True
        mOperateStep = 0 '0：查找发卡器自动初始化。1：寻找新卡，初始化；2：读卡片，解密；
        mOldCard = 0
        mCmdOver = True
    End Sub

    ''' <summary>
    ''' Polls every 100 ms and sends one command whenever the last one has finished: step 0 searches
    ''' for the reader, 1 for a card, 2 encodes or decodes. Only the event handlers change the step,
    ''' and the loop exits only through mStop.
    ''' </summary>
    Private Sub CardOperateThread()
        Do
            '强制停止
            If mStop Then '是否需要停止
                ' SetEnabled touches controls, so it runs on the UI thread through Invoke.
                Invoke(Sub() Call SetEnabled(True))
                Exit Do
            End If

            If mCmdOver Then
                ' Cleared before the call so the same command is not sent again on the next pass.
                mCmdOver = False
                Select Case mOperateStep
                    Case 0
                        mRW.AutoSearchReader()
                    Case 1
                        mRW.SearchCard()
                    Case 2
                        If mIsEncode Then
                            mRW.EncodeCard()
                        Else
                            mRW.DecodeCard()
                        End If
                End Select
            End If

            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Success moves on to card search; failure leaves step 0 so the next pass searches for the
    ''' reader again.
    ''' </summary>
    Private Sub mRW_SearchReaderResult(ByVal bIsSearch As Boolean, ByVal iType As ModCardEnum.e_ReaderType) Handles mRW.SearchReaderResult
        Invoke(Sub()
                   If bIsSearch Then
                       ' The reader type enum value is the index into mReaderTypeCode.
                       Me.lblReaderType.Text = mReaderTypeCode(iType)
                       Me.lblReaderType.ForeColor = Color.Blue
                       Me.mOperateStep = 1
                   Else
                       Me.lblReaderType.Text = "没有找到读卡器"
                       Me.lblReaderType.ForeColor = Color.Red
                   End If
                   mCmdOver = True
               End Sub)
    End Sub
    ''' <summary>
    ''' A new IC card moves to step 2; the same card again shows its last status, a non-IC card
    ''' beeps an error and no card shows a message, and each of these returns to step 0. Every path
    ''' sets mCmdOver back to True.
    ''' </summary>
    Private Sub mRW_SearchCardResult(ByVal bIsSearch As Boolean, ByVal dCard As UInteger, ByVal iType As ModCardEnum.eCardChipType) Handles mRW.SearchCardResult
        Invoke(Sub()
                   If bIsSearch Then
                       If CardChipTypeIsIC(iType) Then
                           If mOldCard = dCard Then
                               '一卡通和消费的扇区是不一样的，如果卡号一样，读取无效
                               Me.lblStatus.Text = mOldCardStatus
                               Me.lblStatus.ForeColor = Color.Blue
                               ' Set here because Exit Sub skips the assignment at the end.
                               mCmdOver = True
                               Me.mOperateStep = 0
                               Exit Sub
                           End If

                           mOldCard = dCard '记录卡号，避免重复读取
                           If mIsEncode Then
                               Me.lblStatus.Text = "已找到卡片，正在加密..."
                           Else
                               Me.lblStatus.Text = "已找到卡片，正在解密..."
                           End If

                           Me.lblStatus.ForeColor = Color.Blue
                           Me.mOperateStep = 2
                       Else
                           '不是IC卡
                           Me.lblStatus.Text = "不支持此类型 -- " & CardChipName(iType)
                           Me.lblStatus.ForeColor = Color.Red
                           ' mRW.ActiveBuz runs inside the Invoke callback.
                           mRW.ActiveBuz(BuzType.BuzError)
                           mOperateStep = 0
                       End If
                   Else
                       Me.lblStatus.Text = "未检测到卡片"
                       Me.lblStatus.ForeColor = Color.Red
                       Me.mOperateStep = 0
                   End If
                   mCmdOver = True
               End Sub)
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the update without waiting for the UI thread.
    ''' </summary>
    Private Sub mRW_ProcessStep(ByVal iStep As Integer) Handles mRW.ProcessStep
        Me.BeginInvoke(Sub()
                           '[非主线程]进度
                           Me.prStep.Value = iStep
                       End Sub)
    End Sub

    Private Sub sgSection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sgSection.Click

    End Sub

    ''' <summary>
    ''' A new maximum also resets the bar to 0 for the next card.
    ''' </summary>
    Private Sub mRW_ProcessMax(ByVal iMax As Integer) Handles mRW.ProcessMax
        Me.BeginInvoke(Sub()
                           '[非主线程]进度
                           Me.prStep.Maximum = iMax
                           Me.prStep.Value = 0
                       End Sub)
    End Sub

    ''' <summary>
    ''' Success counts the card and stores the status for repeat presentations; failure forgets the
    ''' card so it can be retried. Both return to step 0.
    ''' </summary>
    Private Sub mRW_EncodeCardResult(ByVal bResult As Boolean) Handles mRW.EncodeCardResult
        Invoke(Sub()
                   If bResult Then
                       Me.lblStatus.Text = "加密成功"
                       Me.lblStatus.ForeColor = Color.Blue
                       mOldCardStatus = Me.lblStatus.Text
                       EncodeTotal += 1
                       Me.txtCardCount.Text = EncodeTotal
                       Me.prStep.Value = Me.prStep.Maximum
                   Else
                       Me.lblStatus.Text = "加密失败"
                       Me.lblStatus.ForeColor = Color.Red
                       Me.mOldCard = 0
                   End If

                   Me.mOperateStep = 0
                   mCmdOver = True
               End Sub)
    End Sub

    ''' <summary>
    ''' Same flow as the encode result, without counting cards.
    ''' </summary>
    Private Sub mRW_DecodeCardResult(ByVal bResult As Boolean) Handles mRW.DecodeCardResult
        Invoke(Sub()
                   If bResult Then
                       Me.lblStatus.Text = "解密成功"
                       Me.lblStatus.ForeColor = Color.Blue
                       mOldCardStatus = Me.lblStatus.Text
                       Me.prStep.Value = Me.prStep.Maximum
                   Else
                       Me.lblStatus.Text = "解密失败"
                       Me.lblStatus.ForeColor = Color.Red
                       Me.mOldCard = 0
                   End If

                   Me.mOperateStep = 0
                   mCmdOver = True
               End Sub)
    End Sub
#End Region

    ''' <summary>
    ''' Combo editor built from the title array passed in EditorParams; DropDownList stops free
    ''' text, so SelectedIndex always points at a listed title.
    ''' </summary>
    Public Class GridComboBoxExEditControlEx : Inherits DevComponents.DotNetBar.SuperGrid.GridComboBoxExEditControl

        Public Sub New(ByVal sList() As String)
            MyBase.Items.Clear()
            MyBase.Items.AddRange(sList)
            MyBase.DropDownStyle = ComboBoxStyle.DropDownList
        End Sub

    End Class

    ''' <summary>
    ''' Password editor limited to iMax characters; it keeps the row's section to compare its text
    ''' with the mask.
    ''' </summary>
    Public Class GridTextMaxEx : Inherits DevComponents.DotNetBar.SuperGrid.GridTextBoxXEditControl
        Private mSection As SectionDetial
        Public Sub New(ByVal iMax As Integer, ByVal Section As SectionDetial)
            MyBase.MaxLength = iMax
            mSection = Section
        End Sub
        ''' <summary>
        ''' Only hex digits, backspace and Ctrl+C are kept; each kept character goes through
        ''' Char.ToUpper, which leaves digits and control characters as they are.
        ''' </summary>
        Private Sub GridTextMaxEx_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
            Dim sChr As String = e.KeyChar
            '限制输入的字符
            Dim Strings As String = "1234567890abcdefABCDEF" & Chr(8) & Chr(3)

            If Len(Strings) > 0 Then
                If InStr(Strings, sChr) = 0 Then
                    e.KeyChar = ""
                Else
                    If InStr("abcdef", sChr) >= 0 Then
                        e.KeyChar = Char.ToUpper(e.KeyChar)
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Any text that fails IsHex is cleared, except the masked value itself, so the grid can
        ''' load the mask into the editor.
        ''' </summary>
        Private Sub GridTextMaxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
            Dim txt As String = MyBase.Text
            If Not txt = mSection.MaskPassword Then
                If Not txt.IsHex Then
                    MyBase.Text = String.Empty
                End If
            End If
        End Sub
    End Class
End Class
