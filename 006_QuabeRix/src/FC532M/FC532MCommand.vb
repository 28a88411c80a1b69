' Builds request frames for the FC-532M card reader and decodes its replies into values raised
' through the connection's event sink. Each operation is a pair: a builder sets the base command
' code and calls CreateFrame with a command type, an index and an optional payload; the matching
' _Return method checks the reply and sets both oRtn.Over and the base mOver. Replies that only
' acknowledge go through IsOKData, while data replies go through CheckDataType, which expects the
' reply type to be the request type plus &H30. The read-card pair shares state through two fields,
' so IC_ReadData must run before IC_ReadData_Return for the reply to carry the right password.
Namespace FC532M
Public Class FC532MCommand
    Inherits Command.ReaderCommand

    ''' <summary>
    ''' Doubles as the hex-character length of an IC password, the frame length of the data-rule
    ''' command, the expected length of its reply, and the index of the block-data-index byte in the
    ''' check-password reply.
    ''' </summary>
    Const ICPasswordLen As Integer = 12
    ''' <summary>
    ''' Set by IC_ReadData and echoed back by IC_ReadData_Return, because the reply payload does not
    ''' carry the password; a later IC_ReadData call overwrites it.
    ''' </summary>
    Private mICSectionPassword As Byte()
    ''' <summary>
    ''' Saved beside mICSectionPassword for the same reason; it holds 1 or 2, the only types
    ''' IC_ReadData accepts.
    ''' </summary>
    Private mICSectionPasswordType As Byte
    Public Sub New(ByVal oInfo As Connect.ConnectInfo)
        MyBase.New(oInfo)
    End Sub
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return "FC-532M"
        End Get
    End Property

    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UShort, ByVal iReocrdMode As Byte)
    End Sub

    Protected Overrides Sub UpdateWriteCmdTimeData()
    End Sub

    Protected Function CheckDataType(ByVal oData As Packet.IMPacketData, ByVal lCmdType As Integer, ByVal lCmdIndex As Integer, ByVal lLen As Integer) As Boolean
        If mOnlyDecompile Then
            Return oData.DataLen = lLen
        End If
        ' Reply type = request type + &H30, so type 2 card commands answer with &H32.
        lCmdType += &H30S
        If (oData.CmdType = lCmdType And oData.CmdIndex = lCmdIndex) And oData.DataLen = lLen Then
            Return True
        Else
            Return False
        End If
    End Function

#Region "功能命令"
#Region "设置地址"
    ''' <summary>
    ''' Always returns True; the one-byte address goes out as type 1, index &amp;HF1, and mParValue
    ''' keeps the requested value for the base class.
    ''' </summary>
    Public Function WriteAddr(ByVal iAddr As Byte) As Boolean
        MyBase.mCommandCode = 0
        MyBase.mParValue = iAddr
        Dim bData(0) As Byte
        bData(0) = iAddr
        MyBase.CreateFrame(&H1S, &HF1S, 1, bData)
        Return True
    End Function
    Public Sub WriteAddr_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region

#Region "读取地址"
    ''' <summary>
    ''' Uses the literal command code 1 instead of an enum member; ReadAddr_Return raises the single
    ''' reply byte as the address.
    ''' </summary>
    Public Function ReadAddr() As Boolean
        MyBase.mCommandCode = 1
        MyBase.CreateFrame(1, 1)
        Return True
    End Function
    Public Sub ReadAddr_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 1, 1)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return
        Dim iCmdData As Byte = oData.CmdData(0)
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCmdData)
    End Sub
#End Region

#Region "读取设备硬件版本号"
    ''' <summary>
    ''' The version reply holds four ASCII digits, decoded by ReadEquptVer_Return.
    ''' </summary>
    Public Function ReadEquptVer() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        MyBase.CreateFrame(1, 3)
        Return True
    End Function
    Public Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 3, 4)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return '表示未完成,终止解析;
        Dim iString As String = gASCII.GetString(oData.CmdData)
        ' The first two characters become the integer part and the last two the fraction, so
        ' "0102" gives "01.02", which parses to 1.02; InvariantCulture keeps the dot as the
        ' decimal separator whatever the system locale.
        Dim iCmdData As Double = Double.Parse(Mid(iString, 1, 2) & "." & Mid(iString, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCmdData)
    End Sub
#End Region
#End Region
#Region "基础命令"
#Region "写入创建日期"
    ''' <summary>
    ''' The year is stored as an offset from 2000 so it fits one byte; all three bytes go through
    ''' ByteToBCDNUM before framing, and ReadCreateDate_Return reverses this with BCDToByte.
    ''' </summary>
    Public Function WriteCreateDate(ByVal oDate As Date) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdWriteCreateDate
        Dim bData(2) As Byte
        bData(0) = oDate.Year - 2000
        bData(1) = oDate.Month
        bData(2) = oDate.Day
        bData = ByteToBCDNUM(bData)
        MyBase.CreateFrame(&H1S, &H4, 3, bData)
        Return True
    End Function
    Public Sub WriteCreateDate_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region
#Region "读取创建日期"
    ''' <summary>
    ''' Read indices in this region are the matching write index plus &amp;H80, here 4 becomes
    ''' &amp;H84.
    ''' </summary>
    Public Function ReadCreateDate() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdReadCreateDate
        MyBase.CreateFrame(1, &H84S)
        Return True
    End Function
    Public Sub ReadCreateDate_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H84S, 3)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return '表示未完成,终止解析;
        Dim iCmdData() As Byte = oData.CmdData
        iCmdData = BCDToByte(iCmdData)
        ' A reply whose decoded month or day does not form a valid date makes the Date constructor
        ' throw; the catch still raises the event, with Date.MinValue as the result.
        Try
            Dim iCmdDate As New Date(2000 + iCmdData(0), iCmdData(1), iCmdData(2))
            oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCmdDate)
        Catch ex As Exception
            oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, Date.MinValue)
        End Try
    End Sub

