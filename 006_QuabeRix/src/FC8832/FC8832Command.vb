' Builds request frames for the FC8832 controller and decodes its replies, on top of the
' FC8800Command pipeline. A command method records mCommandCode (often also mParValue), builds one
' or more frames through CreateFrame, which adds 64 to the command type, and usually returns True.
' The matching _Return method checks the reply's type, index, parameter and length (CheckDataType
' expects the unshifted type plus 80), sets oRtn.Over and mOver, and raises RaiseCommandAchieve
' with the decoded value. Multi-packet commands (card lists, reader lists, records) collect
' payloads in mDatabuf, compare mProgressValue with mProgressMaxCount, and step to the next queued
' frame with CommandNex and oRtn.SendNew. ReadRecord runs a three-step exchange whose position is
' kept in mReadRecordStep.
Imports QuabeRix.FC8832
Imports QuabeRix.Packet
Imports QuabeRix.FC8800
Imports QuabeRix.Command

Namespace FC8832
''' <summary>
''' Requests built through this class's CreateFrame get 64 added to their type byte, and replies are
''' matched with 80 added to the same unshifted type.
''' </summary>
Public Class FC8832Command
    Inherits FC8800Command

    ''' <summary>
    ''' Only forwards the connection info to the base constructor; no FC8832-specific state is set
    ''' up here.
    ''' </summary>
    Public Sub New(oInfo As QuabeRix.Connect.ConnectInfo)
        MyBase.New(oInfo)
    End Sub

    Public Overrides ReadOnly Property TypeName As String
        Get
            Return "FC8832"
        End Get
    End Property

    'Inh///////////////////////////////////////////////////////////////////////////////////////
#Region "继承"

    ''' <summary>
    ''' 创建新的指令包
    ''' </summary>
    Protected Overrides Function CreateFrame(iCmdType As Integer, iCmdIndex As Integer, iCmdPar As Integer, iDataLen As Integer, bDatas() As Byte) As IMPacketData
        ' Shifts request types into the FC8832 range: type 1 is sent as 0x41 and type 7 as 0x47.
        ' Code that must send an unshifted type calls MyBase.CreateFrame directly, as
        ' SearchEquptOnNetNum and SetEquptNetNum do.
        iCmdType += 64
        Return MyBase.CreateFrame(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
    End Function
    ''' <summary>
    ''' 创建新的指令包
    ''' </summary>
    Protected Overloads Function CreateFrame(iCmdType As Integer, iCmdIndex As Integer, iCmdPar As Integer) As IMPacketData
        ' Shorthand for frames with no payload (length 0, data Nothing). It still resolves to the
        ' overriding CreateFrame, so the +64 shift applies.
        Return CreateFrame(iCmdType, iCmdIndex, iCmdPar, 0, Nothing)
    End Function

    ''' <summary>
    ''' 检查返回包是否为要求的指令
    ''' </summary>
    Protected Function CheckDataType(oData As IMPacketData, lCmdType As Integer, lCmdIndex As Integer, lCmdPar As Integer, lLen As Integer) As Boolean
        ' A request of type 1 (sent as 0x41) is answered as 0x51. All four fields must match,
        ' including the exact payload length, and any mismatch returns False. The _Return handlers
        ' then leave oRtn.Over False and decode nothing.
        lCmdType += 80
        If oData.CmdType = lCmdType And
            oData.CmdIndex = lCmdIndex And
            oData.CmdPar = lCmdPar And
            oData.DataLen = lLen Then

            Return True
        End If
        Return False
    End Function
#End Region
    'Sys///////////////////////////////////////////////////////////////////////////////////////
#Region "标识号"

    ''' <summary>
    ''' 写入控制器SN号
    ''' </summary>
    ''' <param name="sSN"></param>
    ''' <param name="sPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteSN(sSN As String, sPassword As String) As Boolean
        ' The password must equal a fixed hex constant exactly. Otherwise no frame is built, False
        ' is returned, and mCommandCode is left as it was.
        If sPassword <> "D7634671401A4011" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN

        Dim bPW() As Byte = ModTool.HexToByte("D7634671401A4011")
        Dim iSNData() As Byte = ModTool.gASCII.GetBytes(sSN)
        ' The payload is 24 bytes: the first 5 bytes of the decoded constant, then 16 ASCII bytes
        ' of the serial number at offsets 5–20, then the constant's bytes 5–7 at offsets 21–23.
        ' sSN must encode to at least 16 ASCII bytes or Array.Copy throws; bytes beyond 16 are
        ' dropped.
        Dim bSNData(23) As Byte
        Array.Copy(bPW, bSNData, 5)
        Array.Copy(iSNData, 0, bSNData, 5, 16)
        Array.Copy(bPW, 5, bSNData, 21, 3)
        ' Sent as type 1 (0x41 on the wire), index 1, parameter 0xF0, carrying the 24-byte
        ' payload.
        Me.CreateFrame(&H1, &H1, &HF0, 24, bSNData)
        Return True
    End Function
    Public Sub WriteSN_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' Completion is whatever IsOKData reports for the reply. No decoded value is raised by
        ' this handler.
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function WriteSN_Bro(sSN As String, sPassword As String) As Boolean
        ' The password test uses a different constant from WriteSN, but the payload is built from
        ' the same constant with the same 24-byte layout. Only the header differs: type 0x81,
        ' which CreateFrame turns into 0xC1, index 0xD1, parameter 0xF7. The broadcast flag is
        ' also set.
        If sPassword <> "9FA90B8D578A0829" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN

        Dim bPW() As Byte = ModTool.HexToByte("D7634671401A4011")
        Dim iSNData() As Byte = ModTool.gASCII.GetBytes(sSN)
        Dim bSNData(23) As Byte
        Array.Copy(bPW, bSNData, 5)
        Array.Copy(iSNData, 0, bSNData, 5, 16)
        Array.Copy(bPW, 5, bSNData, 21, 3)
        Me.CreateFrame(&H81, &HD1, &HF7, 24, bSNData)
        ' Marks the request as a broadcast; WriteSN leaves this flag alone.
        mBroadcast = True
        Return True
    End Function
    Public Sub WriteSN_Bro_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' 读取标识号
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadSN(bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSN
        CreateFrame(&H1, &H2, &H0)

        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub ReadSN_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The reply must carry exactly 16 bytes (0x10), which are decoded as ASCII text and raised
        ' as the serial number.
        oRtn.Over = CheckDataType(oData, &H1, &H2, &H0, &H10)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sSN As String = ModTool.gASCII.GetString(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sSN)
    End Sub
#End Region
    'Con///////////////////////////////////////////////////////////////////////////////////////
#Region "通信密码"

    Public Function WriteConnPassword(sPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword
        ' The new password goes through CheckHexLen with length 8. The result is kept in mParValue
        ' and mNewPassword and decoded into the 4-byte payload (8 hex digits give 4 bytes), which
        ' matches the frame length.
        mParValue = ModTool.CheckHexLen(sPassword, 8)
        mNewPassword = CStr(mParValue)
        Dim bData() As Byte = ModTool.HexToByte(CStr(mParValue))
        CreateFrame(&H1, &H3, &H0, 4, bData)
        Return True
    End Function
    Public Sub WriteConnPassword_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function ReadConnPassword(sCheckPassword As String, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
        ' The current password is passed as 14 hex digits, i.e. 7 bytes, which is the payload
        ' length declared for the frame.
        Dim bData() As Byte = ModTool.HexToByte(ModTool.CheckHexLen(sCheckPassword, 14))
        CreateFrame(&H1, &H4, &H0, 7, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub ReadConnPassword_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' A matching reply carries the 4-byte password. It is raised to listeners as an 8-digit
        ' hex string produced by ByteToHex.
        oRtn.Over = CheckDataType(oData, &H1, &H4, &H0, &H4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sPassword As String = ModTool.ByteToHex(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sPassword)
    End Sub

    Public Function DeleteConnPassword(sCheckPassword As String, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteConnPassword
        ' After deletion the expected password is eight "F" characters. It is stored in
        ' mNewPassword before the request is built.
        mNewPassword = New String("F"c, 8)
        Dim bData() As Byte = ModTool.HexToByte(ModTool.CheckHexLen(sCheckPassword, 14))
        CreateFrame(&H1, &H5, &H0, 7, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub DeleteConnPassword_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region
    'TCP///////////////////////////////////////////////////////////////////////////////////////
#Region "TCP"

    Public Function GetTCPInfo(bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPInfo
        CreateFrame(&H1, &H6, &H0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub GetTCPInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)

        ' The reply must carry 0x89 = 137 bytes, all handed to TCPInfo_FC8000.SetByte.
        ' SearchEquptOnNetNum_Return uses the same 137-byte test.
        oRtn.Over = CheckDataType(oData, &H1, &H6, &H0, &H89)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim oTCP As New TCPInfo_FC8000
        oTCP.SetByte(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTCP)
    End Sub

    Public Function SetTCPInfo(oTCP As TCPInfo, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPInfo

        ' The TCPInfo argument is converted to TCPInfo_FC8000, so any other TCPInfo subtype fails
        ' at this conversion. The frame length is whatever GetBytes returns.
        Dim oFC As TCPInfo_FC8000 = oTCP
        Dim iPar() As Byte = oFC.GetBytes
        CreateFrame(&H1, &H6, &H1, iPar.Length, iPar)

        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetTCPInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function SetTCPMAC(oTCP As TCPInfo, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPMAC

        Dim oFC As TCPInfo_FC8000 = oTCP
        Dim iPar() As Byte = oFC.GetBytes
        ' Same payload as SetTCPInfo; only parameter 0xF1 distinguishes the MAC write from the
        ' full write.
        CreateFrame(&H1, &H6, &HF1, iPar.Length, iPar)

        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetTCPMAC_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

#End Region
    'Sys///////////////////////////////////////////////////////////////////////////////////////
#Region "系统"

    ''' <summary>
    ''' 读取设备使用期限
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadEquptDeadline() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptDeadline
        CreateFrame(&H1, &H7, &H0)
        Return True
    End Function
    Public Sub ReadEquptDeadline_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The 2-byte reply is converted with ByteToInt32 and raised as a Long.
        oRtn.Over = CheckDataType(oData, &H1, &H7, &H0, &H2)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim iValue As Long = ModTool.ByteToInt32(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iValue)
    End Sub
    Public Function WriteEquptDeadline(lDeadline As Long) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteEquptDeadline
        ' lDeadline is packed with Int16ToByte into the 2-byte payload, so only a 16-bit value can
        ' be sent.
        CreateFrame(&H1, &H7, &H1, 2, ModTool.Int16ToByte(lDeadline))
        Return True
    End Function
    Public Sub WriteEquptDeadline_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 设置控制器软件版本号及其它信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadEquptVer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        CreateFrame(&H1, &H8, &H0)
        Return True
    End Function
    Public Sub ReadEquptVer_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The reply must be exactly 4 ASCII characters; the version string is built from them
        ' below.
        oRtn.Over = CheckDataType(oData, &H1, &H8, &H0, &H4)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim sData As String = ModTool.gASCII.GetString(oData.CmdData)
        ' The four characters are read as two-digit major and minor parts: "0312" becomes "03.12"
        ' and then 3.12. InvariantCulture keeps the dot as the separator on any machine locale.
        ' Non-digit characters make Double.Parse throw.
        Dim sVer As Double = Double.Parse(Mid(sData, 1, 2) & "." & Mid(sData, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sVer)
    End Sub

    ''' <summary>
    ''' 读取控制器状态信息
    ''' </summary>
    Public Function ReadSystemState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSystemState
        CreateFrame(&H1, &H9, &H0)
        Return True
    End Function
    Public Sub ReadSystemState_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The reply is 18 bytes (0x12): three 16-bit counters at 0, 2 and 4, the UPS byte at 6,
        ' temperature at 7–8, a 7-byte BCD start time at 9–15, and voltage at 16–17.
        oRtn.Over = CheckDataType(oData, &H1, &H9, &H0, &H12)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim oList As New Collection
        Dim iCmd() As Byte = oData.CmdData
        Dim bData() As Byte

        Dim uiValue As UShort = ModTool.ByteToInt16(iCmd, 0)
        oList.Add(uiValue, "RunDay")

        uiValue = ModTool.ByteToInt16(iCmd, 2)
        oList.Add(uiValue, "FormatCount")

        uiValue = ModTool.ByteToInt16(iCmd, 4)
        oList.Add(uiValue, "RestartCount")

        uiValue = iCmd(6)
        oList.Add(uiValue, "UPS")

        bData = ModTool.copyOfRange(iCmd, 7, 2)
        Dim intValue As Integer = bData(1)
        ' Byte 7 is a sign flag and byte 8 the magnitude. {0, 25} gives -25, while any non-zero
        ' flag, such as {1, 25}, gives 25.
        If bData(0) = 0 Then intValue = -intValue
        oList.Add(intValue, "Temperature")

        bData = ModTool.copyOfRange(iCmd, 9, 7)
        oList.Add(ModTool.BCDToDate_FC8800(bData), "StartTime")

        bData = ModTool.copyOfRange(iCmd, 16, 2)
        ' Voltage joins the whole and fractional bytes as decimal text. {12, 5} gives "12.5",
        ' which is 12.5; {12, 50} gives "12.50", which parses to the same 12.5.
        Dim sTemp As String = String.Format("{0}.{1}", bData(0), bData(1))
        Dim fValue As Single = Single.Parse(sTemp, System.Globalization.CultureInfo.InvariantCulture)
        oList.Add(fValue, "Voltage")

        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
    End Sub

    ''' <summary>
    ''' 读取控制器记录模式
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadRecordMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordMode
        ' Reading the record mode uses parameter 0x81, while writing uses 0x01. The 1-byte reply
        ' is raised as the raw byte.
        CreateFrame(&H1, &HA, &H81)
        Return True
    End Function
    Public Sub ReadRecordMode_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, &H1, &HA, &H81, &H1)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    ''' <summary>
    ''' 写控制器记录模式
    ''' </summary>
    ''' <param name="lMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteRecordMode(lMode As Byte) As Boolean
        Dim bData(0) As Byte
        bData(0) = lMode
        mCommandCode = ConnectMain.eCommandCode.cmdWriteRecordMode
        CreateFrame(&H1, &HA, &H1, 1, bData)
        Return True
    End Function
    Public Sub WriteRecordMode_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 开始状态监视 ,该命令满足广播包的命令码，但是为确保可以收到返回值，建议不要使用广播包！
    ''' </summary>
    ''' <returns></returns>
    Public Function BeginWatch(bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch
        CreateFrame(&H1, &HB, &H0)

        Return True
    End Function
    Public Sub BeginWatch_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 关闭状态监视  状态监视在收到任意指令后都会自动关闭！(该指令不满足广播包的命令码，但是可以兼容该过滤规则，所以还是可以发送广播，但返回信息是没有的)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CloseWatch(bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch
        CreateFrame(&H1, &HB, &H1)
        Return True
    End Function
    Public Sub CloseWatch_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 状态监视返回信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetState
        CreateFrame(&H1, &HE, &H0)
        Return True
    End Function
    Public Sub GetState_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The reply must be 0x35 = 53 bytes: 9 run-state bytes, 1 alarm byte, 9 relay bytes, 9
        ' lock bytes and 1 watch byte, then three 8-byte door groups (9+1+9+9+1+8+8+8 = 53).
        oRtn.Over = CheckDataType(oData, &H1, &HE, &H0, &H35)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim oList As New Collection
        Dim iCmd() As Byte = oData.CmdData
        Dim bData() As Byte

        '***************************
        'RunState
        '*****************************
        bData = ModTool.copyOfRange(iCmd, 0, 9)
        ' Each group becomes a BitArray with one flag per bit. Following BitArray's ordering, bit
        ' 0 of the first byte is index 0.
        oList.Add(New BitArray(bData), "RunState")

        '************************************
        'AlarmState
        '*************************************
        oList.Add(New BitArray(New Byte() {iCmd(9)}), "AlarmState")

        '****************************
        'RelayWorkState
        '******************************
        bData = ModTool.copyOfRange(iCmd, 10, 9)
        oList.Add(New BitArray(bData), "RelayWorkState")
        '*****************************
        'LockedState 、WatchState
        '*******************************
        bData = ModTool.copyOfRange(iCmd, 19, 9)
        oList.Add(New BitArray(bData), "LockedState")
        ' WatchState is stored as a plain byte, not as a bit set.
        oList.Add(iCmd(28), "WatchState")
        '********************************************
        'DoorState、DoorAlarmState、DoorOpenLongState
        '**************************************************
        bData = ModTool.copyOfRange(iCmd, 29, 8)
        oList.Add(New BitArray(bData), "DoorState")

        bData = ModTool.copyOfRange(iCmd, 37, 8)
        oList.Add(New BitArray(bData), "DoorAlarmState")

        bData = ModTool.copyOfRange(iCmd, 45, 8)
        oList.Add(New BitArray(bData), "DoorOpenLongState")

        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
    End Sub

    ''' <summary>
    ''' 解除警报
    ''' </summary>
    ''' <param name="bPorts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CloseAlarm(bPorts As BitArray, bAlarmFlg As BitArray) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseAlarm
        Dim bData(1) As Byte
        ' bAlarmFlg is copied into two bytes, so it may hold at most 16 bits or CopyTo throws.
        ' Array.Reverse then puts flags 8–15 in the first byte and flags 0–7 in the second.
        bAlarmFlg.CopyTo(bData, 0)
        Array.Reverse(bData)
        CreateFrame(&H1, &HD, &H0, 2, bData)
        Return True
    End Function
    Public Sub CloseAlarm_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 恢复出厂设置
    ''' </summary>
    Public Function IniEqupt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        CreateFrame(&H1, &HF, &H0)
        Return True
    End Function
    Public Sub IniEqupt_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region
    'Net///////////////////////////////////////////////////////////////////////////////////////
#Region "网络"

    ''' <summary>
    ''' 读取设备网络编号
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SearchEquptOnNetNum(lNetNum As Long, bBroadcast As Boolean) As Boolean
        Dim bData() As Byte = ModTool.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
        ' The 2-byte network number is sent through MyBase.CreateFrame, so type 1 goes out without
        ' the +64 shift.
        MyBase.CreateFrame(&H1, &HFE, &H0, 2, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SearchEquptOnNetNum_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = False
        ' The reply is matched only on type 0x31, index 0xFE and parameter 0, with no length test;
        ' any other packet is ignored. oRtn.Over stays False even after a matching reply has been
        ' reported.
        If oData.CmdType <> &H31 Or oData.CmdIndex <> &HFE Or oData.CmdPar <> &H0 Then
            Exit Sub
        End If
        Dim oList As New Collection
        Dim iData() As Byte = oData.CmdData
        ' SNByte and SN are taken from oRtn, not from the payload.
        oList.Add(oRtn.SNByte, "SNByte")
        oList.Add(oRtn.SN, "SN")

        ' The TCP block is added only when the payload is exactly 137 bytes. Any other length
        ' yields a list holding just the two serial fields.
        If iData.Length = 137 Then
            Dim oTCP As New TCPInfo_FC8000
            oTCP.SetByte(iData)
            oList.Add(oTCP, "TCP")
        End If

        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)

    End Sub
    ''' <summary>
    ''' 设置设备网络编号
    ''' </summary>
    ''' <param name="lNetNum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetEquptNetNum(lNetNum As Long, bBroadcast As Boolean) As Boolean
        Dim Data() As Byte = ModTool.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
        ' Also sent through MyBase.CreateFrame, so type 1 is not shifted.
        MyBase.CreateFrame(&H1, &HFE, &H1, 2, Data)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetEquptNetNum_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region
    'Ref///////////////////////////////////////////////////////////////////////////////////////
#Region "巡检"

    Public Function SetReaderStateCheck(bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderStateCheck
        Dim iData(0) As Byte
        If bUse = True Then iData(0) = 1
        ' The payload is one byte: 1 when enabled, 0 otherwise.
        Me.CreateFrame(&H1, &H81, &H0, 1, iData)
        Return True
    End Function
    Public Sub SetReaderStateCheck_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetReaderStateCheck() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderStateCheck
        Me.CreateFrame(&H1, &H81, &H1)
        Return True
    End Function
    Public Sub GetReaderStateCheck_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, &H1, &H81, &H1, &H1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim iData() As Byte = oData.CmdData
        ' The 1-byte reply is raised as a Boolean that is True only for the value 1.
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iData(0) = 1)
    End Sub

    Public Function SetReaderInfo(iAddr As Byte, bUse As Boolean, dCard As UInt32) As Boolean
        ' The 6-byte payload holds the reader address, the enable flag (1 or 0), then the card
        ' number as 4 bytes from Int32ToByte.
        Dim iData(5) As Byte
        iData(0) = iAddr
        If bUse = True Then iData(1) = 1
        Array.Copy(ModTool.Int32ToByte(dCard), 0, iData, 2, 4)
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInfo
        Me.CreateFrame(&H1, &H82, &H0, 6, iData)
        Return True

    End Function
    Public Sub SetReaderInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetReaderInfo(iAddr As Byte) As Boolean
        Dim iData(0) As Byte
        iData(0) = iAddr
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInfo
        Me.CreateFrame(&H1, &H82, &H1, 1, iData)
        Return True
    End Function

    Public Sub GetReaderInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The reply must be 11 bytes (0x0B), the same per-reader layout that
        ' GetReaderInfoOnCollection parses.
        oRtn.Over = CheckDataType(oData, &H1, &H82, &H1, &HB)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bCmd() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, GetReaderInfoOnCollection(bCmd))
    End Sub
    ''' <summary>
    ''' Layout of one 11-byte reader entry: address at 0, enable flag at 1 (True only when 1), card
    ''' at 2–5, read card at 6–9, state at 10. Used by both GetReaderInfo_Return and
    ''' GetReaderInfoAll_Return.
    ''' </summary>
    Private Function GetReaderInfoOnCollection(bData() As Byte) As Collection
        Dim oList As New Collection
        oList.Add(bData(0), "Addr")
        oList.Add(bData(1) = 1, "Use")
        oList.Add(ModTool.ByteToInt32(bData, 2, 4), "Card")
        oList.Add(ModTool.ByteToInt32(bData, 6, 4), "ReadCard")
        oList.Add(bData(10), "State")
        Return oList
    End Function

    Public Function GetReaderInfoAll() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInfoAll
        CreateFrame(&H1, &H82, &H2)
        ' The progress target is 64 reader entries.
        mProgressMaxCount = 64
        Return True
    End Function
    Public Sub GetReaderInfoAll_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' Each data packet (0x51/0x82/0x02) carries a run of 11-byte entries, so a 33-byte payload
        ' counts as 3 readers. Payloads are buffered until an end packet with parameter 0xF2 and
        ' no data arrives. All payloads are then split and parsed in arrival order.
        Const iPSize As Short = 11
        Dim iCount As Integer
        If oData.CmdType = &H51 And oData.CmdIndex = &H82 And oData.CmdPar = &H2 Then
            iCount = oData.DataLen \ iPSize
            mDatabuf.Add(oData.CmdData)
            ProgressAdd(oEvents, iCount)

            mSendTime = DateTime.Now
        ElseIf oData.CmdType = &H51 And oData.CmdIndex = &H82 And oData.CmdPar = &HF2 And oData.DataLen = 0 Then
            Dim oList As Collection
            Dim oNewList As List(Of Collection)
            Dim i, i1 As Integer
            Dim iData(), bData() As Byte

            oNewList = New List(Of Collection)
            For i = 0 To mDatabuf.Count - 1
                iData = mDatabuf(i)
                ' Trailing bytes that do not fill a whole 11-byte entry are dropped by the integer
                ' division.
                iCount = iData.Length \ iPSize
                i1 = 0
                bData = Nothing
                For i2 = 0 To iCount - 1
                    bData = ModTool.copyOfRange(iData, i1, iPSize)
                    i1 += iPSize
                    oList = GetReaderInfoOnCollection(bData)
                    oNewList.Add(oList)
                    oList = Nothing
                Next
            Next
            ' The buffer is cleared once parsed. Listeners receive a List(Of Collection) with one
            ' entry per reader.
            mDatabuf.Clear()

            oRtn.Over = True
            mOver = oRtn.Over
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oNewList)
        End If
    End Sub

    Public Function CheckReaderState(iAddr As Byte) As Boolean
        Dim iData(0) As Byte
        iData(0) = iAddr
        mCommandCode = ConnectMain.eCommandCode.cmdCheckReaderState
        Me.CreateFrame(&H1, &H82, &H3, 1, iData)
        Return True
    End Function
    Public Sub CheckReaderState_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The reply is 10 bytes: address, card (4), read card (4), state. It has no enable byte,
        ' so it is decoded inline rather than with GetReaderInfoOnCollection.
        oRtn.Over = CheckDataType(oData, &H1, &H82, &H3, &HA)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim iCmd() As Byte = oData.CmdData
        Dim oList As New Collection
        oList.Add(iCmd(0), "Addr")
        oList.Add(ModTool.ByteToInt32(iCmd, 1, 4), "Card")
        oList.Add(ModTool.ByteToInt32(iCmd, 5, 4), "ReadCard")
        oList.Add(iCmd(9), "State")

        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
    End Sub
#End Region
    'Tim///////////////////////////////////////////////////////////////////////////////////////
#Region "时间"

    ''' <summary>
    ''' 读取控制器时间
    ''' </summary>
    ''' <returns></returns>
    Public Function ReadTime() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadTime
        ' Time commands use type 2, sent as 0x42. The 7-byte reply is BCD and is decoded by
        ' BCDToDate_FC8800.
        CreateFrame(&H2, &H1, &H0)
        Return True
    End Function
    Public Sub ReadTime_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, &H2, &H1, &H0, &H7)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim dtDate As DateTime = ModTool.BCDToDate_FC8800(bData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, dtDate)
    End Sub

    ''' <summary>
    ''' 设置控制器时间
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteTime(bBroadcast As Boolean) As Boolean
        ' The payload is the local clock at the moment the command is built.
        ' UpdateWriteCmdTimeData can later replace it in the active packet.
        Dim bData() As Byte = ModTool.DateToBCD(DateTime.Now)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTime
        CreateFrame(&H2, &H2, &H0, 7, bData)
        Return True
    End Function

    Protected Overrides Sub UpdateWriteCmdTimeData()
        ' Overwrites the data of the packet at mActivityPacketIndex with the current local time in
        ' BCD. The time sent is therefore taken when this runs, not when the frame was queued.
        mPacketDataList(mActivityPacketIndex).CmdData = ModTool.DateToBCD(Now)
    End Sub
    Public Sub WriteTime_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function WriteTimeDefine(oDate As DateTime) As Boolean
        ' Same frame as WriteTime (2/2/0, 7 bytes) but carrying the caller's date; only
        ' mCommandCode tells the two apart.
        Dim bData() As Byte = ModTool.DateToBCD(oDate)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeDefine
        CreateFrame(&H2, &H2, &H0, 7, bData)
        Return True
    End Function
    Public Sub WriteTimeDefine_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 读取校时设置
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadAutoTimeRepair() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadAutoTimeRepair
        CreateFrame(&H2, &H3, &H0)
        Return True
    End Function
    Public Sub ReadAutoTimeRepair_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The 2-byte reply holds AutoRepair in byte 0 and RepairTime in byte 1, both raised as raw
        ' bytes.
        oRtn.Over = CheckDataType(oData, &H2, &H3, &H0, &H2)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oList As New Collection
        oList.Add(bData(0), "AutoRepair")
        oList.Add(bData(1), "RepairTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
    End Sub

    Public Function WriteAutoTimeRepair(iAutoRepair As Integer, iRepairTime As Integer) As Boolean
        Dim bData(1) As Byte
        ' Both Integer arguments are narrowed to Byte, so values outside 0–255 fail the
        ' conversion.
        bData(0) = iAutoRepair
        bData(1) = iRepairTime
        mCommandCode = ConnectMain.eCommandCode.cmdWriteAutoTimeRepair
        CreateFrame(&H2, &H3, &H1, 2, bData)
        Return True
    End Function
    Public Sub WriteAutoTimeRepair_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

#End Region
    'Pow///////////////////////////////////////////////////////////////////////////////////////
#Region "电源"

#End Region
    'Out///////////////////////////////////////////////////////////////////////////////////////
#Region "中继"

    ''' <summary>
    '''     读取设备中继列表  TRUE表示允许 FALSE表示禁止
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRelayInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayInfo
        ' Relay commands use type 3. The reply is raised as the raw 65-byte (0x41) table without
        ' parsing.
        CreateFrame(&H3, &H1, &H0)
        Return True
    End Function
    Public Sub GetRelayInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)

        oRtn.Over = CheckDataType(oData, &H3, &H1, &H0, &H41)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData)
    End Sub

    ''' <summary>
    ''' 设置中继设备列表
    ''' </summary>
    ''' <param name="bRelayPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetRelayInfo(bRelayPar() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayInfo
        ' Only a table of exactly 65 bytes is accepted. mCommandCode is already set even when
        ' False is returned.
        If bRelayPar.Length <> &H41 Then Return False

        ' A copy is sent, so later changes to the caller's array do not reach this payload.
        Dim bData() As Byte = bRelayPar.Clone
        CreateFrame(&H3, &H1, &H1, &H41, bData)
        Return True
    End Function
    Public Sub SetRelayInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 获得出口值
    ''' </summary>
    ''' <param name="iPorts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPortValue(iPorts() As Byte) As Byte()
        ' Turns a per-port value array into a bit mask: port i is set when iPorts(i) > 0. The loop
        ' stops after index 64, so at most 65 entries count. Example: {0, 2, 0, 1} sets bits 1 and
        ' 3, giving a first byte of 0x0A. The 72 bits fill 9 of the 10 result bytes; the tenth
        ' stays 0.
        Dim oArr As New BitArray(72)
        Dim i As Integer
        For i = 0 To iPorts.Length - 1
            If iPorts(i) > 0 Then
                oArr(i) = True
            End If
            If i = 64 Then
                Exit For
            End If
        Next

        Dim bPorts(9) As Byte
        oArr.CopyTo(bPorts, 0)
        Return bPorts
    End Function


    ''' <summary>
    ''' 打开中继或输出口(完全模式) iPorts索引表示出口号，值表示出口值，大于0表示允许！
    ''' </summary>
    ''' <param name="iPorts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenRelay(iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        ' Full mode declares a 9-byte mask with parameter 0 (open). Close and hold use parameters
        ' 1 and 2 on the same index.
        CreateFrame(&H3, &H2, &H0, 9, bPorts)
        Return True
    End Function
    Public Sub OpenRelay_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 打开中继或输出口(单出口模式)
    ''' </summary>
    ''' <param name="iPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenRelay(iPort() As Byte, iNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay

        Dim bPorts() As Byte = GetPortValue(iPort)
        Dim bData(9) As Byte

        ' Single-port mode puts iNum before the 9 mask bytes, giving 10 bytes with parameter 0x80.
        ' It shares cmdOpenRelay with the full-mode overload.
        bData(0) = iNum
        Array.Copy(bPorts, 0, bData, 1, 9)

        CreateFrame(&H3, &H2, &H80, 10, bData)

        Return True
    End Function

    ''' <summary>
    ''' 关闭中继或输出口
    ''' </summary>
    ''' <param name="iPorts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CloseRelay(iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(&H3, &H2, &H1, 9, bPorts)
        Return True
    End Function
    Public Sub CloseRelay_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 使输出口处于保持状态
    ''' </summary>
    ''' <param name="iPorts"></param>
    ''' <returns></returns>
    Public Function HoldRelay(iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdHoldRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(&H3, &H2, &H2, 9, bPorts)
        Return True
    End Function
    Public Sub HoldRelay_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 写中继锁定状态
    ''' </summary>
    ''' <returns></returns>
    Public Function LockRelay(iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdLockRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        ' Lock and unlock use index 3 and declare a length of 8 from the same mask, while open,
        ' close and hold declare 9.
        CreateFrame(&H3, &H3, &H0, 8, bPorts)
        Return True
    End Function
    Public Sub LockRelay_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function UnlockRelay(iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdUnlockRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(&H3, &H3, &H1, 8, bPorts)
        Return True
    End Function
    Public Sub UnlockRelay_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

#End Region
    'Car///////////////////////////////////////////////////////////////////////////////////////
#Region "卡"
    Public Function ReadCardInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadCardInfo
        ' Card commands use type 7. The 16-byte reply is split by AnalyzeCardInfo.
        CreateFrame(&H7, &H1, &H0)
        Return True
    End Function
    Public Sub ReadCardInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, &H7, &H1, &H0, &H10)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim oList As Collection = AnalyzeCardInfo(oData)


        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
    End Sub
    Private Function AnalyzeCardInfo(oData As IMPacketData) As Collection
        Dim oList As New Collection
        Dim iCmd() As Byte = oData.CmdData

        ' Four 4-byte counters keyed SortMaxCount, SortNowCount, MaxCount and NowCount, at offsets
        ' 0, 4, 8 and 12.
        oList.Add(ModTool.ByteToInt32(iCmd, 0, 4), "SortMaxCount")
        oList.Add(ModTool.ByteToInt32(iCmd, 4, 4), "SortNowCount")
        oList.Add(ModTool.ByteToInt32(iCmd, 8, 4), "MaxCount")
        oList.Add(ModTool.ByteToInt32(iCmd, 12, 4), "NowCount")
        Return oList
    End Function

    Public Function ClearCard(iMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearCard
        mParValue = iMode
        ' The mode byte is kept in mParValue so the return handler can raise it back.
        CreateFrame(&H7, &H2, &H0, 1, New Byte() {iMode})
        Return True
    End Function
    Public Sub ClearCard_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' Any reply of type 0x21 and index 1 ends the command, whatever its parameter. The cleared
        ' mode is then raised as the result.
        oRtn.Over = oData.CmdType = &H21 And oData.CmdIndex = &H1
        mOver = oRtn.Over
        If oRtn.Over = True Then
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mParValue)
        End If
    End Sub

    ''' <summary>
    ''' 读取卡列表
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCardList(iMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardList
        ' Only modes 0–3 are accepted; the Byte type already rules out negatives.
        If iMode < 0 Or iMode > 3 Then Return False
        mParValue = iMode
        ' The progress target starts at 2 and is enlarged once the card count is known.
        mProgressMaxCount = 2
        ' The first frame is the card info request (7/1/0). The list request itself is built only
        ' after that reply arrives.
        CreateFrame(&H7, &H1, &H0)
        Return True
    End Function
    Public Sub GetCardList_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        Dim bData() As Byte
        Dim lCount As UInteger
        ' mProgressValue separates the phases: 1 means the info reply is awaited; above 1 means
        ' list data or the end packet.
        If mProgressValue = 1 Then
            If CheckDataType(oData, &H7, &H1, &H0, &H10) = True Then
                Dim oList As Collection = AnalyzeCardInfo(oData)

                Dim iSortCount As UInteger = oList("SortNowCount")
                Dim iCount As UInteger = oList("NowCount")

                ' The total to upload is sorted plus unsorted cards. For example, 5 + 20 gives 25,
                ' which makes a progress target of 27.
                lCount = iCount + iSortCount

                ' With no cards the command ends at once with uploadCount 0, the mode and an empty
                ' CardList, and no list request is sent.
                If lCount = 0 Then
                    oRtn.Over = True
                    mOver = oRtn.Over
                    oList = Nothing
                    oList = New Collection
                    oList.Add(0, "uploadCount")
                    oList.Add(mParValue, "Mode")
                    oList.Add(New List(Of Card), "CardList")
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
                    Exit Sub
                End If
                mProgressMaxCount = lCount + 2
                ' The list request 7/3/0 carries the mode byte. CommandNex and SendNew make it the
                ' next frame sent.
                Me.CreateFrame(&H7, &H3, &H0, 1, New Byte() {mParValue})
                CommandNex()
                oRtn.SendNew = True
                ProgressAdd(oEvents)
            End If
        ElseIf mProgressValue > 1 Then
            ' The end packet has parameter 0xFF and a 4-byte uploaded count. All buffered payloads
            ' are then parsed, each being a 4-byte card count followed by 101-byte card images.
            If CheckDataType(oData, &H7, &H3, &HFF, 4) = True Then
                lCount = ModTool.ByteToInt32(oData.CmdData)
                Dim oList As New Collection
                oList.Add(lCount, "uploadCount")
                '开始从数组中拼接卡
                Dim oNewList As New List(Of Card)
                Dim i1, i2, iLen As Integer
                Dim oCard As FC8832Card()
                iLen = 101
                i2 = 0
                For i = 0 To mDatabuf.Count - 1
                    bData = mDatabuf(i)
                    lCount = ModTool.ByteToInt32(bData, 0, 4)
                    ' The header count is capped by what the payload can hold. A 307-byte payload
                    ' fits (307-4)\101 = 3 cards, so a header claiming 5 yields 3.
                    Dim iFit As Integer = Math.Max(0, (bData.Length - 4) \ iLen)
                    If lCount > iFit Then lCount = CUInt(iFit)
                    i1 = 4
                    ReDim oCard(lCount - 1)
                    i2 = 0
                    For i3 = 0 To lCount - 1
                        If bData.Length >= i1 + iLen Then
                            oCard(i3) = New FC8832Card
                            oCard(i3).SetBytes(ModTool.copyOfRange(bData, i1, iLen))
                            i2 += 1
                            i1 += iLen
                        Else
                            Exit For
                        End If
                    Next
                    ' Trims the array to the cards actually built, so no Nothing entries reach the
                    ' list.
                    If oCard.Length > i2 Then
                        ReDim Preserve oCard(i2 - 1)
                    End If
                    oNewList.AddRange(oCard)
                Next
                oList.Add(oNewList, "CardList")
                oList.Add(mParValue, "Mode")
                oRtn.Over = True
                mOver = oRtn.Over
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)

            ElseIf oData.CmdType = &H57 And oData.CmdIndex = &H3 And oData.CmdPar = &H0 Then
                ' For a data packet, the payload is buffered and progress advances by the card
                ' count in its header.
                bData = oData.CmdData
                lCount = ModTool.ByteToInt32(bData, 0, 4)
                mDatabuf.Add(oData.CmdData)
                ProgressAdd(oEvents, lCount)

                mSendTime = DateTime.Now
            End If
        End If
    End Sub

    Public Function GetCard(iCard As UInt32) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCard
        ' The 5-byte payload keeps byte 0 at 0 and holds the card number in bytes 1–4.
        Dim iData() As Byte = New Byte(4) {}
        Array.Copy(ModTool.Int32ToByte(iCard), 0, iData, 1, 4)
        CreateFrame(&H7, &H3, &H1, 5, iData)
        mParValue = iCard
        Return True
    End Function
    Public Sub GetCard_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' A 101-byte (0x65) reply holds one card. If its first five bytes are all 255, Nothing is
        ' raised; otherwise an FC8832Card is built from the whole reply.
        oRtn.Over = CheckDataType(oData, &H7, &H3, &H1, &H65)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim bData() As Byte = oData.CmdData
        Dim bCount As Boolean = False

        Dim i As Integer
        For i = 0 To 4
            If bData(i) <> 255 Then
                bCount = True
                Exit For
            End If
        Next

        If bCount = True Then
            Dim oCard As New FC8832Card
            oCard.SetBytes(bData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCard)
        Else
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' 下载卡列表，循环发送
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteCardList(oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteCardList
        mParValue = oCardList
        ' Cards go three per packet. Each packet is a 4-byte count plus 101-byte card images, 307
        ' bytes when full.
        Dim iMaxCount As Integer = 3
        Dim iLen As Integer = 101
        Dim iCount As Integer = 0
        Dim iIndex As Integer = 0

        Dim bPacket() As Byte
        ReDim bPacket(4 + iLen * iMaxCount - 1)
        Array.Clear(bPacket, 0, bPacket.Length)

        iIndex = 4
        For i = 0 To oCardList.Count - 1
            ' Each element is converted to FC8832Card, and its GetBytes must return at least 101
            ' bytes or the copy throws.
            Dim oCard As FC8832Card = oCardList(i)
            Array.Copy(oCard.GetBytes, 0, bPacket, iIndex, iLen)
            iIndex += iLen
            iCount += 1
            ' Full packets go out at the full 307 bytes and the buffer is reset. The last partial
            ' packet is cut to 4 + count×101 bytes: seven cards give packets of 3, 3 and 1, the
            ' last being 105 bytes. An empty list builds no frame.
            If iCount = iMaxCount Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                Me.CreateFrame(&H7, &H4, &H0, bPacket.Length, bPacket)
                Array.Clear(bPacket, 0, bPacket.Length)
                iCount = 0
                iIndex = 4
            ElseIf i + 1 = oCardList.Count Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                iIndex = 4 + iCount * iLen
                Me.CreateFrame(&H7, &H4, &H0, iIndex, ModTool.copyOfRange(bPacket, 0, iIndex))
            End If
        Next

        mProgressValue = 0
        ' Progress is measured in cards, not packets.
        mProgressMaxCount = oCardList.Count
        mDatabuf.Clear()
        Return True
    End Function
    Public Sub WriteCardList_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        Dim bSend As Boolean
        Dim iCount As Long = 0
        ' Two replies are accepted: the plain OK (0x21/1/0), or 0x57/4/0xFF, whose payload is
        ' buffered and later parsed as cards.
        If oData.CmdType = &H21 And oData.CmdIndex = &H1 And oData.CmdPar = &H0 Then
            bSend = True
        ElseIf oData.CmdType = &H57 And oData.CmdIndex = &H4 And oData.CmdPar = &HFF Then
            mDatabuf.Add(oData.CmdData)
            bSend = True
        End If
        ' Progress grows by the card count in the header of the packet just answered. That count
        ' is read from mActivityPacket, not from the reply.
        If mActivityPacket.Data.CmdIndex = &H4 Then
            iCount = ModTool.ByteToInt32(mActivityPacket.Data.CmdData, 0, 4)
            ProgressAdd(oEvents, iCount)
        End If
        If bSend = True Then
            ' Once progress equals the card total, the buffered 0xFF payloads are parsed (4-byte
            ' count, then 101-byte cards) and raised as a List(Of Card). Until then the next
            ' queued packet is sent.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing

                Dim iList As New List(Of Card)
                Dim oCard As FC8832Card()
                Dim iLen As Integer = 1
                Dim oTmp As Byte()

                For i = 0 To mDatabuf.Count - 1
                    oTmp = mDatabuf(i)
                    Dim iCardCount As Integer = ModTool.ByteToInt32(oTmp, 0, 4)
                    ' The count is clamped between 0 and the number of whole 101-byte cards
                    ' present.
                    iCardCount = Math.Max(0, Math.Min(iCardCount, (oTmp.Length - 4) \ 101))
                    ReDim oCard(iCardCount - 1)
                    iLen = 4

                    For f = 0 To iCardCount - 1
                        oCard(f) = New FC8832Card()
                        oCard(f).SetBytes(ModTool.copyOfRange(oTmp, iLen, 101))
                        iLen += 101
                    Next

                    iList.AddRange(oCard)
                Next
                mDatabuf.Clear()
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iList)
            Else
                oRtn.SendNew = True
                CommandNex()
            End If
        End If
    End Sub

    Public Function WriteSortCardList(oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSortCardList
        mParValue = oCardList

        ' Sorting happens in place, so the caller's list order changes.
        oCardList.Sort()
        ' The frame sequence is: start (7/7/0, no data), data frames (7/7/1), then end (7/7/2).
        Me.CreateFrame(&H7, &H7, &H0)

        Dim iMaxCount As Integer = 3
        Dim iLen As Integer = 101
        Dim iCount As Integer = 0
        Dim iIndex As Integer = 0
        Dim bTmp() As Byte
        Dim iPacket As Long = 1

        Dim bPacket() As Byte
        ' Sorted packets have an 8-byte header, with bytes 0–3 filled from iPacket and bytes 4–7
        ' holding the card count, followed by up to three 101-byte cards.
        ReDim bPacket(8 + iLen * iMaxCount - 1)
        Array.Clear(bPacket, 0, bPacket.Length)

        iIndex = 8
        ' The first header's bytes 0–3 are set directly by writing 1 into byte 3.
        bPacket(3) = 1
        For i = 0 To oCardList.Count - 1
            Dim oCard As FC8832Card = oCardList(i)
            Array.Copy(oCard.GetBytes, 0, bPacket, iIndex, iLen)
            iIndex += iLen
            ' iPacket grows once per card. After a first packet of three cards, the next header is
            ' filled from the value 4.
            iPacket += 1
            iCount += 1
            If iCount = iMaxCount Then
                bTmp = ModTool.Int32ToByte(iCount)
                Array.Copy(bTmp, 0, bPacket, 4, 4)
                Me.CreateFrame(&H7, &H7, &H1, bPacket.Length, bPacket)
                Array.Clear(bPacket, 0, bPacket.Length)

                bTmp = ModTool.Int32ToByte(iPacket)
                Array.Copy(bTmp, bPacket, 4)

                iCount = 0
                iIndex = 8
            ElseIf i + 1 = oCardList.Count Then
                bTmp = ModTool.Int32ToByte(iCount)
                Array.Copy(bTmp, 0, bPacket, 4, 4)
                iIndex = 8 + iCount * iLen
                ' The last partial packet is trimmed to 8 + count×101 bytes; two cards give 210
                ' bytes.
                Me.CreateFrame(&H7, &H7, &H1, iIndex, ModTool.copyOfRange(bPacket, 0, iIndex))
            End If
        Next
        Me.CreateFrame(&H7, &H7, &H2)

        ' The progress target is the card count plus the start and end frames.
        mProgressMaxCount = oCardList.Count + 2
        mDatabuf.Clear()
        Return True
    End Function
    Public Sub WriteSortCardList_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        Dim bSend As Boolean
        If oData.CmdType = &H21 And oData.CmdIndex = &H1 And oData.CmdPar = &H0 Then
            bSend = True
        End If
        If bSend = True Then
            Dim iCount As Long = 0

            ' An acknowledged end frame (parameter 2) completes the command. mParValue is cleared
            ' first, so the raised result is Nothing.
            If mActivityPacket.Data.CmdPar = 2 Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mParValue)
            End If

            ' For data frames, progress grows by the card count at header bytes 4–7. Start and end
            ' frames add one each.
            If mActivityPacket.Data.CmdPar = 1 Then
                iCount = ModTool.ByteToInt32(mActivityPacket.Data.CmdData, 4, 4)
                ProgressAdd(oEvents, iCount)
            Else
                ProgressAdd(oEvents)

            End If

            oRtn.SendNew = True
            CommandNex()

            ' After advancing, going past the target also marks the command over.
            If mProgressValue > mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                Exit Sub
            Else
            End If

        End If
    End Sub

    ''' <summary>
    ''' 删除卡
    ''' </summary>
    ''' <returns></returns>
    Public Function DeleteCardList(oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteCardList
        mParValue = oCardList
        ' Deletion packs ten cards per packet after a 4-byte count. Each card takes 5 bytes: a
        ' zero byte, then the 4-byte card number from Card.ma. 23 cards give packets of 10, 10 and
        ' 3, the last being 19 bytes.
        Dim iMaxCount As Integer = 10
        Dim iLen As Integer = 5
        Dim iCount As Integer = 0
        Dim iIndex As Integer = 0

        Dim bPacket() As Byte
        ReDim bPacket(4 + iLen * iMaxCount - 1)
        Array.Clear(bPacket, 0, bPacket.Length)

        iIndex = 4
        For i = 0 To oCardList.Count - 1
            Dim oCard As Card = oCardList(i)
            Array.Copy(ModTool.Int32ToByte(oCard.ma), 0, bPacket, iIndex + 1, 4)
            iIndex += iLen
            iCount += 1
            If iCount = iMaxCount Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                Me.CreateFrame(&H7, &H5, &H0, bPacket.Length, bPacket)
                Array.Clear(bPacket, 0, bPacket.Length)
                iCount = 0
                iIndex = 4
            ElseIf i + 1 = oCardList.Count Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                iIndex = 4 + iCount * iLen
                Me.CreateFrame(&H7, &H5, &H0, iIndex, ModTool.copyOfRange(bPacket, 0, iIndex))
            End If
        Next

        ' The progress maximum is the number of entries in mPacketDataList at this point, not the
        ' number of cards.
        mProgressMaxCount = mPacketDataList.Count
        mDatabuf.Clear()
        Return True
    End Function
    Public Sub DeleteCardList_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        Dim bSend As Boolean
        If oData.CmdType = &H21 And oData.CmdIndex = &H1 And oData.CmdPar = &H0 Then
            bSend = True
        End If
        If bSend = True Then

            ' Completion is checked before ProgressAdd runs for this reply. Until progress equals
            ' the packet count, the next packet is sent.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
            Else
                oRtn.SendNew = True
                CommandNex()
                ProgressAdd(oEvents)
            End If
        End If
    End Sub

#End Region
    'Rec///////////////////////////////////////////////////////////////////////////////////////
#Region "记录"
    Public Overloads Overrides Function WatchRecordDecompile(iRecordCode As Integer, _
                                    bData() As Byte, ByRef oRecord As Record) As Boolean
        ' Turns a watch record code into a record object. Codes 1–6 map to record types,
        ' GetRecordLen picks the FC8832 record class, and a new instance is filled with SetBytes.
        ' Unknown codes or types return False and leave oRecord unchanged.
        Dim bMode As Record.eRecordType = GetRecordTypeOnNum(iRecordCode)
        If bMode = -1 Then Return False

        Dim oType As Type = GetType(Record)
        Dim bLen As Integer = GetRecordLen(bMode, oType)
        If bLen = 0 Then Return False

        oRecord = DirectCast(Activator.CreateInstance(oType), Record)
        oRecord.SetBytes(bMode, bData)
        Return True
    End Function
    ''' <summary>
    ''' 读取记录信息,报头，加记录信息,记录信息包含了纸质，刷卡，出口状态   记录包括注册、删除的记录,出卡记录
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRecordInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRecordInfo
        CreateFrame(&H8, &H1, &H0)
        Return True
    End Function
    Public Sub GetRecordInfo_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' The reply is 78 bytes (0x4E): six 13-byte blocks, one per record type, decoded by
        ' AnalyzeRecordInfo.
        oRtn.Over = CheckDataType(oData, &H8, &H1, &H0, &H4E)

        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim oList As Collection = AnalyzeRecordInfo(oData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
    End Sub

    Private Function AnalyzeRecordInfo(oData As IMPacketData) As Collection
        Dim oList As New Collection
        Dim iCmd() As Byte = oData.CmdData
        Dim iLen As Integer = &HD
        ' bPer has 14 elements; each pass overwrites only the first 13.
        Dim bPer(&HD) As Byte
        Dim index As Integer = 0
        Dim sTmp As String = String.Empty
        Dim iMaxCount As UInteger = 0
        Dim iRecordAddrIndex As UInteger = 0
        Dim iUploadAddrIndex As UInteger = 0
        Dim bYN As Integer = 0
        Dim iNewCount As Integer
        For i = 0 To &H5

            System.Array.Copy(iCmd, index, bPer, 0, iLen)
            index += iLen
            ' Block i belongs to record number i+1. Its keys are prefixed with the name
            ' GetRecordModeKey returns for that type.
            sTmp = ConnectMain.GetRecordModeKey(GetRecordTypeOnNum(i + 1))

            ' Block layout: capacity at 0–3, record pointer at 4–7, upload pointer at 8–11, circle
            ' flag at 12.
            iMaxCount = ModTool.ByteToInt32(bPer, 0, 4)
            iRecordAddrIndex = ModTool.ByteToInt32(bPer, 4, 4)
            iUploadAddrIndex = ModTool.ByteToInt32(bPer, 8, 4)
            bYN = bPer(12)
            'Less than max count
            If iRecordAddrIndex > iMaxCount Then

                ' A pointer beyond capacity is reported as 0.
                iRecordAddrIndex = 0
            End If
            If iUploadAddrIndex > iMaxCount Then
                iUploadAddrIndex = 0
            End If

            '判断是否是循环
            If bYN = &HFF Then
                ' 0xFF becomes 1; other non-zero flags are kept as they are.
                bYN = &H1
            End If
            If bYN <> &H0 Then
                ' When the flag is set, every slot counts as new, so NewRecord equals capacity.
                iNewCount = CInt(iMaxCount)
            End If

            '记录索引号大于上传号
            If bYN = &H0 Then

                ' Without the flag, new records run from the upload pointer up to the record
                ' pointer. Capacity 1000, record 500, upload 200 gives 300. Record 100, upload 900
                ' wraps around: 100 + (1000 - 900) = 200.
                If iRecordAddrIndex = iUploadAddrIndex Then
                    iNewCount = &H0
                End If
                If iRecordAddrIndex > iUploadAddrIndex Then
                    iNewCount = iRecordAddrIndex - iUploadAddrIndex
                End If
                If iRecordAddrIndex < iUploadAddrIndex Then
                    iNewCount = iRecordAddrIndex + (iMaxCount - iUploadAddrIndex)
                End If

            End If

            oList.Add(iMaxCount, sTmp & "MaxCount", Nothing, Nothing)
            oList.Add(iRecordAddrIndex, sTmp & "RecordAddr", Nothing, Nothing)
            oList.Add(iUploadAddrIndex, sTmp & "UploadAddr", Nothing, Nothing)
            oList.Add(bYN, sTmp & "Circle", Nothing, Nothing)
            oList.Add(iNewCount, sTmp & "NewRecord", Nothing, Nothing)
        Next

        Return oList
    End Function

    Private Function GetRecordTypeOnNum(i As Short) As Record.eRecordType
        ' Maps record numbers 1–6 to card, button, door-state, software, alarm and system records.
        ' Any other number gives -1 cast to the enum, which callers test for.
        Dim bDomainCode(0 To 6) As Record.eRecordType
        If i >= 1 And i <= 6 Then
            bDomainCode(1) = Record.eRecordType.eCardRecord
            bDomainCode(2) = Record.eRecordType.eButtonRecord
            bDomainCode(3) = Record.eRecordType.eDoorStateRecord
            bDomainCode(4) = Record.eRecordType.eSoftwareRecord
            bDomainCode(5) = Record.eRecordType.eAlarmRecord
            bDomainCode(6) = Record.eRecordType.eSystemRecord
            Return bDomainCode(i)
        Else
            Return -1
        End If
    End Function
    Private Function GetRecordNumOnType(iType As Record.eRecordType) As Byte
        ' Reverse mapping by array index: enum values 0–5 give 1–6, values 6–10 give 0, and larger
        ' values throw IndexOutOfRangeException.
        Dim bDomainCode(&HA) As Byte
        bDomainCode(0) = &H1
        bDomainCode(1) = &H2
        bDomainCode(2) = &H3
        bDomainCode(3) = &H4
        bDomainCode(4) = &H5
        bDomainCode(5) = &H6
        Return bDomainCode(iType)

    End Function
    ''' <summary>
    ''' 清除所有记录
    ''' </summary>
    ''' <returns></returns>
    Public Function ClearAllRecord() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearAllRecord
        CreateFrame(&H8, &H2, &H0)
        Return True
    End Function
    Public Sub ClearAllRecord_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' 清除单个记录
    ''' </summary>
    ''' <returns></returns>
    Public Function ClearRecordOnly(iRecordMode As Record.eRecordType) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearRecordOnly
        mParValue = iRecordMode
        ' Clearing one type sends its record number as a single byte. mParValue keeps the type for
        ' IsOKData in the handler.
        CreateFrame(&H8, &H2, &H1, 1, New Byte() {GetRecordNumOnType(iRecordMode)})
        Return True
    End Function
    Public Sub ClearRecordOnly_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 更新记录上传信息
    ''' </summary>
    ''' <param name="lUpdateAddr"></param>
    ''' <param name="bCircle"></param>
    ''' <returns></returns>
    Public Function UpdateReocrdFlag(iRecordMode As Record.eRecordType, lUpdateAddr As UInteger, bCircle As Boolean) As Boolean
        ' The 6-byte payload holds the record number, the 4-byte upload address, and a circle flag
        ' of 1 or 0.
        Dim bData(5) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int32ToByte(lUpdateAddr), 0, bData, 1, 4)
        If bCircle = True Then bData(5) = 1
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdFlag
        mParValue = iRecordMode
        CreateFrame(&H8, &H3, &H0, 6, bData)
        Return True
    End Function
    Public Sub UpdateReocrdFlag_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub


    ''' <summary>
    ''' 更新记录结尾信息
    ''' </summary>
    ''' <param name="lRecordAddr"></param>
    ''' <returns></returns>
    Public Function UpdateReocrdEndFlag(iRecordMode As Record.eRecordType, lRecordAddr As Long) As Boolean

        ' The 5-byte payload holds the record number and the 4-byte end address, sent with
        ' parameter 1 on index 3.
        Dim bData(4) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)

        Array.Copy(Int32ToByte(lRecordAddr), 0, bData, 1, 4)

        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdEndFlag
        mParValue = iRecordMode
        CreateFrame(&H8, &H3, &H1, 5, bData)
        Return True
    End Function
    Public Sub UpdateReocrdEndFlag_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 读取指定标记的记录 指定开始地址及个数
    ''' </summary>
    ''' <param name="iRecordMode"></param>
    ''' <param name="lBeginAddr"></param>
    ''' <param name="lCount"></param>
    ''' <returns></returns>
    Public Function ReadRecordOnFlay(iRecordMode As Record.eRecordType, lBeginAddr As UInteger, lCount As UInt16) As Boolean
        ' The 9-byte payload holds the record number, begin address (4 bytes) and count (4 bytes,
        ' widened from UInt16). The progress target is the requested count.
        Dim bData(8) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int32ToByte(lBeginAddr), 0, bData, 1, 4)
        Array.Copy(Int32ToByte(lCount), 0, bData, 5, 4)
        mProgressMaxCount = lCount
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordOnFlay
        mParValue = iRecordMode
        CreateFrame(&H8, &H4, &H0, 9, bData)
        Return True
    End Function
    Public Sub ReadRecordOnFlay_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        Dim lCount As Long
        ' Data packets (0x58/4/0) are buffered, and progress grows by their leading 4-byte count.
        ' The 4-byte end packet with parameter 0xFF triggers GetRecordList and completion.
        If oData.CmdType = &H58 And oData.CmdIndex = &H4 And oData.CmdPar = &H0 Then
            Dim iData() As Byte = oData.CmdData
            mSendTime = Now
            mDatabuf.Add(iData)

            lCount = ModTool.ByteToInt32(iData, 0, 4)
            ProgressAdd(oEvents, lCount)
        ElseIf oData.CmdType = &H58 And oData.CmdIndex = &H4 And oData.CmdPar = &HFF And oData.DataLen = 4 Then

            lCount = ModTool.ByteToInt32(oData.CmdData)

            '获得数据，转换成整个结构，然后事件返回
            Dim oList As New Collection
            Dim oRecord As List(Of Record) = GetRecordList()

            oList.Add(mParValue, "RecordType")
            oList.Add(oRecord, "Record")

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
            oRtn.Over = True
            mOver = True
        End If
    End Sub

    ''' <summary>
    ''' 获得记录的数据长度及记录类型
    ''' </summary>
    ''' <param name="oType">记录类型</param>
    ''' <returns>返回长度，返回0表示失败</returns>
    Private Function GetRecordLen(iRecordMode As Record.eRecordType, ByRef oType As Type) As Int16
        ' Card records are 13 bytes and the other known types 8. oType is set to the matching
        ' FC8832 record class. An unknown type returns 0 and leaves oType as passed.
        Dim iLen As Integer = 8

        Select Case iRecordMode
            Case Record.eRecordType.eCardRecord
                oType = GetType(FC8832Record_CardRecord)
                iLen = &HD
            Case Record.eRecordType.eButtonRecord
                oType = GetType(FC8832Record_ButtonRecord)
            Case Record.eRecordType.eDoorStateRecord
                oType = GetType(FC8832Record_DoorStateRecord)
            Case Record.eRecordType.eSoftwareRecord
                oType = GetType(FC8832Record_SoftwareRecord)
            Case Record.eRecordType.eAlarmRecord
                oType = GetType(FC8832Record_AlarmRecord)
            Case Record.eRecordType.eSystemRecord
                oType = GetType(FC8832Record_SystemRecord)
            Case Else : Return 0
        End Select

        Return iLen
    End Function

    ''' <summary>
    ''' 解开记录数据，获得可设定短度的结构列表，
    ''' </summary>
    ''' <returns></returns>
    Private Function GetRecordList() As List(Of Record)
        Dim oRecordList As New List(Of Record)
        Dim iDataLen As Integer
        Dim iCount As UInteger
        Dim bData() As Byte
        Dim iCmdIndex As Integer
        Dim iRecordNum As UInteger
        Dim bRecord() As Byte
        Dim oRecord() As Record
        Dim oType As Type
        oType = GetType(Record)
        ' mParValue must hold the record type here. ReadRecord sets it from mReadRecordMode before
        ' calling.
        iDataLen = GetRecordLen(mParValue, oType)

        If iDataLen = 0 Then Return Nothing

        For i2 As Integer = 0 To mDatabuf.Count - 1
            bData = mDatabuf(i2)
            ' Each buffered payload is a 4-byte count, then entries of a 4-byte event number plus
            ' iDataLen bytes: 17 bytes per card record, 12 for the other types. A 4 + 3×17 =
            ' 55-byte payload fits 3 card records.
            iCount = ModTool.ByteToInt32(bData, 0, 4)
            Dim iFit As Integer = Math.Max(0, (bData.Length - 4) \ (iDataLen + 4))
            If iCount > iFit Then iCount = CUInt(iFit)
            iCmdIndex = 4
            ' The same bRecord buffer is refilled for each entry before SetBytes.
            ReDim bRecord(iDataLen - 1)
            ReDim oRecord(iCount - 1)
            For i As Integer = 0 To iCount - 1
                iRecordNum = ModTool.ByteToInt32(bData, iCmdIndex, 4)
                System.Array.Copy(bData, iCmdIndex + 4, bRecord, 0, iDataLen)
                oRecord(i) = DirectCast(Activator.CreateInstance(oType), Record)
                oRecord(i).EventNum = iRecordNum
                oRecord(i).SetBytes(mParValue, bRecord)
                iCmdIndex += iDataLen + 4

                If iCmdIndex + iDataLen > bData.Length Then Exit For
            Next
            oRecordList.AddRange(oRecord)
        Next

        ' mDatabuf is cleared only after parsing; the early Nothing return above leaves it filled.
        mDatabuf.Clear()
        Return oRecordList
    End Function

    ''' <summary>
    ''' 读取指定类型的一定数量的记录
    ''' </summary>
    ''' <param name="iRecordMode"></param>
    ''' <param name="lCount"></param>
    ''' <returns></returns>
    Public Function ReadRecord(iRecordMode As Record.eRecordType, lCount As Integer) As Boolean
        ' The read runs in three steps. Step 1 requests the record info (8/1/0), step 2 reads the
        ' records in chunks, and step 3 updates the upload pointer and then returns the records.
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
        mReadRecordMode = iRecordMode
        ' lCount 0 means read all new records; ReadRecordStep1 then replaces it with the NewRecord
        ' count.
        mReadRecordMaxCount = lCount
        mReadRecordStep = 1
        mProgressMaxCount = 1 + lCount
        mDatabuf.Clear()
        CreateFrame(&H8, &H1, &H0)
        Return True
    End Function
    ''' <summary>
    ''' mReadRecordStep holds the current step (1–3) for ReadRecord_Return, mReadRecordMaxCount the
    ''' number of records to read, and mReadRecordMode the record type being read.
    ''' </summary>
    Private mReadRecordStep As Integer = 0
    Private mReadRecordMaxCount As Integer
    Private mReadRecordMode As Integer
    Public Sub ReadRecord_Return(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)

        Select Case mReadRecordStep
            Case 1
                ' In step 1, anything other than the 78-byte info reply is ignored.
                If CheckDataType(oData, &H8, &H1, &H0, &H4E) = True Then
                    ReadRecordStep1(oEvents, oData, oRtn)
                Else
                End If
            Case 2
                If oData.CmdType = &H58 And oData.CmdIndex = &H4 And oData.CmdPar = &H0 Then
                    Dim bVal() As Byte = oData.CmdData
                    ' The data packet header has the record count at 0–3 and the first record's
                    ' number at 4–7. Packets rejected by CheckRecordBeginNum are neither buffered
                    ' nor counted.
                    Dim iMyCount As Integer = ModTool.ByteToInt32(bVal, 0, 4)
                    Dim iBeginNum As UInteger = ModTool.ByteToInt32(bVal, 4, 4)
                    If CheckRecordBeginNum(iBeginNum) = True Then
                        mDatabuf.Add(bVal)
                        SetRecordNum(iBeginNum, iMyCount)
                        ProgressAdd(oEvents, iMyCount)
                    End If
                    mSendTime = DateTime.Now
                Else
                    ' On the end-of-read packet, if IsEndPacket holds and CheckRecordNum returns
                    ' False, step 3 starts. In every other case the next queued frame is sent.
                    If CheckDataType(oData, &H8, &H4, &HFF, 4) = True Then
                        '记录已经发送完毕 
                        If IsEndPacket() Then

                            '检查记录是否已经是全部。
                            If CheckRecordNum(mReadRecordModeByte, 300) = False Then
                                ReadRecordStep3(oRtn)
                                Exit Sub
                            End If
                        End If
                        CommandNex()
                        oRtn.SendNew = True
                    Else
                    End If
                End If
            Case 3
                ' Step 3 ends on the OK reply to the pointer update. mParValue is set to the read
                ' type so GetRecordList can decode the buffer.
                If oData.CmdType = &H21 And oData.CmdIndex = &H1 Then
                    Dim oList As New Collection
                    mParValue = mReadRecordMode
                    Dim oRecord As List(Of Record) = GetRecordList()

                    oList.Add(mParValue, "RecordType")
                    oList.Add(oRecord, "Record")

                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oList)
                    oRtn.Over = True
                    mOver = True
                End If
            Case Else
        End Select

    End Sub

#Region "读取记录方法"

    Private Sub ReadRecordStep1(oEvents As INConnectEvent, oData As IMPacketData, oRtn As CommandReturn)
        ' Reads the block for the requested type from the info reply. iUpload holds RecordAddr and
        ' iReadIndex holds UploadAddr.
        Dim oList As Collection = Me.AnalyzeRecordInfo(oData)
        Dim sKey As String = ConnectMain.GetRecordModeKey(mReadRecordMode)
        Dim iUpload As UInteger = oList(sKey & "RecordAddr")
        Dim iNewRecord As UInteger = oList(sKey & "NewRecord")
        Dim iReadIndex As UInteger = oList(sKey & "UploadAddr")
        Dim iCircle = oList(sKey & "Circle")
        Dim iMaxCount As UInteger = oList(sKey & "MaxCount")
        Dim iMax, iCount As Integer

        '如果等于0，那么久可以不读了。
        If iNewRecord = 0 Then
            ' The empty result still carries RecordType, in the same shape as a full result.
            oRtn.Over = True
            mOver = True
            Dim oNewList As New Collection
            Dim oRecord As New List(Of Record)
            oNewList.Add(mReadRecordMode, "RecordType")
            oNewList.Add(oRecord, "Record")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oNewList)
            Exit Sub
        End If


        '获得记录总数，如果请求的个数小于记录总数，那么就只读取请求的个数
        If iNewRecord < mReadRecordMaxCount Or mReadRecordMaxCount = 0 Then
            ' The request is cut to the number of new records, with 0 meaning all of them, and is
            ' then capped at capacity.
            mReadRecordMaxCount = iNewRecord
        End If
        If mReadRecordMaxCount > iMaxCount Then mReadRecordMaxCount = iMaxCount

        '单个命令读取的数量，默认300条
        iCount = 300

        '如果是循环
        If iCircle > 0 Then
            ' With the circle flag set, reading starts right after the record pointer; otherwise
            ' it starts right after the upload pointer.
            iReadIndex = iUpload
        End If
        iReadIndex += 1

        iMax = mReadRecordMaxCount

        '开始循环请求
        '总个数-（开始的位置-1），这样得出还有多少没有读取的
        '如果没有读取的大于读取的，那么还是只读取最大要求的
        'iCount 表示一个包请求的数据条数，默认300.
        Dim max, i, c As Integer

        ' mRecordBeginNumList is sized for the records to read and filled through AddRecordNum.
        ' mReadRecordModeByte is the record number put into each frame.
        mRecordBeginNumList = New Dictionary(Of UInteger, Byte)(mReadRecordMaxCount)
        mReadRecordModeByte = GetRecordNumOnType(mReadRecordMode)

        Do
            ' Example: capacity 1000, upload 200, record 500, no wrap, 650 requested out of 700
            ' new. Reading starts at 201; max = 1000-200 = 800, capped to 650; c = 650\300 = 2,
            ' plus 1 for the remaining 50. This gives frames 201/300, 501/300 and 801/50.
            max = iMaxCount - (iReadIndex - 1)
            If max > mReadRecordMaxCount Then max = mReadRecordMaxCount
            c = max \ iCount
            '求出还有没有读取的包
            If (max Mod iCount) > 0 Then c += 1

            i = 0
            AddRecordNum(iReadIndex, max)

            For t = 1 To c
                i = iCount
                If i > max Then i = max

                Dim bData(8) As Byte
                Dim b() As Byte
                bData(0) = mReadRecordModeByte
                b = Int32ToByte(iReadIndex)
                Array.Copy(b, 0, bData, 1, 4)
                b = Int32ToByte(i)
                Array.Copy(b, 0, bData, 5, 4)
                CreateFrame(&H8, &H4, &H0, 9, bData)

                ' Each frame advances the start address and reduces both the overall remainder and
                ' this stretch's remainder.
                iReadIndex += i
                mReadRecordMaxCount -= i
                max = max - i
                If mReadRecordMaxCount <= 0 Then Exit For
                If max <= 0 Then Exit For

            Next

            If mReadRecordMaxCount > 0 Then
                ' When a stretch reaches capacity, the start wraps to 1.
                If iReadIndex >= iMaxCount Then iReadIndex = 1
            Else
                Exit Do
            End If
            ' This exit ends the Do loop after its first pass, so only the frames for one stretch
            ' up to capacity are queued here.
            If 1 > 0 Then Exit Do
        Loop

        ' The last address requested (850 in the example) is kept for the step 3 pointer update.
        ' mReadRecordMaxCount is restored to the full count for the progress target.
        mRecordEndUploadAddr = iReadIndex - 1
        mReadRecordMaxCount = iMax

        mReadRecordStep = 2

        mProgressMaxCount = 1 + mReadRecordMaxCount
        ' Progress starts at 2, counting the info exchange.
        mProgressValue = 2
        oRtn.SendNew = True
        CommandNex()
    End Sub

    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInteger, ByRef iReadCount As UInt16, iReocrdMode As Byte)
        ' Builds the same 9-byte 8/4/0 read frame as ReadRecordStep1 from the start number, count
        ' and record number passed in.
        Dim bData(8) As Byte
        bData(0) = iReocrdMode
        Dim iTmp() As Byte = ModTool.Int32ToByte(iBeginNum)
        Array.Copy(iTmp, 0, bData, 1, 4)
        iTmp = ModTool.Int32ToByte(iReadCount)
        Array.Copy(iTmp, 0, bData, 5, 4)
        CreateFrame(&H8, &H4, &H0, 9, bData)
    End Sub

    Private Sub ReadRecordStep3(oRtn As CommandReturn)
        ' Sends the upload-pointer update (8/3/0) with the last requested address and circle byte
        ' 0, then moves to step 3, where the OK reply releases the buffered records.
        Dim bData(5) As Byte
        bData(0) = mReadRecordModeByte
        Dim bTmp() As Byte = Int32ToByte(mRecordEndUploadAddr)
        Array.Copy(bTmp, 0, bData, 1, 4)
        bData(5) = 0
        CreateFrame(&H8, &H3, &H0, 6, bData)
        oRtn.SendNew = True
        CommandNex()

        mReadRecordStep = 3
    End Sub

#End Region

#End Region

End Class

End Namespace
