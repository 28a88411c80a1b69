' Drives a contactless card reader on a USB serial port through the native CVAPIV01.dll functions,
' behind the IMReaderRW interface. Each public call checks mUnload and stores its callback in
' mCallback. It then either reports a state or argument failure at once or hands the hardware work
' to NewTask, and the private routines report their results through mCallback. Calls build on each
' other: SearchReader must set mSearchReader, and SearchCard must select a card and record its ATQ
' and UID, before ReadSection or WriteSection will run. After CloseCOM every call returns at once.
Imports DataTool

Public Class USBRWFC502MS
    Implements IMReaderRW
    ''' <summary>
    ''' Every native call is treated as successful only when it returns 0. Buffers are passed as
    ''' their first element by reference, and iAddr is always 0 here.
    ''' </summary>
    Private Declare Function GetVersionAPI Lib "CVAPIV01.dll" (ByRef ver As Byte) As Short
    Private Declare Function MF_OpenComm Lib "CVAPIV01.dll" Alias "OpenComm" (ByVal Com As String, ByVal baudrate As Integer) As Short
    Private Declare Function MF_CloseComm Lib "CVAPIV01.dll" Alias "CloseComm" () As Short
    Private Declare Function MF_Request Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByVal mode As Byte, ByRef ATQ As Byte) As Short
    Private Declare Function MF_Anticoll Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByRef UID As Byte, ByRef status As Byte) As Short
    Private Declare Function MF_Select Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByRef UID As Byte) As Short
    Private Declare Function MF_LoadKey Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByRef Key As Byte) As Short
    Private Declare Function MF_Auth Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByVal KeyAb As Byte, ByRef UID As Byte, ByVal add_blk As Byte) As Short
    Private Declare Function MF_Read Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByVal add_blk As Byte, ByVal num_blk As Byte, ByRef buffer As Byte) As Short '读数据
    Private Declare Function MF_Write Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByVal add_blk As Byte, ByVal num_blk As Byte, ByRef buffer As Byte) As Short
    Private Declare Function SetLED Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByVal LED As Byte) As Short
    Private Declare Function ActiveBuzzer Lib "CVAPIV01.dll" (ByVal iAddr As Integer, ByVal mode As Byte, ByRef buffer As Byte) As Short

    ''' <summary>
    ''' Sounds the buzzer only while the object is open and a reader has been found. A count of 3 is
    ''' sent as 4 and other counts pass through, followed by the fixed bytes 2, 1, 0, 0.
    ''' </summary>
    Public Sub ActiveBuz(iCount As Byte) Implements IMReaderRW.ActiveBuz
        Dim arrTime(4) As Byte
        If (mUnload = False) Then
            If (mSearchReader = True) Then
                If iCount = 3 Then
                    iCount = 4
                End If
                arrTime(0) = iCount
                arrTime(1) = 2
                arrTime(2) = 1
                arrTime(3) = 0
                arrTime(4) = 0
                ActiveBuzzer(0, 4, arrTime(0))
            End If
        End If
    End Sub

    '关闭硬件
    Public Sub CloseCOM() Implements IMReaderRW.CloseCOM
        ' A second call does nothing. The port is closed only if a reader was found, and the card
        ' state and callback are cleared. Nothing in this class sets mUnload back to False, so the
        ' object cannot be reused.
        If (mUnload = False) Then
            If (mSearchReader = True) Then
                MF_CloseComm()
            End If
            mUnload = True
            mSearchReader = False
            mCardData = 0
            mCardByteData = Nothing
            mIsSelectCard = False
            mCallback = Nothing
        End If
    End Sub
    '得到发现卡的卡号-UINT
    Public Function GetCardNum() As UInteger Implements IMReaderRW.GetCardNum
        ' Both card values come from the last SearchCard: 0 and Nothing when no card was found or
        ' after CloseCOM.
        Return mCardData
    End Function
    '得到发现卡的卡号-Byte
    Public Function GetCardByteData() As Byte() Implements IMReaderRW.GetCardByteData
        Return mCardByteData
    End Function
    '得到发现卡的卡片类型
    Public Function GetCardChipType() As ModCardEnum.eCardChipType Implements IMReaderRW.GetCardChipType
        ' Always reports S50, because the chip type is not read from the card.
        Return ModCardEnum.eCardChipType.eMFCard_S50
    End Function
    '是否已经选择卡片
    Public Function IsSelectCard() As Boolean Implements IMReaderRW.IsSelectCard
        Return mIsSelectCard
    End Function
    '读取卡的数据
    Public Sub ReadSection(iSection As Byte, iBlock As Byte, iReadCount As Byte, iPasswordType As Byte, sPassword As String, oCallback As IMReaderRW_Callback) Implements IMReaderRW.ReadSection
        If (mUnload = True) Then Return

        mCallback = oCallback '得到回调
        If (mSearchReader = False) Then
            If (oCallback IsNot Nothing) Then
                oCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotReader, mBufErr)
            End If
            Return
        End If

        If (mIsSelectCard = False) Then
            If (oCallback IsNot Nothing) Then
                oCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotCard, mBufErr)
            End If
            Return
        End If
        '判断参数是否合法
        Dim bParValid As Boolean = True
        ' Sections 0 to 15 and blocks 0 to 3 are accepted. The bytes read must fit between the
        ' start block and the end of the section, so starting at block 2 allows at most (4 - 2) *
        ' 16 = 32 bytes. The key type must be 1 or 2.
        If (iSection < 0 Or iSection > 15) Then
            bParValid = False
        End If
        If (iBlock < 0 Or iBlock > 3) Then
            bParValid = False
        End If
        Dim iReadMaxLen As Integer = (4 - iBlock) * 16
        If (iReadCount > iReadMaxLen) Then
            bParValid = False
        End If
        If (iPasswordType <> 1 And iPasswordType <> 2) Then
            bParValid = False
        End If
        If (bParValid = False) Then
            If (oCallback IsNot Nothing) Then
                oCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader, mBufErr)
            End If
            Return
        End If
        '开始读卡
        NewTask(Sub()
                    ' ReadMF1Data runs with the values captured here, and its result reaches
                    ' mCallback rather than the caller of this method.
                    ReadMF1Data(iSection, iBlock, iReadCount, iPasswordType, sPassword)
                End Sub)
    End Sub
    '写卡
    Public Sub WriteSection(iSection As Byte, iBlock As Byte, iWriteBlock As Byte, iPasswordType As Byte, sPassword As String, bWriteData() As Byte, oCallback As IMReaderRW_Callback) Implements IMReaderRW.WriteSection
        If (mUnload = True) Then Return

        mCallback = oCallback '得到回调
        If (mSearchReader = False) Then
            If (oCallback IsNot Nothing) Then
                oCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotReader)
            End If
            Return
        End If
        If (mIsSelectCard = False) Then
            If (oCallback IsNot Nothing) Then
                oCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_NotCard)
            End If
            Return
        End If
        '判断参数是否合法
        Dim bParValid As Boolean = True

        If (iSection < 0 Or iSection > 15) Then
            bParValid = False
        End If
        If (iBlock < 0 Or iBlock > 3) Then
            bParValid = False
        End If
        ' The write may not pass the end of the section, so iBlock + iWriteBlock must be at most
        ' 4. bWriteData must also hold at least 16 bytes per block, so starting at block 1 with 3
        ' blocks needs 48 bytes, and it must not be Nothing.
        If (iBlock + iWriteBlock) > 4 Then
            bParValid = False
        Else
            Dim iWriteLen As Integer = iWriteBlock * 16
            If (iWriteLen > bWriteData.Length) Then
                bParValid = False
            End If
        End If
        If (iPasswordType <> 1 And iPasswordType <> 2) Then
            bParValid = False
        End If
        If (bParValid = False) Then
            If (oCallback IsNot Nothing) Then
                oCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_ParReader)
            End If
            Return
        End If
        '开始写卡
        NewTask(Sub()
                    WriteMF1Data(iSection, iBlock, iWriteBlock, iPasswordType, sPassword, bWriteData)
                End Sub)
    End Sub
    '搜索卡
    Public Sub SearchCard(oCallback As IMReaderRW_Callback) Implements IMReaderRW.SearchCard
        If (mUnload = True) Then Return
        mCallback = oCallback '得到回调
        ' Without a reader the search fails at once, with card number 0 and an unknown chip type.
        If (mSearchReader = False) Then
            If (oCallback IsNot Nothing) Then
                oCallback.SearchCardCallback(False, 0, ModCardEnum.eCardChipType.eUnknow)
            End If
            Return
        End If
        NewTask(Sub()
                    SearchCard()
                End Sub)
    End Sub
    '搜索读写器
    Public Sub SearchReader(oCallback As IMReaderRW_Callback) Implements IMReaderRW.SearchReader
        If (mUnload = True) Then Return
        mCallback = oCallback '得到回调
        ' Unlike the other calls, this one needs no reader, since the search itself sets
        ' mSearchReader.
        NewTask(Sub()
                    AutoSearchReader()
                End Sub)
    End Sub

    ''' <summary>
    ''' Replaced by each public call, so the private routines report through whichever callback was
    ''' stored last.
    ''' </summary>
    Private mCallback As IMReaderRW_Callback
    Private mAddr As Integer = 0
    Private mCOMPort As Integer = 1
    Private mSendSearchReaderCount As Integer '发送搜索读写器的次数
    Private mSearchReader As Boolean    '是否已经找到读写器
    '卡片数据
    Private mCardByteData() As Byte
    Private mCardData As UInteger
    ''' <summary>
    ''' Holds the two ATQ bytes of the selected card, which CheckSectionPassword compares again
    ''' before each read or write.
    ''' </summary>
    Private mCardType(1) As Byte
    Private mIsSelectCard As Boolean '是否已经选择了卡
    ''' <summary>
    ''' Passed as the data of every failed read callback; nothing in this class assigns it.
    ''' </summary>
    Private mBufErr() As Byte
    Private mUnload As Boolean = False    '是否已经卸载了
    Private Const BaudRate As Long = 115200
    ''' <summary>
    ''' Takes the ports GetCOMList returns for USB-SERIAL CH340 and probes them in order. Each is
    ''' opened at BaudRate, and a reader counts as found when SetLED succeeds on it. The first such
    ''' port stays open, and its number is read from the name after the first three characters, so
    ''' COM7 gives 7. Failed ports are closed, and MF_CloseComm runs before each attempt so that
    ''' only one port is open.
    ''' </summary>
    Private Sub AutoSearchReader()
        If (mUnload = True) Then Return
        Dim com_num As Integer
        Dim comlist() As String = Nothing
        Dim port_num As Integer
        port_num = DataTool.DataCheck.GetCOMList(comlist, "USB-SERIAL CH340")
        Dim strcom As String
        mSearchReader = False
        mSendSearchReaderCount = 0
        ' With no matching port, the failure callback still reports the previous mAddr and
        ' mCOMPort.
        If port_num = 0 Then
            If Not mCallback Is Nothing Then
                mCallback.SearchReaderCallback(mSearchReader, mAddr, ModCardEnum.e_ReaderType.eReaderFC502MS, mCOMPort)
            End If
        Else
            For com_num = 0 To port_num - 1 Step 1
                strcom = comlist(com_num)
                MF_CloseComm()
                If (MF_OpenComm(strcom, BaudRate) = 0) Then
                    If (SetLED(0, 1) = 0) Then
                        mSearchReader = True
                        USBRW.SetReaderType(ModCardEnum.e_ReaderType.eReaderFC502MS)
                        mCOMPort = Val(Mid(strcom, 4))
                        mAddr = 0
                        If (mCallback IsNot Nothing) Then
                            mCallback.SearchReaderCallback(mSearchReader, mAddr, ModCardEnum.e_ReaderType.eReaderFC502MS, mCOMPort)
                        End If
                        Exit For
                    Else
                        MF_CloseComm()
                    End If
                Else
                    MF_CloseComm()
                End If
            Next com_num
            If False = mSearchReader Then
                If Not mCallback Is Nothing Then
                    mCallback.SearchReaderCallback(False, 0, ModCardEnum.e_ReaderType.eReaderFC502MS, 0)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears all card state first, so a failed search leaves no card from an earlier search
    ''' selected.
    ''' </summary>
    Private Sub SearchCard()
        If (mUnload = True) Then Return
        mCardData = 0
        mIsSelectCard = False '没有搜索到卡
        Array.Clear(mCardType, 0, mCardType.Length)
        mCardByteData = Nothing
        Dim ATQ() As Byte = Nothing
        Dim UID() As Byte = Nothing
        If (SelectCard(ATQ, UID) = False) Then
            If (mCallback IsNot Nothing) Then
                mCallback.SearchCardCallback(False, 0, ModCardEnum.eCardChipType.eUnknow)
            End If
            Return
        Else
            '向上转换卡类型
            For i As Long = 0 To ATQ.Length - 1
                mCardType(i) = ATQ(i)
            Next
            ' The UID is stored reversed relative to the order the reader returned it.
            ' CheckSectionPassword reverses the fresh UID the same way before comparing.
            mCardByteData = CType(UID.Clone(), Byte()) '向上转换码 
            Array.Reverse(mCardByteData)
            ' CardOperate.CardByteLen sets how many UID bytes form the card number. With 4, all
            ' bytes are used; with 3, the bytes from index 1 on are used, which are the last 3 of
            ' the reversed UID.
            Dim lLen As Integer = CardOperate.CardByteLen
            Dim lMaxLen As Integer = 4
            If (lLen = lMaxLen) Then
                mCardData = mCardByteData.ToInt32()
            Else
                mCardData = mCardByteData.Copy(lMaxLen - lLen, lLen).ToInt32
            End If
            mIsSelectCard = True '搜索到卡
            If (mCallback IsNot Nothing) Then
                mCallback.SearchCardCallback(True, mCardData, ModCardEnum.eCardChipType.eMFCard_S50)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs request, anticollision and select on address 0, and returns False at the first step
    ''' that fails. ATQ is sized to 2 bytes and UID to 4, and the card must answer with &amp;H4 as
    ''' its first ATQ byte.
    ''' </summary>
    Private Function SelectCard(ByRef ATQ() As Byte, ByRef UID() As Byte) As Boolean
        Dim iret As Short
        Dim status As Byte
        If (mUnload = True) Then Return False
        'REQA
        ReDim ATQ(1)
        iret = MF_Request(0, 1, ATQ(0))
        If (iret <> 0) Then
            Return (False)
        End If
        If (ATQ(0) <> &H4) Then
            Return (False)
        End If
        'ANTICOLL
        ReDim UID(3)
        iret = MF_Anticoll(0, UID(0), status)
        If (iret <> 0) Then
            Return (False)
        End If
        'SELECT
        iret = MF_Select(0, UID(0))
        If (iret <> 0) Then
            Return (False)
        End If
        Return (True)
    End Function

    '显示初始化灯
    Private Sub ShowRedLED()
        If (mUnload = True) Then Return
        SetLED(0, 1)
    End Sub
    '显示正常灯
    Private Sub ShowGreenLED()
        If (mUnload = True) Then Return
        SetLED(0, 2)
    End Sub
    '输出一个扇区的块数
    Private Function GetSectionBlkCount(ByVal lSection As Integer, ByRef lBeginBlk As Integer) As Long
        If (lSection <= 31) Then
            lBeginBlk = lSection * 4
            Return (4)
        Else
            lBeginBlk = 32 * 4 + (lSection - 32) * 16
            Return (16)
        End If
    End Function

    Private Function CheckBytes(btSur() As Byte, btDes() As Byte) As Boolean
        If (btSur.Length <> btDes.Length) Then
            Return (False)
        End If
        For i As Long = 0 To btSur.Length - 1
            If (btSur(i) <> btDes(i)) Then
                Return (False)
            End If
        Next
        Return (True)
    End Function

    '检查扇区密码
    Private Function CheckSectionPassword(ByVal lSection As Byte, ByVal btKeyType As Byte, ByRef btSectionKey() As Byte) As Boolean
        Dim lBeginBlk As Long
        Dim i As Byte
        Dim lBlockCount As Long
        If (mUnload = True) Then Return False
        lBlockCount = GetSectionBlkCount(lSection, lBeginBlk)
        ' Sections above 24 are refused, so the 16-block layout past section 31 is never used
        ' here; the public calls already limit sections to 15.
        If (lSection > 24) Then
            Return (False)
        End If
        Dim iret As Short
        Dim ATQ() As Byte = Nothing
        Dim UID() As Byte = Nothing
        ' The card is selected again and must match the ATQ and reversed UID stored by SearchCard,
        ' so a card swapped since the search fails here. The UID is then reversed back, because
        ' MF_Auth takes it in reader order.
        If (SelectCard(ATQ, UID) = False) Then
            Return (False)
        End If
        If (CheckBytes(ATQ, mCardType) = False) Then
            Return (False)
        End If
        Array.Reverse(UID)
        If (CheckBytes(UID, mCardByteData) = False) Then
            Return (False)
        End If
        Array.Reverse(UID)
        Dim btSectionKeyTmp(5) As Byte
        ' For MF_Auth, key type 1 becomes &H60 and 2 becomes &H61. Other values pass unchanged,
        ' though the public calls allow only 1 and 2.
        Select Case btKeyType
            Case 1
                btKeyType = &H60
            Case 2
                btKeyType = &H61
        End Select
        '加载密钥
        For i = 0 To btSectionKey.Length - 1
            btSectionKeyTmp(i) = btSectionKey(i)
        Next
        iret = MF_LoadKey(0, btSectionKeyTmp(0))
        If (iret <> 0) Then
            Return (False)
        End If
        ' The start block goes through ByteToBCDNUM before it reaches the DLL, as the block
        ' numbers in ReadMF1Data and WriteMF1Data do.
        Dim btBeginBlk As Byte = DataTool.Conversion.ByteToBCDNUM(CByte(lBeginBlk))
        '验证密码
        iret = MF_Auth(0, btKeyType, UID(0), btBeginBlk)
        If (iret <> 0) Then
            Return (False)
        End If
        Return (True)
    End Function

    '读第数据
    Private Sub ReadMF1Data(ByVal iSection As Byte, ByVal iBlock As Byte, ByVal iReadCount As Byte, ByVal iPasswordType As Byte, ByVal sPassword As String)
        If (mUnload = True) Then Return

        ' The password text is filled to 12 characters with F and then read as hex to give the key
        ' bytes.
        sPassword = DataTool.StringExtensions.FillString(sPassword, 12, "F")
        Dim btSectionKey() As Byte = DataTool.StringExtensions.HexToByte(sPassword)

        If Not CheckSectionPassword(iSection, iPasswordType, btSectionKey) Then
            If (mCallback IsNot Nothing) Then
                mCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_Password, mBufErr)
            End If
            Return
        End If

        '验证密码成功-开始读取数据-每一次最大可以读4个块
        Dim iret As Short
        Dim arrRead(63) As Byte
        ' The number of blocks to read is iReadCount / 16 rounded up and capped at 4, the capacity
        ' of the 64-byte arrRead. For example, 20 bytes need 2 blocks and 64 bytes need 4.
        Dim ilenReadBlock As Byte = CByte(iReadCount \ 16)
        If iReadCount Mod 16 > 0 Then
            ilenReadBlock = ilenReadBlock + 1
        End If
        If ilenReadBlock > 4 Then
            ilenReadBlock = 4
        End If

        ' The absolute block number is iSection * 4 + iBlock, so section 3, block 1 gives block
        ' 13.
        Dim btBlk As Byte = DataTool.Conversion.ByteToBCDNUM(CByte(iSection * 4 + iBlock))

        iret = MF_Read(0, btBlk, ilenReadBlock, arrRead(0))
        ' On success only the first iReadCount bytes are returned, with -1 as the error code. A
        ' count of 0 yields an empty array.
        If (iret = 0) Then
            '读取数据成功
            Dim vData(iReadCount - 1) As Byte
            For m As Integer = 0 To iReadCount - 1
                vData(m) = arrRead(m)
            Next
            If (mCallback IsNot Nothing) Then
                mCallback.ReadSectionCallback(True, -1, vData)
            End If
        Else
            '读取卡错误
            If (mCallback IsNot Nothing) Then
                mCallback.ReadSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_DataErr, mBufErr)
            End If
        End If
    End Sub

    '写第数据
    Private Sub WriteMF1Data(ByVal iSection As Byte, ByVal iBlock As Byte, ByVal iWriteBlock As Byte, ByVal iPasswordType As Byte, ByVal sPassword As String, ByVal bWriteData() As Byte)
        If (mUnload = True) Then Return
        sPassword = DataTool.StringExtensions.FillString(sPassword, 12, "F")
        Dim btSectionKey() As Byte = DataTool.StringExtensions.HexToByte(sPassword)
        If Not CheckSectionPassword(iSection, iPasswordType, btSectionKey) Then
            If (mCallback IsNot Nothing) Then
                mCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_Password)
            End If
            Return
        End If
        '验证密码成功-开始写数据-
        Dim iret As Short, btBlk As Byte
        ' Writes iWriteBlock blocks from the start of bWriteData, beginning at block iSection * 4
        ' + iBlock. Success reports -1, and any nonzero result from MF_Write reports
        ' eReaderErrCode_DataErr.
        btBlk = DataTool.Conversion.ByteToBCDNUM(CByte(iSection * 4 + iBlock))
        iret = MF_Write(0, btBlk, iWriteBlock, bWriteData(0))
        If (iret = 0) Then
            '写数据成功 
            If (mCallback IsNot Nothing) Then
                mCallback.WriteSectionCallback(True, -1)
            End If
        Else
            '写卡错误
            If (mCallback IsNot Nothing) Then
                mCallback.WriteSectionCallback(False, ModCardEnum.e_ReaderErrCode.eReaderErrCode_DataErr)
            End If
        End If
    End Sub

End Class