#End Region
#Region "写入读卡器能操作的卡类型"
    ''' <summary>
    ''' The BitArray is packed into two bytes, bits 0 to 7 into the first byte and 8 to 15 into the
    ''' second; a BitArray of more than 16 bits makes CopyTo throw ArgumentException.
    ''' </summary>
    Public Function SetReaderInfo(ByVal iCardType As BitArray) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInfo
        Dim oCmdData(1) As Byte
        iCardType.CopyTo(oCmdData, 0)
        ' Reversing puts the byte with bits 8 to 15 first; GetReaderInfo_Return reverses the reply
        ' the same way before rebuilding the BitArray, so both sides use the same bit numbering.
        Array.Reverse(oCmdData)
        MyBase.CreateFrame(1, 5, 2, oCmdData)
        Return True
    End Function
    Public Sub SetReaderInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region
#Region "读取读卡器能操作的卡类型"
    Public Function GetReaderInfo() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInfo
        MyBase.CreateFrame(1, &H85S)
        Return True
    End Function
    Public Sub GetReaderInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H85S, 2)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return '表示未完成,终止解析;
        Dim oCmdData() As Byte = oData.CmdData
        Array.Reverse(oCmdData)
        Dim iCmdData As New BitArray(oCmdData)
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCmdData)
    End Sub
#End Region
#Region "设置读卡器输出的卡号"
    ''' <summary>
    ''' The two bytes are sent as given; GetReaderOutput_Return hands back the raw two-byte reply
    ''' without decoding it.
    ''' </summary>
    Public Function SetReaderOutput(ByVal iCardByteType As Byte, ByVal iCardDataOrder As Byte) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdSetReaderOutput
        Dim oCmdData As Byte() = {iCardByteType, iCardDataOrder}
        MyBase.CreateFrame(1, 6, 2, oCmdData)
        Return True
    End Function
    Public Sub SetReaderOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region
