' Drives a USB serial card reader through the shared connection object from ModMain, turning the
' reader's asynchronous replies into calls on an IMReaderRW_Callback. SearchReader must succeed
' first: it sends an address query to every matching COM port, and the first successful reply
' stores the connection info that every later command uses. SearchCard then selects a card, and
' only after a successful select do ReadSection and WriteSection send commands. Results come back
' through the connection's events, which are routed by command code to the completion handlers.
' CloseCOM ends the instance for good by setting mUnload, which every entry point checks first.
Imports ClownFish
Imports DataTool
Imports QuabeRix

Public Class USBRWFC502M
    Implements IMReaderRW

#Region "Fields"
    ''' <summary>
    ''' Assigned the shared connection in the constructor, so its events reach this class's
    ''' handlers. The handlers filter by connection name or port because other devices share the
    ''' same object.
    ''' </summary>
    Private WithEvents mIO As QuabeRix.ConnectMain
    Private mCallback As IMReaderRW_Callback
    Private mAddr As Integer
    Private mCOMPort As Integer
    ''' <summary>
    ''' Counts the address queries still waiting for a reply, timeout or error, so SearchOver can
    ''' report once after all of them are done.
    ''' </summary>
    Private mSendSearchReaderCount As Integer
    ''' <summary>
    ''' Set True only when a reader answers the address query. ActiveBuz, SearchCard, ReadSection
    ''' and WriteSection check it before sending anything.
    ''' </summary>
    Private mSearchReader As Boolean
    ''' <summary>
    ''' Connection info of the reader that answered, reused by every command after the search.
    ''' </summary>
    Private FC502MInfo As QuabeRix.Connect.ConnectInfo
    ''' <summary>
    ''' One-byte placeholder passed as the data argument whenever a read is reported as failed.
    ''' </summary>
    Private mBufErr(0) As Byte
    Private mCardData As UInt32
    Private mCardByteData As Byte()
    Private mCardChipType As ModCardEnum.eCardChipType
    Private mIsSelectCard As Boolean
    ''' <summary>
    ''' Set by CloseCOM. Every handler and public entry point returns early once it is True.
    ''' </summary>
    Private mUnload As Boolean
#End Region

#Region "初始化"
    ''' <summary>
    ''' 初始化发卡器
    ''' </summary>
    Sub New()
        ' Port 1 and address 0 are defaults that a successful address reply overwrites.
        Me.mIO = ModMain.gIO
        Me.mAddr = 0
        Me.mCOMPort = 1
        Me.mCardChipType = ModCardEnum.eCardChipType.eUnknow

        Me.mUnload = False
    End Sub

#End Region

#Region "监听卡片"
    ''' <summary>
    ''' Handles card data the reader pushes on its own, accepting it only from a COM connection on
    ''' the port recorded during the search. The payload is laid out as type byte, length byte, then
    ''' that many card bytes.
    ''' </summary>
    Private Sub mIO_WatchEvents(ByVal oInfo As Connect.ConnectInfo, ByVal iRecordCode As Integer, ByVal bData As Byte()) Handles mIO.WatchEvent
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        If oInfo.ConnType = Connect.ConnectInfo.e_ConnectType.OnComm = False Then Exit Sub
        If oInfo.CommPort <> Me.mCOMPort Then Exit Sub

        '-------------------------------------上传IC卡---------------------------------
        Dim iCardType As Byte = bData(0)
        Dim iCardDataLen As Byte = bData(1)
        Dim bCardData As Byte() = bData.Copy(2, iCardDataLen)
        Dim iCardNum As UInt64 = 0

        ' An 8-byte identifier is cut down to its last four bytes (offsets 4 to 7). Unlike the
        ' select path, these bytes are not reversed.
        If iCardDataLen = 8 Then
            bCardData = bCardData.Copy(4, 4)
            iCardDataLen = 4
        End If
        Me.mCardByteData = bCardData
        Dim iByteLen As Integer = ICEdit.CardOperate.CardByteLen
        ' The card number is built from the last CardByteLen bytes. For example, with 4 card bytes
        ' and CardByteLen 3, Copy(1, 3) keeps bytes 1 to 3.
        If iByteLen = iCardDataLen Then
            iCardNum = bCardData.ToInt32
        Else
            iCardNum = bCardData.Copy(iCardDataLen - iByteLen, iByteLen).ToInt32
        End If

        '调整卡片类型
        If (iCardType >= 1 And iCardType <= 9) = False Then iCardType = 0
        Me.mCardData = iCardNum
        Me.mCardChipType = iCardType

        If Me.mCallback Is Nothing = False Then Me.mCallback.ReadCardCallback(iCardNum, iCardType)
    End Sub