#Region "读取读卡器输出的卡号定义"
    Public Function GetReaderOutput() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdGetReaderOutput
        MyBase.CreateFrame(1, &H86S)
        Return True
    End Function
    Public Sub GetReaderOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H86S, 2)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return '表示未完成,终止解析;
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, oData.CmdData)
    End Sub
#End Region
#Region "设置所有卡的认证密码"
    ''' <summary>
    ''' Builds a fixed 29-byte payload: use flag, sector, six password bytes, sector check type,
    ''' password type, check-block flag, check length, block data index, then a 16-byte check block
    ''' area. GetICCheckPassword_Return reads these same offsets.
    ''' </summary>
    Public Function SetICCheckPassword(ByVal iUse As Boolean, ByVal iSection As Byte, ByVal iSectionCheckType As Byte, ByVal sPassword As String, ByVal iPasswordType As Byte, ByVal iCheckBlockUse As Boolean, ByVal iBlockDataIndex As Byte, ByVal iCheckDataLen As Byte, ByVal sCheckBlock As String) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdSetICCheckPassword
        sPassword = CheckHexLen(sPassword, ICPasswordLen)
        ' With the check block off, the length is forced to 0 so sCheckBlock is ignored and the
        ' whole 16-byte area becomes zeros.
        If iCheckBlockUse = False Then
            iCheckDataLen = 0
        Else
            If iCheckDataLen > 0 Then
                ' The check block is given in hex, two characters per byte, so a length of 4 asks
                ' CheckHexLen for 8 characters.
                sCheckBlock = CheckHexLen(sCheckBlock, iCheckDataLen * 2)
            End If
        End If
        Dim iList As New List(Of Byte)(30)
        If iUse = True Then iList.Add(&H1S) Else iList.Add(0)
        iList.Add(iSection)
        iList.AddRange(HexToByte(sPassword))
        iList.Add(iSectionCheckType)
        iList.Add(iPasswordType)
        iList.Add(IIf(iCheckBlockUse = True, &H1S, 0))
        iList.Add(iCheckDataLen)
        iList.Add(iBlockDataIndex)
        If iCheckDataLen > 0 Then iList.AddRange(HexToByte(sCheckBlock))
        ' Pads the check block area to 16 bytes: with a check length of 4 the four data bytes are
        ' followed by 12 zero bytes, giving the fixed total of 29.
        iCheckDataLen = 16 - iCheckDataLen
        If iCheckDataLen > 0 Then
            Dim oTemp(iCheckDataLen - 1) As Byte
            iList.AddRange(oTemp)
        End If
        MyBase.CreateFrame(1, 7, 29, iList.ToArray)
        Return True
    End Function
    Public Sub SetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region
#Region "获得所有卡的认证密码"
    Public Function GetICCheckPassword() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdGetICCheckPassword
        MyBase.CreateFrame(1, &H87S)
        Return True
    End Function
    Public Sub GetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H87S, 29)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return '表示未完成,终止解析;
        Dim iCmdData() As Byte = oData.CmdData
        ' Offsets mirror SetICCheckPassword: bytes 2 to 7 are the password, 8 to 11 the check
        ' type, password type, check flag and check length, byte 12 the block data index, and
        ' bytes 13 to 28 the check block.
        Dim iCmdPassword As Byte() = iCmdData.Copy(2, 6)
        Dim iBlockData As Byte() = iCmdData.Copy(13, 16)
        Dim iCard As New With {.Data = iCmdData,
                               .Use = (iCmdData(0) = 1),
                               .Section = iCmdData(1),
                               .SectionCheckType = iCmdData(8),
                               .Password = iCmdPassword,
                               .PasswordType = iCmdData(9),
                               .CheckBlockUse = (iCmdData(10) = 1),
                               .BlockDataIndex = iCmdData(ICPasswordLen),
                               .CheckDataLen = iCmdData(11),
                               .CheckBlock = iBlockData}
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCard)
    End Sub
#End Region
#Region "设置IC卡数据规则"
    ''' <summary>
    ''' Builds use flag, sector, six password bytes, sector check type, password type, card byte
    ''' length and card data index; the length passed to CreateFrame is the constant 12, which
    ''' equals that byte count when the password yields six bytes.
    ''' </summary>
    Public Function SetICCardDataRule(ByVal iUse As Boolean, ByVal iSection As Byte, ByVal iSectionCheckType As Byte, ByVal sPassword As String, ByVal iPasswordType As Byte, ByVal iCardByteLen As Byte, ByVal iCardDataIndex As Byte) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdSetICCardDataRule
        sPassword = CheckHexLen(sPassword, ICPasswordLen)
        Dim iList As New List(Of Byte)(30)
        If iUse = True Then iList.Add(&H1S) Else iList.Add(0)
        iList.Add(iSection)
        iList.AddRange(HexToByte(sPassword))
        iList.Add(iSectionCheckType)
        iList.Add(iPasswordType)
        iList.Add(iCardByteLen)
        iList.Add(iCardDataIndex)
        MyBase.CreateFrame(1, 8, ICPasswordLen, iList.ToArray)
        Return True
    End Function
    Public Sub SetICCardDataRule_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region
#Region "读取IC卡数据规则"
    Public Function GetICCardDataRule() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdGetICCardDataRule
        MyBase.CreateFrame(1, &H88S)
        Return True
    End Function
    Public Sub GetICCardDataRule_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        ' The reply has the same 12-byte layout as the request, so the same offsets are read back;
        ' bytes 10 and 11 are the card byte length and data index.
        oRtn.Over = CheckDataType(oData, 1, &H88S, ICPasswordLen)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return
        Dim iCmdData() As Byte = oData.CmdData
        Dim iCmdPassword As Byte() = iCmdData.Copy(2, 6)
        Dim iCard As New With {.Data = iCmdData,
                               .Use = (iCmdData(0) = 1),
                               .Section = iCmdData(1),
                               .SectionCheckType = iCmdData(8),
                               .Password = iCmdPassword,
                               .PasswordType = iCmdData(9),
                               .CardByteLen = iCmdData(10),
                               .CardDataIndex = iCmdData(11)}
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCard)
    End Sub
#End Region
#End Region

#Region "文件存取解析生成系列"
    ''' <summary>
    ''' Every record is decoded as a card record: an FC532MCardRecord is created through Activator
    ''' and fills itself from the raw bytes via SetBytes; iRecordCode is not consulted.
    ''' </summary>
    Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
        Dim oType As Record.eRecordType = Record.eRecordType.eCardRecord
        If oType = -1 Then
            Return False
        End If

        Dim oT As Type = GetType(FC532MCardRecord)
        oRecord = Activator.CreateInstance(oT)
        oRecord.SetBytes(oType, bData)
        Return True
    End Function
#End Region

#Region "TTL输出功能"
    ''' <summary>
    ''' Payload is the enable flag followed by four setting codes passed through unchanged;
    ''' GetTTLOutput_Return reads the same five-byte layout back.
    ''' </summary>
    Public Function SetTTLOutput(ByVal bUse As Boolean, ByVal iBaudrate As Byte, ByVal iParity As Byte, ByVal iDataBit As Byte, ByVal iStopBit As Byte) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdSetTTLOutput
        Dim oCmdData(4) As Byte
        If bUse = True Then oCmdData(0) = 1
        oCmdData(1) = iBaudrate '波特率
        oCmdData(2) = iParity '校验位
        oCmdData(3) = iDataBit '数据位
        oCmdData(4) = iStopBit '停止位
        MyBase.CreateFrame(1, 9, 5, oCmdData)
        Return True
    End Function
    Public Sub SetTTLOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region