#End Region

    ''' <summary>
    ''' A timed-out address query still counts as a finished search attempt through SearchOver.
    ''' Timed-out select, read or write commands are reported to the callback as failures.
    ''' </summary>
    Private Sub mIO_CommandTimeout(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Integer, ByVal iStep As Integer, ByVal oValue As Object) Handles mIO.CommandTimeout
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        If oInfo.Name <> "USBRWFC502M" Then Exit Sub

        ' Command code 1 is the address query sent by AutoSearchFC502MReader. The other cases
        ' match the card commands sent by name elsewhere in this class.
        Select Case iCommandCode
            Case 1 '读取地址
                Me.SearchOver()
            Case ConnectMain.eCommandCode.cmdIC_SelectCard '选卡
                If mCallback Is Nothing Then Exit Sub
                mCallback.SearchCardCallback(False, 0, ModCardEnum.eCardChipType.eUnknow)
            Case ConnectMain.eCommandCode.cmdIC_ReadData '读数据
                If mCallback Is Nothing Then Exit Sub
                mCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader, Me.mBufErr)
            Case ConnectMain.eCommandCode.cmdIC_WriteData '写数据
                If mCallback Is Nothing Then Exit Sub
                mCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader)
        End Select

    End Sub

    ''' <summary>
    ''' Mirrors the timeout handler, so a port that cannot be opened also counts down the search and
    ''' fails any pending card command.
    ''' </summary>
    Private Sub mIO_OpenPortErr(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object) Handles mIO.ConnectError
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        If oInfo.Name <> "USBRWFC502M" Then Exit Sub

        Select Case iCommandCode
            Case 1 '读取地址
                Me.SearchOver()
            Case ConnectMain.eCommandCode.cmdIC_SelectCard '选卡
                If mCallback Is Nothing Then Exit Sub
                mCallback.SearchCardCallback(False, 0, ModCardEnum.eCardChipType.eUnknow)
            Case ConnectMain.eCommandCode.cmdIC_ReadData '读数据
                If mCallback Is Nothing Then Exit Sub
                mCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader, Me.mBufErr)
            Case ConnectMain.eCommandCode.cmdIC_WriteData '写数据
                If mCallback Is Nothing Then Exit Sub
                mCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader)
        End Select
    End Sub

    Private Sub mIO_FrameAchieve(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object) Handles mIO.CommandAchieve
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        If oInfo.Name <> "USBRWFC502M" Then Exit Sub

        Select Case iCommandCode
            Case 1 '读取地址
                ' When several ports answer, each reply overwrites the address, port and
                ' FC502MInfo, so the last reply decides which reader is used.
                Dim bAddr As Byte = oValue
                Me.mAddr = bAddr
                Me.mCOMPort = oInfo.CommPort
                oInfo.Addr = Me.mAddr
                Me.FC502MInfo = oInfo
                ' The connection is opened before mSearchReader is set and SearchOver runs, so a
                ' callback that sends a command right away finds the link open.
                Me.mIO.OpenConnForcibly(oInfo)
                Me.mSearchReader = True
                Me.SearchOver()

                ICEdit.USBRW.SetReaderType(ModCardEnum.e_ReaderType.eReaderFC502M)
            Case ConnectMain.eCommandCode.cmdIC_SelectCard '选卡
                Me.SearchCardOver(oValue)
            Case ConnectMain.eCommandCode.cmdIC_ReadData '读数据
                Me.ReadMF1DataOver(oValue)
            Case ConnectMain.eCommandCode.cmdIC_WriteData '写数据
                Me.WriteMF1DataOver(oValue)
        End Select
    End Sub