#Region "TTL输出获取"
    Public Function GetTTLOutput() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdGetTTLOutput
        MyBase.CreateFrame(1, &H89S)
        Return True
    End Function
    Public Sub GetTTLOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H89S, 5)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return
        Dim iCmdData() As Byte = oData.CmdData
        Dim iCard As New With {.Data = iCmdData,
                               .Use = (iCmdData(0) = 1),
                               .Baudrate = iCmdData(1),
                               .Parity = iCmdData(2),
                               .DataBit = iCmdData(3),
                               .StopBit = iCmdData(4)}
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCard)
    End Sub
#End Region

#Region "格式化"
    ''' <summary>
    ''' Sent as type 1 with index &amp;HFF and no payload; the reply is only checked as an
    ''' acknowledgement.
    ''' </summary>
    Public Function Format() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        MyBase.CreateFrame(1, &HFFS)
        Return True
    End Function
    Public Sub Format_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region

#Region "设置蜂鸣器"
    ''' <summary>
    ''' More than 10 returns False before any frame is built, though the command code has already
    ''' been set.
    ''' </summary>
    Public Function ActiveBuzzer(ByVal iCount As Byte) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdActiveBuzzer
        If iCount > 10 Then Return False
        MyBase.CreateFrame(1, 10, 1, New Byte() {iCount})
        Return True
    End Function
    Public Sub ActiveBuzzer_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region

#Region "设置指示灯"
    ''' <summary>
    ''' The one-byte type is sent unchecked.
    ''' </summary>
    Public Function ActiveLED(ByVal iType As Byte) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdActiveLED
        MyBase.CreateFrame(1, 11, 1, New Byte() {iType})
        Return True
    End Function
    Public Sub ActiveLED_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = MyBase.IsOKData(oEvents, oData)
        MyBase.mOver = oRtn.Over
    End Sub
#End Region


#Region "型_卡片相关命令"
#Region "选卡"
    ''' <summary>
    ''' Card commands use command type 2, so replies arrive as &amp;H32.
    ''' </summary>
    Public Function IC_SelectCard() As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdIC_SelectCard
        MyBase.CreateFrame(2, 0)
        Return True
    End Function
    Public Sub IC_SelectCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 13-byte reply is read as a selected flag, card type, card byte length and the card
        ' data bytes 3 to 10.
        oRtn.Over = CheckDataType(oData, 2, 0, 13)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return
        Dim iCmdData() As Byte = oData.CmdData
        Dim iCard As New With {.Data = iCmdData,
                               .IsSelected = (iCmdData(0) = 1),
                               .CardType = iCmdData(1),
                               .CardByteLen = iCmdData(2),
                               .CardData = iCmdData.Copy(3, 8)}
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCard)
    End Sub
#End Region

#Region "读卡数据"
    ''' <summary>
    ''' Sectors 0 to 31 allow blocks 0 to 3 and sectors 32 to 39 allow blocks 0 to 15; the read
    ''' count is capped at 64, the password type must be 1 or 2, and the password must be exactly
    ''' six bytes. Any failure returns False without building a frame.
    ''' </summary>
    Public Function IC_ReadData(ByVal iSection As Byte, ByVal iBlock As Byte, ByVal iReadCount As Byte, ByVal iPasswordType As Byte, ByVal iPassword As Byte()) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdIC_ReadData
        Dim iList As New List(Of Byte)(10)
        If iSection > 39 Then Return False
        If iSection <= 31 Then
            If iBlock > 3 Then Return False
        Else
            If iBlock > 15 Then Return False
        End If
        If iReadCount > 64 Then Return False
        If iPasswordType > 2 Or iPasswordType = 0 Then Return False
        If iPassword.Length <> 6 Then Return False
        iList.Add(iSection)
        iList.Add(iBlock)
        iList.Add(iReadCount)
        iList.Add(iPasswordType)
        iList.AddRange(iPassword)
        ' Kept for IC_ReadData_Return, which adds them to the raised result.
        mICSectionPasswordType = iPasswordType
        mICSectionPassword = iPassword
        ' The payload is four header bytes plus the six password bytes, so iList.Count is always
        ' 10 here.
        MyBase.CreateFrame(2, 1, iList.Count, iList.ToArray)
        Return True
    End Function
    Public Sub IC_ReadData_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        ' The type and index are compared directly and the length is not, because the reply length
        ' depends on whether and how much data was read.
        oRtn.Over = (oData.CmdType = &H32S And oData.CmdIndex = 1)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return
        Dim iCmdData() As Byte = oData.CmdData
        ' ReadData starts as the whole reply; anonymous-type properties in Visual Basic are
        ' writable unless marked Key, which lets the next line narrow it.
        Dim iCard As New With {.Data = iCmdData,
                               .IsRead = iCmdData(0),
                               .Section = iCmdData(1),
                               .Block = iCmdData(2),
                               .ReadCount = iCmdData(3),
                               .ReadData = iCmdData,
                               .Password = mICSectionPassword,
                               .PasswordType = mICSectionPasswordType}
        ' When byte 0 is 1, ReadData becomes ReadCount bytes starting at offset 4, after the
        ' status, sector, block and count header; otherwise the raw reply is returned unchanged.
        If iCard.IsRead = 1 Then iCard.ReadData = iCmdData.Copy(4, iCard.ReadCount)
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iCard)
    End Sub
#End Region
#Region "写入数据卡"
    ''' <summary>
    ''' Uses the same sector, block, password type and password checks as IC_ReadData, but allows at
    ''' most 4 blocks, and the data must be exactly 16 bytes per block. For example, 2 blocks need
    ''' 32 bytes, giving a payload of 4 + 6 + 32 = 42 bytes.
    ''' </summary>
    Public Function IC_WriteData(ByVal iSection As Byte, ByVal iBlock As Byte, ByVal iWriteBlockCount As Byte, ByVal iPasswordType As Byte, ByVal iPassword As Byte(), ByVal bWriteData As Byte()) As Boolean
        MyBase.mCommandCode = ConnectMain.eCommandCode.cmdIC_WriteData
        Dim iList As New List(Of Byte)(90)
        If iSection > 39 Then Return False
        If iSection <= 31 Then
            If iBlock > 3 Then Return False
        Else
            If iBlock > 15 Then Return False
        End If
        If iWriteBlockCount > 4 Then Return False
        If iPasswordType > 2 Or iPasswordType = 0 Then Return False
        If iPassword.Length <> 6 Then Return False
        If bWriteData.Length <> iWriteBlockCount * 16 Then Return False '返回长度不等于块数,则错误
        iList.Add(iSection)
        iList.Add(iBlock)
        iList.Add(iWriteBlockCount)
        iList.Add(iPasswordType)
        iList.AddRange(iPassword)
        iList.AddRange(bWriteData)
        MyBase.CreateFrame(2, 2, iList.Count, iList.ToArray)
        Return True
    End Function
    Public Sub IC_WriteData_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.IMPacketData, ByVal oRtn As Command.CommandReturn)
        ' The write reply is always four bytes: status, sector, block and block count, with no
        ' data echoed.
        oRtn.Over = CheckDataType(oData, 2, 2, 4)
        MyBase.mOver = oRtn.Over
        If oRtn.Over = False Then Return
        Dim iCmdData() As Byte = oData.CmdData
        Dim iTemp As New With {.Data = iCmdData,
                               .IsWrite = iCmdData(0),
                               .Section = iCmdData(1),
                               .Block = iCmdData(2),
                               .WriteBlockCount = iCmdData(3)}
        oEvents.RaiseCommandAchieve(MyBase.mInfo, MyBase.mCommandCode, iTemp)
    End Sub
#End Region
#End Region

End Class
End Namespace