#Region "实现IMReaderRW接口"

    ''' <summary>
    ''' 蜂鸣器响
    ''' </summary>
    Public Sub ActiveBuz(ByVal iCount As Byte) Implements ICEdit.IMReaderRW.ActiveBuz
        ' Silently does nothing until a reader has been found.
        If Me.mSearchReader = False Then Exit Sub
        mIO.Command(Me.FC502MInfo, "ActiveBuzzer", iCount)
    End Sub

    ''' <summary>
    ''' 实现关闭端口
    ''' </summary>
    Public Sub CloseCOM() Implements ICEdit.IMReaderRW.CloseCOM
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        ' Commands are stopped and the port closed only when a reader was found, since FC502MInfo
        ' is unset otherwise.
        If Me.mSearchReader Then
            Me.mIO.StopCommand(Me.FC502MInfo, -1)
            Me.mIO.CloseConnForcibly(Me.FC502MInfo)
        End If

        '清理工作
        Me.mSearchReader = False
        Me.FC502MInfo = Nothing
        Me.mCardData = Nothing
        Me.mCardByteData = Nothing
        Me.mIsSelectCard = Nothing
        Me.mCardChipType = Nothing
        Me.mCallback = Nothing

        ' Setting the WithEvents field to Nothing also detaches the event handlers. Together with
        ' mUnload, this makes the instance unusable afterwards.
        Me.mUnload = True
        Me.mIO = Nothing
    End Sub

    ''' <summary>
    ''' 返回当前卡中的卡号(该值以读卡事件提供)  
    ''' </summary>
    Public Function GetCardNum() As System.UInt32 Implements ICEdit.IMReaderRW.GetCardNum
        Return Me.mCardData
    End Function

    ''' <summary>
    ''' 函数定务：返回卡的类型(该值以读卡事件提供)  
    ''' </summary>
    Public Function GetCardChipType() As ModCardEnum.eCardChipType Implements ICEdit.IMReaderRW.GetCardChipType
        Return Me.mCardChipType
    End Function

    ''' <summary>
    ''' 返回卡中的数据字节数组
    ''' </summary>
    Public Function GetCardByteData() As Byte() Implements ICEdit.IMReaderRW.GetCardByteData
        Return Me.mCardByteData
    End Function

    ''' <summary>
    ''' 实现:是否选中卡
    ''' </summary>
    Public Function IsSelectCard() As Boolean Implements ICEdit.IMReaderRW.IsSelectCard
        Return Me.mIsSelectCard
    End Function

    ''' <summary>
    ''' 实现“搜索是否有卡”
    ''' </summary>
    Public Sub SearchCard(ByVal oCallback As IMReaderRW_Callback) Implements ICEdit.IMReaderRW.SearchCard
        ' The answer is asynchronous: it arrives through CommandAchieve and SearchCardOver, or
        ' through the timeout and error handlers. Only the no-reader case calls back right away.
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        Me.mCallback = oCallback
        If Me.mSearchReader = False Then
            '未找到发卡器
            If oCallback Is Nothing Then Exit Sub
            oCallback.SearchCardCallback(False, 0, ModCardEnum.eCardChipType.eUnknow)
        Else
            Me.mIO.Command(Me.FC502MInfo, "IC_SelectCard")
        End If
    End Sub

    ''' <summary>
    ''' 实现“搜索发卡器”
    ''' </summary>
    Public Sub SearchReader(ByVal oCallback As IMReaderRW_Callback) Implements ICEdit.IMReaderRW.SearchReader
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        ' The callback is stored before searching so that SearchOver can report to it, even when
        ' no port is found and it runs immediately.
        Me.mCallback = oCallback

        Me.AutoSearchFC502MReader()
    End Sub

    ''' <summary>
    ''' 实现“读取块”
    ''' </summary>
    ''' <param name="iSection">扇区</param>
    ''' <param name="iBlock">块地址</param>
    ''' <param name="iReadCount">读取块数</param>
    ''' <param name="iPasswordType">密码类型 1:A类密码校验 2:B类密码校验</param>
    ''' <param name="sPassword">密码</param>
    Public Sub ReadSection(ByVal iSection As Byte, ByVal iBlock As Byte, ByVal iReadCount As Byte, ByVal iPasswordType As Byte, ByVal sPassword As System.String, ByVal oCallback As IMReaderRW_Callback) Implements ICEdit.IMReaderRW.ReadSection
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        Me.mCallback = oCallback

        If Me.mSearchReader = False Then
            '未找到发卡器
            If oCallback Is Nothing Then Exit Sub
            oCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotReader, mBufErr)
            Exit Sub
        End If

        '没有选中卡
        If Me.mIsSelectCard = False Then
            If oCallback Is Nothing Then Exit Sub
            oCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotCard, mBufErr)
            Exit Sub
        End If

        '参数检查
        Dim bResult As Boolean = True
        If iSection < 0 Or iSection > 15 Then bResult = False
        If iBlock < 0 Or iBlock > 3 Then bResult = False
        ' Bounds the read by what remains of the 4-block sector. For example, starting at block 1
        ' leaves 3 blocks, so iReadCount may be at most 48.
        Dim iReadByteLen As Integer = (4 - iBlock) * 16
        If iReadCount > iReadByteLen Then bResult = False
        If iPasswordType = 1 Or iPasswordType = 2 Then Else bResult = False

        ' The password goes through FillString with length 12 and fill character F before
        ' HexToByte turns it into the key bytes sent with the command.
        sPassword = sPassword.FillString(12, "F")

        '如果参数有误
        If bResult = False Then
            If oCallback Is Nothing Then Exit Sub
            oCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader, mBufErr)
            Exit Sub
        End If

        ' A False return means the command could not be queued. That is reported like a parameter
        ' error, and success is reported later through ReadMF1DataOver.
        bResult = mIO.Command(Me.FC502MInfo, "IC_ReadData", iSection, iBlock, iReadCount, iPasswordType, sPassword.HexToByte)
        If bResult = False Then
            If oCallback Is Nothing Then Exit Sub
            oCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader, mBufErr)
        End If

    End Sub

    ''' <summary>
    ''' 实现“写入块”
    ''' </summary>
    ''' <param name="iSection">扇区</param>
    ''' <param name="iBlock">块地址</param>
    ''' <param name="iWriteBlock">写入的块数</param>
    ''' <param name="iPasswordType">密码类型 1:A类密码校验 2:B类密码校验</param>
    ''' <param name="sPassword">密码</param>
    ''' <param name="bWriteData">写入的数据</param>
    Public Sub WriteSection(ByVal iSection As Byte, ByVal iBlock As Byte, ByVal iWriteBlock As Byte, ByVal iPasswordType As Byte, ByVal sPassword As String, ByVal bWriteData As Byte(), ByVal oCallback As IMReaderRW_Callback) Implements ICEdit.IMReaderRW.WriteSection
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        Me.mCallback = oCallback

        If Me.mSearchReader = False Then
            '未找到发卡器
            If oCallback Is Nothing Then Exit Sub
            oCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotReader)
            Exit Sub
        End If

        '没有选中卡
        If Me.mIsSelectCard = False Then
            If oCallback Is Nothing Then Exit Sub
            oCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotCard)
            Exit Sub
        End If

        '参数检查
        Dim bResult As Boolean = True
        If iSection < 0 Or iSection > 15 Then bResult = False
        If iBlock < 0 Or iBlock > 3 Then bResult = False

        ' The start block plus the block count must stay within the sector's 4 blocks. For
        ' example, block 2 with 2 blocks gives 4 and is allowed, while 3 blocks gives 5 and is
        ' rejected.
        Dim iIndex As Byte = iBlock + iWriteBlock
        If iIndex > 4 Then
            bResult = False
        ElseIf iWriteBlock * 16 > UBound(bWriteData) + 1 Then
            bResult = False
        End If
        If iPasswordType = 1 Or iPasswordType = 2 Then Else bResult = False
        sPassword = sPassword.FillString(12, "F")

        '如果参数有误
        If bResult = False Then
            If oCallback Is Nothing Then Exit Sub
            oCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader)
            Exit Sub
        End If

        '准备发送指令
        bResult = mIO.Command(Me.FC502MInfo, "IC_WriteData", iSection, iBlock, iWriteBlock, iPasswordType, sPassword.HexToByte, bWriteData)
        If bResult = False Then
            If oCallback Is Nothing Then Exit Sub
            oCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader)
        End If
    End Sub

#End Region

#Region "连接USB发卡器,自动搜索"

    Private Sub AutoSearchFC502MReader()
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        Dim COMList() As String = Nothing
        ' Lists the COM ports whose description matches the given driver string and returns how
        ' many there are.
        Dim iCount As Integer = DataCheck.GetCOMList(COMList, "USB-SERIAL CH340")
        Dim mInfo As Connect.ConnectInfo
        '初始化
        Me.mSearchReader = False
        Me.mSendSearchReaderCount = 0
        If iCount = 0 Then
            '未找到发卡器
            Me.SearchOver()
            Exit Sub
        End If

        Dim iCOMPort As Integer
        Dim sCOMName As String
        Dim i As Integer = 0
        Do While i < iCount
            sCOMName = COMList(i)
            ' Drops the first three characters of the port name, so "COM5" gives 5.
            sCOMName = sCOMName.Substring(3)
            iCOMPort = CInt(sCOMName)

            mInfo = Me.GetReaderConnInfo(iCOMPort)
            ' The counter is raised once per query sent, and each query must lead to exactly one
            ' SearchOver call from reply, timeout or error. For example, with 2 ports it counts 2,
            ' then 1, then 0, and the callback runs on the last one.
            Me.mSendSearchReaderCount += 1
            mIO.Command(mInfo, "ReadAddr")
            i += 1
        Loop

    End Sub

    Private Sub SearchOver()
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        ' Callbacks from mSearchReader and mAddr report whichever state the replies so far have
        ' left.
        Me.mSendSearchReaderCount -= 1

        If Me.mSendSearchReaderCount <= 0 Then
            If Me.mCallback Is Nothing = False Then
                Me.mCallback.SearchReaderCallback(Me.mSearchReader, CStr(Me.mAddr), ModCardEnum.e_ReaderType.eReaderFC502M, Me.mCOMPort)
            End If
        End If
    End Sub

    Private Sub SearchCardOver(ByVal oValue As Object)
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        ' oValue is read late-bound, so its IsSelected, CardType, CardByteLen and CardData members
        ' are resolved at run time.
        If oValue.IsSelected Then
            Dim iCardType As Byte = oValue.CardType
            Dim iCardByteLen As Byte = oValue.CardByteLen
            Dim bCardData As Byte() = oValue.CardData

            ' Always keeps four bytes: the last four of an 8-byte identifier, otherwise the first
            ' four.
            If iCardByteLen = 8 Then
                bCardData = bCardData.Copy(4, 4)
                iCardByteLen = 4
            Else
                bCardData = bCardData.Copy(0, 4)
                iCardByteLen = 4
            End If

            ' The bytes are reversed before being stored and converted, so GetCardByteData returns
            ' them in the reversed order.
            Array.Reverse(bCardData)
            Me.mCardByteData = bCardData

            Dim iCardNum As UInt32
            Dim iByteLen As Integer = ICEdit.CardOperate.CardByteLen
            If iByteLen = iCardByteLen Then
                iCardNum = bCardData.ToInt32
            Else
                iCardNum = bCardData.Copy(iCardByteLen - iByteLen, iByteLen).ToInt32
            End If
            ' Only a successful select sets this to True; a failed select or CloseCOM clears it.
            Me.mIsSelectCard = True
            '调整卡片类型
            If (iCardType >= 1 And iCardType <= 9) = False Then iCardType = 0
            Me.mCardData = iCardNum
            Me.mCardChipType = iCardType

            If Me.mCallback Is Nothing = False Then Me.mCallback.SearchCardCallback(True, iCardNum, iCardType)
        Else
            ' A failed select clears the selection flag, which makes later reads and writes report
            ' NotCard until a select succeeds.
            Me.mIsSelectCard = False
            If Me.mCallback Is Nothing = False Then Me.mCallback.SearchCardCallback(False, 0, ModCardEnum.eCardChipType.eUnknow)
        End If
    End Sub

    Private Sub ReadMF1DataOver(ByVal oValue As Object)
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        Dim bResultCode As Byte = oValue.IsRead
        Dim bErrCode As ModCardEnum.e_ReaderErrCode
        Dim iSection As Byte, iBlock As Byte, iReadCount As Byte, bData As Byte()

        ' Result code 1 means success, and the read bytes are passed on with -1 as the error code.
        If bResultCode = 1 Then
            iSection = oValue.Section
            iBlock = oValue.Block
            iReadCount = oValue.ReadCount
            bData = oValue.ReadData

            If Me.mCallback Is Nothing = False Then Me.mCallback.ReadSectionCallback(True, -1, bData)
            Exit Sub
        End If

        ' Code 2 maps to a password error and code 3 to no card.
        Select Case bResultCode
            Case 2
                bErrCode = ModCardEnum.e_ReaderErrCode.eReaderErrCode_Password
            Case 3
                bErrCode = ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotCard
        End Select
        If Me.mCallback Is Nothing = False Then Me.mCallback.ReadSectionCallback(False, bErrCode, mBufErr)
    End Sub

    Private Sub WriteMF1DataOver(ByVal oValue As Object)
        If Me.mUnload Then Exit Sub '如果已卸载则返回
        Dim bResultCode As Byte = oValue.IsWrite
        Dim bErrCode As ModCardEnum.e_ReaderErrCode

        ' Result code 1 means success and is reported with -1 as the error code.
        If bResultCode = 1 Then
            If Me.mCallback Is Nothing = False Then Me.mCallback.WriteSectionCallback(True, -1)
            Exit Sub
        End If

        ' Codes 2, 3 and 4 map to password error, no card and data error.
        Select Case bResultCode
            Case 2
                bErrCode = ModCardEnum.e_ReaderErrCode.eReaderErrCode_Password
            Case 3
                bErrCode = ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotCard
            Case 4
                bErrCode = ModCardEnum.e_ReaderErrCode.eReaderErrCode_DataErr
        End Select

        If Me.mCallback Is Nothing = False Then Me.mCallback.WriteSectionCallback(False, bErrCode)
    End Sub

#End Region

#Region "函数"
    ''' <summary>
    ''' 获取发卡器的连接信息
    ''' </summary>
    Private Function GetReaderConnInfo(ByVal iPort As Integer) As QuabeRix.Connect.ConnectInfo
        ' Name "USBRWFC502M" is the value the event handlers compare to pick out this reader's
        ' replies. It uses 19200 baud and a 500 ms command timeout, after which CommandTimeout is
        ' expected to be raised.
        Return New QuabeRix.Connect.ConnectInfo() With {
                   .SN = "0000000000000000", _
                   .Name = "USBRWFC502M", _
                   .Addr = 0, _
                   .ConnType = Connect.ConnectInfo.e_ConnectType.OnComm, _
                   .CommBaudrate = 19200, _
                   .CommPort = iPort, _
                   .BeginTime = Now, _
                   .EquptType = Connect.ConnectInfo.e_EquptType.FC532M, _
                   .RestartCount = 1, _
                   .TimeOutMSEL = 500}
    End Function

#End Region

End Class
