' Builds request frames for a Bluetooth reader device and decodes its replies, on top of the
' FC8800Command base class it inherits. Most operations come in pairs. A builder sets
' mCommandCode, queues one or more frames with CreateFrame and may set mBroadcast. The matching
' _Return handler checks each reply, sets oRtn.Over and mOver, and publishes the decoded result
' through RaiseCommandAchieve. Multi-frame operations (card lists, time groups, records) queue
' several frames, advance with CommandNex and oRtn.SendNew = True, gather reply payloads in
' mDatabuf and track progress in mProgressValue against mProgressMaxCount. mParValue carries state
' such as a record type, card list or group index from a builder to its own handler.
Imports QuabeRix.Connect
Imports QuabeRix.Packet
Imports QuabeRix.Command
Imports QuabeRix.ModDefine

Namespace BluetoothReader
''' <summary>
''' Takes CreateFrame, CheckDataType, IsOKData, ProgressAdd and CommandNex from FC8800Command and
''' adds this device's command set. The three private fields below are used only by the staged
''' ReadRecord flow.
''' </summary>
Public Class BluetoothReaderCommand : Inherits FC8800Command

    ''' <summary>
    ''' Stage of ReadRecord. 1 waits for the record-info reply, 2 collects record data frames, and 3
    ''' waits for the acknowledgement of the upload-flag update. ReadRecord_Return dispatches on
    ''' this value.
    ''' </summary>
    Private mReadRecordStep As Integer = 0
    ''' <summary>
    ''' Number of records ReadRecord asks for. ReadRecordStep1 clamps it to the new and total
    ''' counts, counts it down while queueing frames, then restores the clamped value.
    ''' </summary>
    Private mReadRecordMaxCount As Integer
    ''' <summary>
    ''' Record type passed to ReadRecord. It is kept here because step 3 copies it into mParValue
    ''' only just before GetRecordList needs it.
    ''' </summary>
    Private mReadRecordMode As Integer

    Public Sub New(ByVal oInfo As ConnectInfo)
        MyBase.New(oInfo)
    End Sub

    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "BluetoothReader"
        End Get
    End Property

    '********************************************************************
    '写入设备SN
    '<param name="sSN">SN编码，长度为16</param>
    Public Function WriteSN(ByVal sSN As String, ByVal sPassword As String) As Boolean
        ' Returns False without queueing any frame unless sPassword matches the fixed literal
        ' exactly; under VB's default binary compare the match is case-sensitive.
        If sPassword <> "FC61006535" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bySN() As Byte = gASCII.GetBytes(sSN)
        ' The frame's length field is fixed at 16 whatever sSN's ASCII byte count is, so callers
        ' must pass 16 ASCII characters. CreateFrame's arguments here are type, index, parameter,
        ' length and data.
        CreateFrame(1, 1, 0, 16, bySN)
        Return True
    End Function

    Public Sub WriteSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' IsOKData decides from the reply whether the device acknowledged. Its result ends the
        ' command through oRtn and is mirrored into mOver, a pattern every acknowledgement-only
        ' handler in this file repeats.
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '写入设备SN
    '<param name="sSN">SN编码，长度为16</param>
    Public Function WriteSN_Bro(ByVal sSN As String, ByVal sPassword As String) As Boolean
        If sPassword <> "FC61006535" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bySN() As Byte = gASCII.GetBytes(sSN)
        ' Differs from WriteSN only in sending parameter 1 instead of 0 and in forcing mBroadcast
        ' to True.
        CreateFrame(1, 1, 1, 16, bySN)
        mBroadcast = True
        Return True
    End Function

    Public Sub WriteSN_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '读取设备SN
    '<param name="bBroadcast">是否为广播操作</param>
    Public Function ReadSN(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSN
        ' A read request carries no payload; only type 1, index 2, parameter 0 goes out,
        ' optionally as a broadcast.
        CreateFrame(1, 2, 0)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' CheckDataType accepts the reply only when type, index and parameter are 1, 2, 0 and the
        ' payload is 16 bytes. Any other reply leaves the command open and the handler returns
        ' without raising anything.
        oRtn.Over = CheckDataType(oData, 1, 2, 0, 16)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        ' Both the raw 16 bytes and their ASCII text are returned, under the keys SNByte and SN,
        ' so callers can use either form.
        oCol.Add(oData.CmdData, "SNByte")
        oCol.Add(gASCII.GetString(oData.CmdData), "SN")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '写入连接密码
    '<param name="sPassword">密码，八位16进制编码字符串或4字节字节数组</param>
    Public Function WriteConnPassword(ByVal sPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword
        ' CheckHexLen brings the password to an 8-character hex string, which HexToByte turns into
        ' the 4 bytes the frame declares. The same string is also stored in mNewPassword.
        mParValue = CheckHexLen(sPassword, 8)
        mNewPassword = mParValue
        Dim byPassword() As Byte = HexToByte(mParValue)
        CreateFrame(1, 3, 0, 4, byPassword)
        Return True
    End Function

    Public Sub WriteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '读取连接密码
    '<param name="bBroadcast">是否为广播操作</param>
    Public Function ReadConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
        ' The current password goes out as 4 bytes for the device to check. The 4-byte reply is
        ' turned back into hex text with ByteToHex before being reported.
        Dim byPassword() As Byte = HexToByte(CheckHexLen(sCheckPassword, 8))
        CreateFrame(1, 4, 0, 4, byPassword)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub ReadConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 4, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sPassowrd As String = ByteToHex(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sPassowrd)
    End Sub

    '********************************************************************
    '删除连接密码
    '<param name="sCheckPassword">密码，八位16进制编码字符串或4字节字节数组</param>
    '<param name="bBroadcast">是否为广播操作</param>
    Public Function DeleteConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteConnPassword
        ' mNewPassword is set to eight F characters, the same 8-hex-digit form WriteConnPassword
        ' stores there. The frame itself carries only the current password.
        mNewPassword = New String("F"c, 8)
        Dim byPassword() As Byte = HexToByte(CheckHexLen(sCheckPassword, 8))
        CreateFrame(1, 5, 0, 4, byPassword)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub DeleteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取TCP信息
    Public Function GetTCPInfo(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPInfo
        CreateFrame(1, 6, 0)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub GetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' The TCP reply must be exactly 135 bytes. TCPInfo.SetByte then reads the whole payload
        ' into a new TCPInfo object for the caller.
        oRtn.Over = CheckDataType(oData, 1, 6, 0, 135)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oTCP As New TCPInfo
        oTCP.SetByte(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTCP)
    End Sub

    '********************************************************************
    '设置TCP信息
    Public Function SetTCPInfo(ByVal oTCP As TCPInfo, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPInfo
        With oTCP
            ' GetByte_IPInfo supplies the IP section of oTCP. The frame length is taken from that
            ' array, so the payload size follows TCPInfo rather than a constant here.
            Dim byDate As Byte() = .GetByte_IPInfo()
            CreateFrame(1, 6, 1, byDate.Length, byDate)
        End With
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub SetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '设置TCP MAC
    Public Function SetTCPMAC(ByVal sMAC As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPMAC
        ' TCPInfo.MACToByte converts the MAC text into bytes; the frame declares exactly 6 of
        ' them.
        Dim byDate As Byte() = TCPInfo.MACToByte(sMAC)
        CreateFrame(1, 6, 2, 6, byDate)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub SetTCPMAC_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '设置TCP服务器信息
    Public Function SetTCPServer(ByVal oTCP As TCPInfo, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPServer
        With oTCP
            ' Same type and index as SetTCPInfo, but with parameter 3 and the server section
            ' returned by GetByte_ServerInfo.
            Dim byDate As Byte() = .GetByte_ServerInfo()
            CreateFrame(1, 6, 3, byDate.Length, byDate)
        End With
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub SetTCPServer_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '设置TCP服务器信息EX
    Public Function SetTCPServerEx(ByVal iNum As Byte, ByVal bUse As Boolean, ByVal oTCP As TCPInfo) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPServerEx
        With oTCP
            ' Payload is the slot number, a use flag of 1 or 0, then the extended server bytes.
            ' 106 is only the list's starting capacity; the length sent is the actual count.
            Dim byDate As Byte() = .GetByte_ServerInfoEx()
            Dim i As New List(Of Byte)(106)
            i.Add(iNum)
            If bUse = True Then
                i.Add(1)
            Else
                i.Add(0)
            End If
            i.AddRange(byDate)
            CreateFrame(1, 6, 4, i.Count, i.ToArray)
        End With
        Return True
    End Function

    Public Sub SetTCPServerEx_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取TCP服务器信息EX
    Public Function GetTCPServerEx(ByVal iNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPServerEx
        CreateFrame(1, 6, 5, 1, New Byte() {iNum})
        Return True
    End Function

    Public Sub GetTCPServerEx_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' Expects 106 bytes: byte 0 is the slot number and byte 1 the use flag, where only the
        ' value 1 reads as True. The remaining 104 bytes go to SetByte_ServerEx, matching what
        ' SetTCPServerEx sends.
        oRtn.Over = CheckDataType(oData, 1, 6, 5, 106)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim i() As Byte = oData.CmdData
        oCol.Add(i(0), "Num")
        oCol.Add(i(1) = 1, "Use")
        Dim oTCP As New TCPInfo
        oTCP.SetByte_ServerEx(copyOfRange(i, 2, 104))
        oCol.Add(oTCP, "TCP")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置wifi
    Public Function SetWifi(ByVal iWorkMode As Byte, ByVal sWifiName As String, ByVal sWifiPWD As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetWIFI
        Dim l As New List(Of Byte)(106)
        l.Add(iWorkMode)
        ' Only work mode 2 carries text: name and password joined by a comma and encoded with
        ' gEncDefault. For example, name lab and password 1234 send the bytes of lab,1234 after
        ' the mode byte. Any other mode sends the mode byte alone.
        If iWorkMode = 2 Then
            sWifiName = sWifiName & "," & sWifiPWD
            l.AddRange(gEncDefault.GetBytes(sWifiName))
        Else
            sWifiName = Nothing
        End If
        CreateFrame(1, 6, 16, l.Count, l.ToArray)
        Return True
    End Function

    Public Sub SetWifi_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取wifi
    Public Function GetWifi() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetWIFI
        CreateFrame(1, 6, 17)
        Return True
    End Function

    Public Sub GetWifi_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' No payload length is given to CheckDataType because the reply's length varies with the
        ' work mode.
        oRtn.Over = CheckDataType(oData, 1, 6, 17)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim bytResp() As Byte = oData.CmdData
        Dim iWorkMode As Byte
        iWorkMode = bytResp(0)
        oCol.Add(iWorkMode, "WorkMode")
        If iWorkMode = 2 Then
            ' copyOfRange's third argument is a length, so this takes everything after the mode
            ' byte: for a 10-byte reply, bytes 1 to 9.
            bytResp = copyOfRange(bytResp, 1, bytResp.Count - 1)
            Dim sTmp As String = gEncDefault.GetString(bytResp)
            ' Text without a comma is returned whole as WifiInfo. Otherwise the first two
            ' comma-separated parts become WifiName and WifiPWD, so the keys present depend on the
            ' reply.
            If sTmp.IndexOf(",") = -1 Then
                oCol.Add(sTmp, "WifiInfo")
            Else
                Dim arTmp As String() = sTmp.Split(","c)
                oCol.Add(arTmp(0), "WifiName")
                oCol.Add(arTmp(1), "WifiPWD")
            End If
        End If
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '获取wifi状态
    Public Function GetWifiStatus() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetWIFIStatus
        CreateFrame(1, 6, 18)
        Return True
    End Function

    Public Sub GetWifiStatus_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' No length is checked here; the fixed offsets below need at least 46 bytes.
        oRtn.Over = CheckDataType(oData, 1, 6, 18)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim bytResp() As Byte = oData.CmdData
        Dim iWorkMode As Byte = bytResp(0)
        oCol.Add(iWorkMode, "WorkMode")
        ' Fixed layout: byte 0 mode, bytes 1-20 name, 21-40 password, 41 status, and 42-45 an IPv4
        ' address converted by TCPInfo.ByteToIP. The two text fields are converted by
        ' ByteToString.
        Dim sWifiName As String = ByteToString(copyOfRange(bytResp, 1, 20))
        Dim sWifiPWD As String = ByteToString(copyOfRange(bytResp, 21, 20))
        Dim i As Byte = bytResp(41)
        Dim oIP As String = TCPInfo.ByteToIP(copyOfRange(bytResp, 42, 4))
        oCol.Add(sWifiName, "WifiName")
        oCol.Add(sWifiPWD, "WifiPWD")
        oCol.Add(i, "Status")
        oCol.Add(oIP, "IP")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '获取设备注册截止日期
    Public Function ReadEquptDeadline() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptDeadline
        CreateFrame(1, 7, 0)
        Return True
    End Function

    Public Sub ReadEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' The deadline is a 2-byte value, read through ByteToInt32 and widened to Int64 for the
        ' caller.
        oRtn.Over = CheckDataType(oData, 1, 7, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim lDeadline As Int64
        lDeadline = ByteToInt32(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDeadline)
    End Sub

    '********************************************************************
    '写入设备注册截止日期
    '<param name="lDeadline">注册截至日期</param>
    Public Function WriteEquptDeadline(ByVal lDeadline As Int64) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteEquptDeadline
        ' The Int64 argument is narrowed to UInt16 to fit the 2-byte field. With VB's integer
        ' overflow checking on, values outside 0 to 65535 throw instead of wrapping.
        CreateFrame(1, 7, 1, 2, Int16ToByte(CType(lDeadline, UInt16)))
        Return True
    End Function

    Public Sub WriteEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取设备固件版本
    Public Function ReadEquptVer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        CreateFrame(1, 8, 0)
        Return True
    End Function

    Public Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 8, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sVer As String = gASCII.GetString(oData.CmdData)
        Dim dVer As Double
        ' The four ASCII digits become major.minor: reply text 0105 becomes 01.05 and parses to
        ' 1.05. InvariantCulture keeps the period as the decimal separator under any system
        ' locale.
        dVer = Double.Parse(Mid$(sVer, 1, 2) & "." & Mid$(sVer, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, dVer)
    End Sub

    '********************************************************************
    '获取设备记录模式
    Public Function ReadRecordMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordMode
        CreateFrame(1, 9, 0)
        Return True
    End Function

    Public Sub ReadRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' The single mode byte is returned unchanged; WriteRecordMode sends the same one-byte form
        ' with parameter 1.
        oRtn.Over = CheckDataType(oData, 1, 9, 0, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    '********************************************************************
    '写入设备记录模式
    Public Function WriteRecordMode(ByVal lMode As Byte) As Boolean
        Dim bData() As Byte
        ReDim bData(0)
        bData(0) = lMode
        mCommandCode = ConnectMain.eCommandCode.cmdWriteRecordMode
        CreateFrame(1, 9, 1, 1, bData)
        Return True
    End Function

    Public Sub WriteRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取识读器感应距离
    Public Function GetReaderRange() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderRange
        CreateFrame(1, 10, 0)
        Return True
    End Function

    Public Sub GetReaderRange_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' Range, output, work type and send-adjudge queries all return their one byte unchanged.
        ' Each setter sends one byte under the same index with the matching parameter.
        oRtn.Over = CheckDataType(oData, 1, 10, 0, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    '********************************************************************
    '设置识读器感应距离
    Public Function SetReaderRange(ByVal iValue As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderRange
        CreateFrame(1, 10, 1, 1, New Byte() {iValue})
        Return True
    End Function

    Public Sub SetReaderRange_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '设置识读器输出信息
    Public Function SetReaderOutput(ByVal iValue As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderOutput
        CreateFrame(1, 10, 2, 1, New Byte() {iValue})
        Return True
    End Function

    Public Sub SetReaderOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取识读器输出信息
    Public Function GetReaderOutput() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderOutput
        CreateFrame(1, 10, 3)
        Return True
    End Function

    Public Sub GetReaderOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, 3, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    '********************************************************************
    '获取读同卡间隔时间
    Public Function GetReaderInterval() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInterval
        CreateFrame(1, 10, 4)
        Return True
    End Function

    Public Sub GetReaderInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' The 10-byte reply: byte 0 is the use flag (only 1 reads as True) and byte 1 the mode.
        ' Four 16-bit times follow at offsets 2, 4, 6 and 8: port 1 expire, port 1 protect, port 2
        ' expire, port 2 protect. The raw bytes are cloned for ByteData.
        oRtn.Over = CheckDataType(oData, 1, 10, 4, 10)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim bytResp() As Byte = oData.CmdData
        oCol.Add(bytResp.Clone, "ByteData")
        oCol.Add(bytResp(0) = 1, "Use")
        oCol.Add(bytResp(1), "Mode")
        Dim i As UInt16
        i = ByteToInt16(bytResp, 2)
        oCol.Add(i, "Port1ExpireTime")
        i = ByteToInt16(bytResp, 4)
        oCol.Add(i, "Port1ProtectTime")
        i = ByteToInt16(bytResp, 6)
        oCol.Add(i, "Port2ExpireTime")
        i = ByteToInt16(bytResp, 8)
        oCol.Add(i, "Port2ProtectTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置读同卡间隔时间
    Public Function SetReaderInterval(ByVal bUse As Boolean, ByVal iMode As Byte, ByVal iPort1ExpireTime As UInt16, ByVal iPort1ProtectTime As UInt16, ByVal iPort2ExpireTime As UInt16, ByVal iPort2ProtectTime As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInterval
        Dim i As Byte()
        ' New Byte(9) gives 10 zeroed bytes, so byte 0 stays 0 when bUse is False. The layout
        ' mirrors what GetReaderInterval_Return decodes, with each time written into its 2-byte
        ' slot by Int16ToByte.
        i = New Byte(9) {}
        If bUse = True Then i(0) = 1
        i(1) = iMode
        Dim bytTmp() As Byte
        bytTmp = Int16ToByte(iPort1ExpireTime)
        Array.Copy(bytTmp, 0, i, 2, 2)
        bytTmp = Int16ToByte(iPort1ProtectTime)
        Array.Copy(bytTmp, 0, i, 4, 2)
        bytTmp = Int16ToByte(iPort2ExpireTime)
        Array.Copy(bytTmp, 0, i, 6, 2)
        bytTmp = Int16ToByte(iPort2ProtectTime)
        Array.Copy(bytTmp, 0, i, 8, 2)
        CreateFrame(1, 10, 5, 10, i)
        Return True
    End Function

    Public Sub SetReaderInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取设备的工作时间
    Public Function GetCardWorkCycle() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardWorkCycle
        CreateFrame(1, 10, 6)
        Return True
    End Function

    Public Sub GetCardWorkCycle_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, 6, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bytResp() As Byte = oData.CmdData
        Dim oCol As New Collection
        ' Two bytes: byte 0 sleep time and byte 1 send time, the same order SetCardWorkCycle
        ' sends.
        oCol.Add(bytResp.Clone, "ByteData")
        oCol.Add(bytResp(0), "SleepTime")
        oCol.Add(bytResp(1), "SendTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置设备的工作时间
    Public Function SetCardWorkCycle(ByVal iSleepTime As Byte, ByVal iSendTime As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetCardWorkCycle
        ' Both values are capped at 60 before sending: 90 sleep and 5 send go out as 60 and 5, and
        ' values up to 60 pass unchanged.
        If iSleepTime > 60 Then iSleepTime = 60
        If iSendTime > 60 Then iSendTime = 60
        CreateFrame(1, 10, 7, 2, New Byte() {iSleepTime, iSendTime})
        Return True
    End Function

    Public Sub SetCardWorkCycle_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取识读器的工作类型
    Public Function GetReaderWorkType() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderWorkType
        CreateFrame(1, 10, 8)
        Return True
    End Function

    Public Sub GetReaderWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, 8, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    '********************************************************************
    '设置识读器的工作类型
    Public Function SetReaderWorkType(ByVal iValue As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderWorkType
        CreateFrame(1, 10, 9, 1, New Byte() {iValue})
        Return True
    End Function

    Public Sub SetReaderWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取是否仅允许合法卡发送刷卡信息
    Public Function GetSendAdjudgeOnly() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetSendAdjudgeOnly
        CreateFrame(1, 10, 10)
        Return True
    End Function

    Public Sub GetSendAdjudgeOnly_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, 10, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    '********************************************************************
    '设置是否仅允许合法卡发送刷卡信息
    Public Function SetSendAdjudgeOnly(ByVal iValue As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetSendAdjudgeOnly
        CreateFrame(1, 10, 11, 1, New Byte() {iValue})
        Return True
    End Function

    Public Sub SetSendAdjudgeOnly_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '启动监控信息上传
    '<param name="bBroadcast">是否广播设置</param>
    Public Function BeginWatch(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch
        CreateFrame(1, 11, 0)
        ' Watch start and stop differ only in parameter 0 or 1; both carry no payload and may be
        ' broadcast.
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub BeginWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '关闭监控信息上传
    '<param name="bBroadcast">是否广播设置</param>
    Public Function CloseWatch(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch
        CreateFrame(1, 11, 1)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub CloseWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取设备当前状态
    Public Function GetState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetState
        CreateFrame(1, 14, 0)
        Return True
    End Function

    Public Sub GetState_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' Field offsets in the 32-byte state: 0-1 relay, 2-3 run, 4-5 door, 6-7 alarm, 8-10 relay
        ' work, 11-12 locked, 13 watch. Then 14-19 hold three 16-bit counters, 20-25 the start
        ' time, 26-27 temperature, 28-29 voltage and 30-31 reader sensor.
        oRtn.Over = CheckDataType(oData, 1, 14, 0, 32)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim bytResp() As Byte = oData.CmdData
        oCol.Add(bytResp.Clone(), "ByteData")
        Dim bytValue() As Byte

        bytValue = copyOfRange(bytResp, 0, 2)
        oCol.Add(bytValue, "RelayState")
        bytValue = copyOfRange(bytResp, 2, 2)
        oCol.Add(bytValue, "RunState")
        bytValue = copyOfRange(bytResp, 4, 2)
        oCol.Add(bytValue, "DoorState")
        bytValue = copyOfRange(bytResp, 6, 2)
        oCol.Add(bytValue, "AlarmState")

        bytValue = copyOfRange(bytResp, 8, 3)
        oCol.Add(bytValue, "RelayWorkState")
        bytValue = copyOfRange(bytResp, 11, 2)
        oCol.Add(bytValue, "LockedState")
        oCol.Add(bytResp(13), "WatchState")

        Dim i As UInt16
        i = ByteToInt16(bytResp, 14)
        oCol.Add(i, "RunDay")
        i = ByteToInt16(bytResp, 16)
        oCol.Add(i, "FormatCount")
        i = ByteToInt16(bytResp, 18)
        oCol.Add(i, "RestartCount")
        bytValue = copyOfRange(bytResp, 20, 6)
        ' Six bytes from offset 20 are decoded by ByteToDateTime into the StartTime value.
        oCol.Add(ByteToDateTime(bytValue), "StartTime")

        bytValue = copyOfRange(bytResp, 26, 2)
        Dim iTmp As Integer
        iTmp = bytValue(1)
        ' Byte 26 is a sign flag, where 0 means below zero, and byte 27 is the magnitude: {0, 5}
        ' gives -5 and {1, 23} gives 23.
        If bytValue(0) = 0 Then iTmp = -iTmp
        oCol.Add(iTmp, "Temperature")

        bytValue = copyOfRange(bytResp, 28, 2)
        Dim dTmp As Single
        ' Byte 28 is the whole part and byte 29 the hundredths: {12, 5} gives 12 + 0.05 = 12.05,
        ' held as a Single.
        dTmp = bytValue(1) / 100
        dTmp = bytValue(0) + dTmp
        oCol.Add(dTmp, "Voltage")

        bytValue = copyOfRange(bytResp, 30, 2)
        oCol.Add(bytValue, "ReaderSensor")

        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '关闭报警
    Public Function CloseAlarm(ByVal bPorts As BitArray, ByVal bAlarmFlg As BitArray) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseAlarm
        Dim bytParData() As Byte
        ReDim bytParData(2)
        Dim bytTmp(1) As Byte
        ' BitArray.CopyTo packs bits least significant first, so port bit 0 becomes bit 0 of byte
        ' 0. Only that first byte is kept as the port mask in payload byte 0.
        bPorts.CopyTo(bytTmp, 0)
        bytParData(0) = bytTmp(0)
        bAlarmFlg.CopyTo(bytTmp, 0)
        ' The alarm-flag bits are packed low byte first and then swapped, so the high byte goes
        ' first. A set bit 0 gives {1, 0}, sent as 0x00, 0x01 in payload bytes 1 and 2.
        Array.Reverse(bytTmp)
        Array.Copy(bytTmp, 0, bytParData, 1, 2)
        CreateFrame(1, 13, 0, 3, bytParData)
        Return True
    End Function

    Public Sub CloseAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '初始化设备参数
    Public Function IniEqupt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        CreateFrame(1, 15, 0)
        Return True
    End Function

    Public Sub IniEqupt_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '清空工作计数器
    Public Function ClearWorkCounter() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearWorkCounter
        CreateFrame(1, 15, 1)
        Return True
    End Function

    Public Sub ClearWorkCounter_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '读取设备编号
    '<param name="lNetNum">设备编号</param>
    '<param name="bBroadcast">是否为广播操作</param>
    Public Function SearchEquptOnNetNum(ByVal lNetNum As Int64, ByVal bBroadcast As Boolean) As Boolean
        Dim bDate() As Byte
        ' The Int64 number is narrowed through UInt16 to 2 bytes, as in WriteEquptDeadline.
        bDate = Int16ToByte(CType(lNetNum, UInt16))
        mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
        CreateFrame(1, 254, 0, 2, bDate)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub SearchEquptOnNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' Over is set False and never raised here, so the command stays open. Every reply matching
        ' type 49, index 254, parameter 0 raises its own achieve event, letting replies from more
        ' than one device each be reported.
        oRtn.Over = False
        If oData.CmdType = 49 And oData.CmdIndex = 254 And oData.CmdPar = 0 Then
            Dim oCol As New Collection
            Dim bDate() As Byte = oData.CmdData()
            oCol.Add(bDate.Clone, "ByteData")
            ' SN and SNByte are taken from oRtn rather than from the reply payload.
            oCol.Add(oRtn.SNByte, "SNByte")
            oCol.Add(oRtn.SN, "SN")
            ' A 135-byte payload, the length GetTCPInfo_Return also requires, is parsed into a
            ' TCPInfo as well. Other lengths are returned only as raw bytes.
            If bDate.Length = 135 Then
                Dim oTCP As New TCPInfo
                oTCP.SetByte(bDate)
                oCol.Add(oTCP, "TCP")
            End If
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
        End If
    End Sub

    '********************************************************************
    '设置设备编号
    '<param name="lNetNum">设备编号</param>
    '<param name="bBroadcast">是否为广播操作</param>
    Public Function SetEquptNetNum(ByVal lNetNum As Int64, ByVal bBroadcast As Boolean) As Boolean
        Dim bDate() As Byte
        bDate = Int16ToByte(CType(lNetNum, UInt16))
        mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
        CreateFrame(1, 254, 1, 2, bDate)
        mBroadcast = bBroadcast
        Return True
    End Function

    Public Sub SetEquptNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '写入设备数据  ＯＫ
    '<param name="sHex">待写入数据，16进制编码字符串</param>
    Public Function WriteMemory(ByVal sHex As String) As Boolean
        ' Dim bData(29) gives a fixed 30-byte block. A shorter hex string is zero-padded and a
        ' longer one truncated: A1B2 sends 0xA1, 0xB2 and 28 zero bytes.
        Dim bData(29) As Byte
        Dim bHex() As Byte = HexToByte(sHex)
        Dim iLen As Integer
        If bData.Length > bHex.Length Then
            iLen = bHex.Length
        Else
            iLen = bData.Length
        End If
        Array.Copy(bHex, bData, iLen)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteMemory
        CreateFrame(1, 240, 0, 30, bData)
        Return True
    End Function

    Public Sub WriteMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '读取设备数据  ＯＫ
    Public Function ReadMemory() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadMemory
        CreateFrame(1, 240, 1)
        Return True
    End Function

    Public Sub ReadMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 240, 1, 30)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        ' The 30-byte payload is handed to the caller as the raw byte array, without decoding.
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
    End Sub

    '********************************************************************
    '读取当前时间  ＯＫ
    Public Function ReadTime() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadTime
        CreateFrame(2, 1, 0)
        Return True
    End Function

    Public Sub ReadTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 2, 1, 0, 7)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bResp() As Byte = oData.CmdData
        Dim dCurrTime As DateTime
        ' The 7-byte reply is decoded by ByteToDateTime, the counterpart of the 7-byte BCD time
        ' WriteTime sends.
        dCurrTime = ByteToDateTime(bResp)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, dCurrTime)
    End Sub

    '********************************************************************
    '写入当前时间  ＯＫ
    '<param name="bBroadcast">是否广播设置</param>
    Public Function WriteTime(ByVal bBroadcast As Boolean) As Boolean
        ' GetBCDTime without an argument supplies the current time in BCD form for the 7-byte
        ' payload.
        Dim bDate() As Byte = ModDefine.GetBCDTime()
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTime
        CreateFrame(2, 2, 0, 7, bDate)
        mBroadcast = bBroadcast
        Return True
    End Function

    Protected Overrides Sub UpdateWriteCmdTimeData()
        ' Replaces the payload of the active queued frame with a fresh BCD time. A time frame
        ' rebuilt through this hook therefore carries the moment of the call rather than the time
        ' WriteTime ran.
        mPacketDataList(mActivityPacketIndex).CmdData = GetBCDTime(Now)
    End Sub

    Public Sub WriteTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '写入自定义时间  ＯＫ
    '<param name="oDate">自定义时间</param>
    Public Function WriteTimeDefine(ByVal oDate As DateTime) As Boolean
        Dim bDate() As Byte = ModDefine.GetBCDTime(oDate)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeDefine
        ' Sends the same type 2, index 2, parameter 0 frame as WriteTime, but carries the caller's
        ' time instead of the current one.
        CreateFrame(2, 2, 0, 7, bDate)
        Return True
    End Function

    Public Sub WriteTimeDefine_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '读取时间自动校准见时间设置  ＯＫ
    Public Function ReadAutoTimeRepair() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadAutoTimeRepair
        CreateFrame(2, 3, 0)
        Return True
    End Function

    Public Sub ReadAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 2, 3, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bResp() As Byte = oData.CmdData
        Dim oCol As New Collection
        oCol.Add(bResp.Clone, "ByteData")
        ' Byte 0 is the auto-repair setting and byte 1 the repair time, the order
        ' WriteAutoTimeRepair writes.
        oCol.Add(bResp(0), "AutoRepair")
        oCol.Add(bResp(1), "RepairTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置时间自动校准得时间设置  ＯＫ
    '<param name="iAutoRepair">是否自动校准</param>
    '<param name="iRepairTime">校准时间点</param>
    Public Function WriteAutoTimeRepair(ByVal iAutoRepair As Integer, ByVal iRepairTime As Integer) As Boolean
        Dim bDate() As Byte
        ReDim bDate(1)
        ' Both Integer arguments are narrowed to single bytes; with overflow checking on, values
        ' outside 0 to 255 throw.
        bDate(0) = CType(iAutoRepair, Byte)
        bDate(1) = CType(iRepairTime, Byte)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteAutoTimeRepair
        CreateFrame(2, 3, 1, 2, bDate)
        Return True
    End Function

    Public Sub WriteAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取继电器信息  ＯＫ
    Public Function GetRelayInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayInfo
        CreateFrame(3, 2, 0)
        Return True
    End Function

    Public Sub GetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 2, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        ' The 2-byte relay information is reported raw; SetRelayInfo writes the same two bytes.
        Dim bResp() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bResp)
    End Sub

    '********************************************************************
    '设置继电器信息  ＯＫ
    Public Function SetRelayInfo(ByVal bRelayPar() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayInfo
        Dim bDate() As Byte
        ReDim bDate(1)
        ' Only the first two bytes of bRelayPar are sent, so the array needs at least two
        ' elements.
        bDate(0) = bRelayPar(0)
        bDate(1) = bRelayPar(1)
        CreateFrame(3, 2, 1, 2, bDate)
        Return True
    End Function

    Public Sub SetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Brings a port list to exactly two bytes. Shorter input is zero-padded and extra elements are
    ''' dropped: {5} gives {5, 0}, {1, 2, 3} gives {1, 2}, and an empty array gives {0, 0}.
    ''' </summary>
    Private Function GetPortValue(ByVal iPorts() As Byte) As Byte()
        Dim bPorts() As Byte
        ReDim bPorts(1)
        For i = 0 To iPorts.Length - 1
            bPorts(i) = iPorts(i)
            If i = 1 Then Exit For
        Next

        Return bPorts
    End Function

    '********************************************************************
    '强制打开继电器  ＯＫ
    Public Function OpenRelay(ByVal iPorts() As Byte) As Boolean

        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        ' The two port bytes are the whole payload. CloseRelay, HoldRelay, LockRelay and
        ' UnlockRelay build the same payload under other index and parameter values.
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(3, 3, 0, 2, bPorts)
        Return True
    End Function

    Public Sub OpenRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Overload with a third byte: parameter &amp;H80 instead of 0, and iNum follows the two port
    ''' bytes in a 3-byte payload. It sets the same cmdOpenRelay code as the two-byte form.
    ''' </summary>
    Public Function OpenRelay(ByVal iPort() As Byte, ByVal iNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        Dim bPorts() As Byte = GetPortValue(iPort)
        Dim byData(2) As Byte
        Array.Copy(bPorts, byData, 2)
        byData(2) = iNum
        CreateFrame(3, 3, &H80, 3, byData)
        Return True
    End Function

    '********************************************************************
    '强制关闭继电器   ＯＫ
    Public Function CloseRelay(ByVal iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(3, 3, 1, 2, bPorts)
        Return True
    End Function

    Public Sub CloseRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '强制保持打开继电器  未检查
    Public Function HoldRelay(ByVal iPorts() As Byte) As Boolean

        mCommandCode = ConnectMain.eCommandCode.cmdHoldRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(3, 3, 2, 2, bPorts)
        Return True
    End Function

    Public Sub HoldRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '锁定继电器工作状态
    Public Function LockRelay(ByVal iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdLockRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(3, 4, 0, 2, bPorts)
        Return True
    End Function

    Public Sub LockRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '解锁继电器工作状态
    Public Function UnlockRelay(ByVal iPorts() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdUnlockRelay
        Dim bPorts() As Byte = GetPortValue(iPorts)
        CreateFrame(3, 4, 1, 2, bPorts)
        Return True
    End Function

    Public Sub UnlockRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取继电器工作时间  ＯＫ
    '<param name="iPort">继电器端口号</param>
    Public Function GetRelayHoldTime(ByVal iPort As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayHoldTime
        ' The Integer port is narrowed to one byte; with overflow checking on, values outside 0 to
        ' 255 throw.
        CreateFrame(3, 8, 0, 1, New Byte() {CType(iPort, Byte)})
        Return True
    End Function

    Public Sub GetRelayHoldTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' 3-byte reply: the port byte, then a 16-bit time at offset 1 read by ByteToInt16.
        oRtn.Over = CheckDataType(oData, 3, 8, 0, 3)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim byData() As Byte = oData.CmdData
        oCol.Add(byData.Clone, "ByteData")
        oCol.Add(byData(0), "Port")
        Dim i As UInt16
        i = ByteToInt16(byData, 1)
        oCol.Add(i, "Time")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置继电器工作时间  ＯＫ
    '<param name="iPort">继电器端口号</param>
    '<param name="iTime">工作时长，单位毫秒</param>
    Public Function SetRelayHoldTime(ByVal iPort As Integer, ByVal iTime As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayHoldTime
        Dim byPar(2) As Byte
        Dim byTime() As Byte = Int16ToByte(iTime)
        byPar(0) = CType(iPort, Byte)
        ' The payload mirrors GetRelayHoldTime's reply: the port byte, then the 2-byte time from
        ' Int16ToByte at offset 1.
        Array.Copy(byTime, 0, byPar, 1, 2)
        CreateFrame(3, 8, 1, 3, byPar)
        Return True
    End Function

    Public Sub SetRelayHoldTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取输入口无效卡报警动作  ＯＫ
    '<param name="iPort">感应头端口号</param>
    Public Function GetInvalidCardAlarmOpt(ByVal iPort As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetInvalidCardAlarmOpt
        ' Reads with parameter 1, while SetInvalidCardAlarmOpt writes with parameter 0 under the
        ' same index.
        CreateFrame(3, 10, 1, 1, New Byte() {CType(iPort, Byte)})
        Return True
    End Function

    Public Sub GetInvalidCardAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' 2-byte reply: port then use byte, returned as the raw byte rather than a Boolean.
        oRtn.Over = CheckDataType(oData, 3, 10, 1, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim byData() As Byte = oData.CmdData
        oCol.Add(byData.Clone, "ByteData")
        oCol.Add(byData(0), "Port")
        oCol.Add(byData(1), "Use")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置输入口无效卡报警动作  ＯＫ
    '<param name="iPort">感应头端口号</param>
    '<param name="bUse">是否使用</param>
    Public Function SetInvalidCardAlarmOpt(ByVal iPort As Integer, ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetInvalidCardAlarmOpt
        Dim byTmp(1) As Byte
        byTmp(0) = CType(iPort, Byte)
        If bUse Then byTmp(1) = 1
        CreateFrame(3, 10, 0, 2, byTmp)
        Return True
    End Function

    Public Sub SetInvalidCardAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取黑名单内卡报警动作  ＯＫ
    '<param name="iPort">感应头端口号</param>
    Public Function GetBalcklistAlarmOpt(ByVal iPort As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetBalcklistAlarmOpt
        ' Reads with parameter 3; SetBalcklistAlarmOpt writes with parameter 2 under the same
        ' index.
        CreateFrame(3, 10, 3, 1, New Byte() {CType(iPort, Byte)})
        Return True
    End Function

    Public Sub GetBalcklistAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 10, 3, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim byData() As Byte = oData.CmdData
        oCol.Add(byData.Clone, "ByteData")
        oCol.Add(byData(0), "Port")
        oCol.Add(byData(1), "Use")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置黑名单内卡报警动作  ＯＫ
    '<param name="iPort">感应头端口号</param>
    '<param name="bUse">是否使用</param>
    Public Function SetBalcklistAlarmOpt(ByVal iPort As Integer, ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetBalcklistAlarmOpt
        Dim byTmp(1) As Byte
        byTmp(0) = CType(iPort, Byte)
        If bUse Then byTmp(1) = 1
        CreateFrame(3, 10, 2, 2, byTmp)
        Return True
    End Function

    Public Sub SetBalcklistAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取登记免刷卡设置
    '<param name="iPort">感应头端口号</param>
    Public Function GetRegFree(ByVal iPort As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRegFree
        ' Reads with parameter 1 and gets 4 bytes back; SetRegFree writes the same 4-byte layout
        ' with parameter 2.
        CreateFrame(3, 17, 1, 1, New Byte() {CType(iPort, Byte)})
        Return True
    End Function

    Public Sub GetRegFree_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 17, 1, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As New Collection
        Dim byData() As Byte = oData.CmdData
        oCol.Add(byData.Clone, "ByteData")
        oCol.Add(byData(0), "Port")
        oCol.Add(byData(1), "Use")
        oCol.Add(byData(2), "RegUse")
        oCol.Add(byData(3), "RegTimeGroup")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    '********************************************************************
    '设置登记免刷卡设置
    '<param name="iPort">感应头端口号</param>
    '<param name="bUse">设置是否使用</param>
    '<param name="bRegUse">设置是否登记免刷卡</param>
    '<param name="iRegTimeGroup">登记成功后执行的事件组</param>
    Public Function SetRegFree(ByVal iPort As Integer, ByVal bUse As Boolean, ByVal bRegUse As Boolean, ByVal iRegTimeGroup As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRegFree
        ' 4-byte payload: port, use flag, registration flag, then the time group number. Each flag
        ' is 1 when set and otherwise stays 0.
        Dim byTmp(3) As Byte
        byTmp(0) = CType(iPort, Byte)
        If bUse Then byTmp(1) = 1
        If bRegUse Then byTmp(2) = 1
        byTmp(3) = iRegTimeGroup
        CreateFrame(3, 17, 2, 4, byTmp)
        Return True
    End Function

    Public Sub SetRegFree_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '清空事件组  OK
    Public Function ClearTimeGroup() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearTimeGroup
        CreateFrame(6, 1, 0)
        Return True
    End Function

    Public Sub ClearTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '读取事件组   OK
    '<param name="iGroupIndex">事件组序号，0读取所有的事件组，1-64读取制定的事件组</param>
    Public Function GetTimeGroup(ByVal iGroupIndex As Integer) As Boolean
        Dim bytDate() As Byte
        ReDim bytDate(0)
        ' Index 0 asks for every group and sets the expected progress to 64; a non-zero index asks
        ' for that group alone. mParValue keeps the index so the reply handlers know the mode, and
        ' mDatabuf is emptied so earlier data cannot mix in.
        bytDate(0) = CType(iGroupIndex, Byte)
        mParValue = iGroupIndex
        If iGroupIndex = 0 Then
            mProgressMaxCount = 64
        End If
        mDatabuf.Clear()
        mCommandCode = ConnectMain.eCommandCode.cmdGetTimeGroup
        CreateFrame(6, 2, 0, 1, bytDate)
        Return True
    End Function

    Public Sub GetTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' Two reply shapes. A 1-byte end marker with parameter 255 closes the transfer; 225-byte
        ' frames with parameter 0 each carry one group. Anything else is ignored.
        If CheckDataType(oData, 6, 2, 255, 1) Then
            ReadTimeGroupOver(oEvents, oData, oRtn)
        ElseIf CheckDataType(oData, 6, 2, 0, 225) Then
            ReadTimeGroupStep(oEvents, oData, oRtn)
        Else
            Exit Sub
        End If
    End Sub

    Private Sub ReadTimeGroupOver(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        Dim iGroupIndex As Integer
        iGroupIndex = mParValue
        If iGroupIndex = 0 Then
            Dim i As Integer
            Dim bytTmp() As Byte
            Dim bRtn As Boolean
            Dim bEx() As Boolean = New Boolean(255) {}
            ' Marks which group numbers have arrived. The array has 256 entries, so any value of a
            ' frame's first byte is a valid index.
            For i = 0 To mDatabuf.Count - 1
                bEx(mDatabuf(i)(0)) = True
            Next
            ' Queues a fresh single-group request for each group from 1 to 64 still missing. If
            ' any were queued they are sent and the command stays open, so the next end marker
            ' runs this check again.
            For i = 1 To 64
                If bEx(i) = False Then
                    ReDim bytTmp(0)
                    bytTmp(0) = CType(i, Byte)
                    CreateFrame(6, 2, 0, 1, bytTmp)
                    bRtn = True
                End If
            Next
            If bRtn = True Then
                oRtn.SendNew = True
                Me.CommandNex()
                Exit Sub
            End If
            Dim oTimeGroupList As New TimeGroupList(ConnectInfo.e_EquptType.BluetoothReader)
            Dim oTimeGroup As WeekTimeGroup
            For i = 0 To mDatabuf.Count - 1
                bytTmp = mDatabuf(i)
                ' Group number n lands in list position n - 1; the 224 bytes after the number are
                ' the group's content.
                oTimeGroup = oTimeGroupList.Item(bytTmp(0) - 1)
                bytTmp = copyOfRange(bytTmp, 1, 224)
                oTimeGroup.SetBytes(bytTmp)
            Next
            mDatabuf.Clear()
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTimeGroupList)
        Else
            ' Single-group mode: when the end marker arrives with nothing buffered, the same
            ' request is queued and sent again instead of finishing.
            If mDatabuf.Count = 0 Then
                Dim bytTmp() As Byte
                ReDim bytTmp(0)
                bytTmp(0) = CType(iGroupIndex, Byte)
                CreateFrame(6, 2, 0, 1, bytTmp)
                oRtn.SendNew = True
                Me.CommandNex()
                Exit Sub
            End If
            Dim oTimeGroup As New WeekTimeGroup(ConnectInfo.e_EquptType.BluetoothReader)
            Dim bytDate() As Byte = mDatabuf(0)
            oTimeGroup.Index = bytDate(0)
            bytDate = copyOfRange(bytDate, 1, 224)
            oTimeGroup.SetBytes(bytDate)
            mDatabuf.Clear()
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTimeGroup)
        End If
        oRtn.Over = True
        mOver = oRtn.Over
    End Sub

    Private Sub ReadTimeGroupStep(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        Dim bytDate() As Byte = oData.CmdData
        ' Frames numbered above 64 are dropped without touching progress or the buffer.
        If bytDate(0) > 64 Then Exit Sub
        Dim iGroupIndex As Byte
        iGroupIndex = CType(mParValue, Byte)
        If iGroupIndex = 0 Then
            ' In all-groups mode, progress follows the highest group number seen: frames for
            ' groups 1, 3, 2 leave it at 3. In single-group mode it is held at 1, and frames for
            ' other groups are discarded.
            If mProgressValue < bytDate(0) Then mProgressValue = bytDate(0)
        Else
            mProgressValue = 1
            If bytDate(0) <> iGroupIndex Then Exit Sub
        End If

        mSendTime = Now
        Dim bAdd As Boolean = True
        Dim i As Integer
        Dim bytTmp() As Byte
        ' A group already buffered is not added again, so a repeated frame after a retry does not
        ' duplicate it. ProgressAdd still runs for each accepted frame.
        For i = 0 To mDatabuf.Count - 1
            bytTmp = mDatabuf(i)
            If bytTmp(0) = bytDate(0) Then
                bAdd = False
                Exit For
            End If
        Next
        If bAdd = True Then mDatabuf.Add(oData.CmdData)
        ProgressAdd(oEvents)
    End Sub

    '********************************************************************
    '写入事件组  OK
    '<param name="iGroupIndex">事件组序号，1-64</param>
    '<param name="oWeekTimeGroup">事件组</param>
    Public Function WriteTimeGroup(ByVal iGroupIndex As Integer, ByVal oWeekTimeGroup As WeekTimeGroup) As Boolean
        ' Byte 0 holds the group number and bytes 1-224 the content from GetBytes, which must
        ' supply at least 224 bytes. The frame declares 225 bytes, the size of the frames
        ' GetTimeGroup reads.
        Dim bytDate() As Byte = New Byte(225) {}
        bytDate(0) = CType(iGroupIndex, Byte)
        Array.Copy(oWeekTimeGroup.GetBytes, 0, bytDate, 1, 224)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeGroup
        CreateFrame(6, 3, 0, 225, bytDate)
        Return True
    End Function

    Public Sub WriteTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '获取设备卡信息   OK
    Public Function ReadCardInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadCardInfo
        CreateFrame(7, 1, 0)
        Return True
    End Function

    Public Sub ReadCardInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 7, 1, 0, 16)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As Collection = AnalyzeCardInfo(oData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    Private Function AnalyzeCardInfo(ByVal oData As IMPacketData) As Collection
        Dim oCol As New Collection
        Dim bytValue() As Byte = oData.CmdData

        ' The 16-byte card info is four 4-byte counts at offsets 0, 4, 8 and 12: sorted maximum,
        ' sorted current, maximum and current.
        oCol.Add(ByteToInt32(bytValue, 0, 4), "SortMaxCount")
        oCol.Add(ByteToInt32(bytValue, 4, 4), "SortNowCount")
        oCol.Add(ByteToInt32(bytValue, 8, 4), "MaxCount")
        oCol.Add(ByteToInt32(bytValue, 12, 4), "NowCount")
        oCol.Add(bytValue.Clone, "ByteData")
        Return oCol
    End Function

    '********************************************************************
    '清空所有卡
    '<param name="iMode">清空模式，1单算法卡，2多算法卡，3全部</param>
    Public Function ClearCard(ByVal iMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearCard
        mParValue = iMode
        CreateFrame(7, 2, 0, 1, New Byte() {iMode})
        Return True
    End Function

    Public Sub ClearCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' Finishes on any reply of type 33 and index 1, whatever its parameter, and reports back
        ' the clearing mode ClearCard stored.
        oRtn.Over = (oData.CmdType = 33 And oData.CmdIndex = 1)
        mOver = oRtn.Over
        If oRtn.Over = True Then oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mParValue)
    End Sub

    '********************************************************************
    '读取设备卡列表
    Public Function GetCardList(ByVal iMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardList
        If iMode < 0 Or iMode > 3 Then Return False
        mParValue = iMode
        ' The first request is the same card-info query ReadCardInfo uses. mProgressMaxCount
        ' starts at 2 and is enlarged once the card total is known.
        mProgressMaxCount = 2
        CreateFrame(7, 1, 0)
        Return True
    End Function

    Public Sub GetCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        Dim bytDate() As Byte
        Dim oCol As Collection
        Dim iCount As UInt32
        ' mProgressValue separates the two phases. At 1 the reply should be the card info; once
        ' ProgressAdd has moved it on, replies are card data or the end marker.
        If mProgressValue = 1 Then
            If CheckDataType(oData, 7, 1, 0, 16) Then
                oCol = AnalyzeCardInfo(oData)
                Dim iNo As UInt32
                Dim iNu As UInt32
                iNo = oCol("SortNowCount")
                iNu = oCol("NowCount")
                ' Sorted and unsorted current counts are added. If both are 0 the command ends at
                ' once with an empty CardList and uploadCount 0, and no data request is sent.
                iCount = iNo + iNu
                If iCount = 0 Then
                    oRtn.Over = True
                    mOver = oRtn.Over
                    oCol = Nothing
                    oCol = New Collection
                    oCol.Add(0, "uploadCount")
                    oCol.Add(mParValue, "Mode")
                    oCol.Add(New List(Of Card), "CardList")
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
                Else
                    ' Progress now spans the cards plus 2, so 30 cards give 32. The data request
                    ' carries the mode byte held in mParValue.
                    mProgressMaxCount = iCount + 2
                    CreateFrame(7, 3, 0, 1, New Byte() {mParValue})
                    CommandNex()
                    oRtn.SendNew = True
                    ProgressAdd(oEvents)
                End If
            End If
        Else
            ' End marker with parameter 255 and 4 bytes. Its value is returned as uploadCount,
            ' while the cards themselves come from the frames buffered earlier.
            If CheckDataType(oData, 7, 3, 255, 4) Then
                iCount = ByteToInt32(oData.CmdData)
                oCol = New Collection
                oCol.Add(iCount, "uploadCount")
                Dim oCardList As New List(Of Card)
                Dim singlelen As Integer = 13
                Dim iOffSet As Integer = 0
                For i = 0 To mDatabuf.Count - 1
                    bytDate = mDatabuf(i)
                    If bytDate.Length < 4 Then Continue For
                    iCount = ByteToInt32(bytDate, 0, 4)
                    iOffSet = 4
                    ' Each buffered frame holds a 4-byte count, then 13-byte cards. The count is
                    ' clipped to what the frame can hold: count 12 in a 134-byte frame gives (134
                    ' - 4) \ 13 = 10 cards.
                    If iCount > (bytDate.Length - iOffSet) \ singlelen Then iCount = CType((bytDate.Length - iOffSet) \ singlelen, UInt32)
                    If iCount = 0 Then Continue For
                    Dim ocarray(iCount - 1) As BluetoothReaderCard
                    Dim readCount As Integer = 0
                    For index = 0 To iCount - 1
                        If bytDate.Length >= iOffSet + singlelen Then
                            ocarray(index) = New BluetoothReaderCard
                            ocarray(index).SetBytes(copyOfRange(bytDate, iOffSet, singlelen))
                            readCount += 1
                            iOffSet = iOffSet + singlelen
                        Else
                            Exit For
                        End If
                    Next
                    ' Shrinks the array when the loop stopped early, so AddRange receives only
                    ' parsed cards.
                    If ocarray.Length > readCount Then
                        ReDim Preserve ocarray(readCount - 1)
                    End If
                    oCardList.AddRange(ocarray)
                Next
                oCol.Add(oCardList, "CardList")
                oCol.Add(mParValue, "Mode")

                oRtn.Over = True
                mOver = oRtn.Over
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
            ElseIf oData.CmdType = 55 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                ' A data frame of type 55, index 3, parameter 0 is buffered whole, and progress
                ' advances by the card count in its first 4 bytes.
                bytDate = oData.CmdData()
                iCount = ByteToInt32(bytDate, 0, 4)
                mDatabuf.Add(oData.CmdData)
                ProgressAdd(oEvents, iCount)
                mSendTime = Now
            End If
        End If
    End Sub

    '********************************************************************
    '读取设备卡信息
    Public Function GetCard(ByVal iCard As UInt32) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCard
        ' The card number goes out as 4 bytes from Int32ToByte and is also kept in mParValue.
        CreateFrame(7, 3, 1, 4, Int32ToByte(iCard))
        mParValue = iCard
        Return True
    End Function

    Public Sub GetCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 7, 3, 1, 13)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bytDate() As Byte = oData.CmdData
        Dim bExist As Boolean = False
        ' If the first four bytes of the 13-byte reply are all 0xFF, the card is treated as absent
        ' and Nothing is reported instead of a BluetoothReaderCard.
        For i = 0 To 3
            If bytDate(i) <> &HFF Then
                bExist = True
                Exit For
            End If
        Next
        If bExist = True Then
            Dim oCard As New BluetoothReaderCard
            oCard.SetBytes(bytDate)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCard)
        Else
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
        End If
    End Sub

    '********************************************************************
    '写入设备卡列表
    Public Function WriteCardList(ByVal oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteCardList
        mParValue = oCardList
        Dim iSingleFrameCardNum As Integer = 10
        Dim singleCardLen As Integer = 13
        Dim iIndex As Integer = 0
        Dim iOffset As Integer = 0
        Dim bytValue() As Byte
        ' ReDim with upper bound 130 yields 131 bytes: a count byte plus room for 10 cards of 13
        ' bytes.
        ReDim bytValue(singleCardLen * iSingleFrameCardNum)
        Array.Clear(bytValue, 0, bytValue.Length)

        iOffset = 1
        Dim oCard As BluetoothReaderCard
        ' Cards are packed 10 per frame. A full frame is queued as soon as it fills, and the last
        ' partial frame is cut to 1 + n × 13 bytes. 25 cards queue frames of 131, 131 and 66
        ' bytes; with 20 the second full frame is the last; an empty list queues nothing.
        For i = 0 To oCardList.Count - 1
            oCard = oCardList(i)
            ' Each element is used as a BluetoothReaderCard, so the list must hold that subtype,
            ' and GetBytes must supply at least 13 bytes.
            Array.Copy(oCard.GetBytes(), 0, bytValue, iOffset, singleCardLen)
            iOffset = iOffset + singleCardLen
            iIndex = iIndex + 1
            If iIndex = iSingleFrameCardNum Then
                bytValue(0) = CType(iIndex, Byte)
                CreateFrame(7, 4, 0, bytValue.Length, bytValue)
                Array.Clear(bytValue, 0, bytValue.Length)
                iIndex = 0
                iOffset = 1
            ElseIf i + 1 = oCardList.Count Then
                bytValue(0) = CType(iIndex, Byte)
                iOffset = 1 + iIndex * singleCardLen
                CreateFrame(7, 4, 0, iOffset, copyOfRange(bytValue, 0, iOffset))
            End If
        Next

        ' Progress counts cards, not frames: the maximum is the card total, and each acknowledged
        ' frame adds its own card count.
        mProgressValue = 0
        mProgressMaxCount = oCardList.Count
        mDatabuf.Clear()
        Return True
    End Function

    Public Sub WriteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        Dim bWriteOK As Boolean
        Dim bytValue() As Byte
        Dim iValue As Long = 0
        ' Two replies count as a successful frame: a plain acknowledgement of type 33, index 1,
        ' parameter 0, or a type 55, index 4, parameter 255 reply whose payload is kept for the
        ' result.
        If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then bWriteOK = True
        If oData.CmdType = 55 And oData.CmdIndex = 4 And oData.CmdPar = 255 Then
            mDatabuf.Add(oData.CmdData)
            bWriteOK = True
        End If
        ' When the frame just answered is a card-data frame, progress grows by its count byte: 10
        ' for a full frame and 5 for the last of 25 cards.
        If mActivityPacket.Data.CmdIndex = 4 Then
            iValue = mActivityPacket.Data.CmdData(0)
            ProgressAdd(oEvents, iValue)
        End If

        If bWriteOK = True Then
            ' The command ends only when progress equals the card total exactly; until then the
            ' next queued frame is sent.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                Dim oCardList As New List(Of Card)
                Dim oCArray() As Card
                Dim singlelen As Integer = 1
                Dim datalen As Integer = 4
                For i = 0 To mDatabuf.Count - 1
                    bytValue = mDatabuf(i)
                    Dim iCardCount As Integer = 0
                    ' Each kept reply is a count byte followed by 4-byte values, clipped to the
                    ' bytes present: count 3 in a 9-byte payload gives Min(3, 8 \ 4) = 2. An empty
                    ' payload gives 0 and an empty array.
                    If bytValue.Length > 0 Then iCardCount = Math.Min(CInt(bytValue(0)), (bytValue.Length - 1) \ datalen)
                    ReDim oCArray(iCardCount - 1)
                    singlelen = 1
                    For index = 0 To iCardCount - 1
                        oCArray(index) = New Card
                        oCArray(index).ma = ByteToInt32(bytValue, singlelen, datalen)
                        singlelen = singlelen + datalen
                    Next
                    oCardList.AddRange(oCArray)
                Next
                mDatabuf.Clear()
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCardList)
            Else
                oRtn.SendNew = True
                Me.CommandNex()
            End If
        End If
    End Sub

    '********************************************************************
    '写入设备排序卡列表
    Public Function WriteSortCardList(ByVal oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSortCardList
        mParValue = oCardList
        ' The list is sorted in place before packing, so the caller's list order changes, and Card
        ' must support comparison for the sort.
        oCardList.Sort()
        ' Sequence: a start frame with parameter 1, data frames with parameter 2, then an end
        ' frame with parameter 3. All are queued here before anything is sent.
        CreateFrame(7, 6, 1)

        Dim iSingleFrameCardNum As Integer = 10
        Dim singleCardLen As Integer = 13
        Dim iIndex As Integer = 0
        Dim iOffset As Integer = 0
        Dim bytValue() As Byte
        Dim bytTmp() As Byte
        Dim iSeek As Int64 = 1
        ' Each data frame has an 8-byte header: bytes 0-3 number its first card and bytes 4-7 give
        ' how many cards it holds. Up to 10 cards of 13 bytes follow, 138 bytes in all.
        ReDim bytValue(8 + singleCardLen * iSingleFrameCardNum - 1)
        Array.Clear(bytValue, 0, bytValue.Length)
        iOffset = 8
        ' Presets the first frame's start number to 1 in the slot that Int32ToByte(iSeek) fills
        ' for later frames.
        bytValue(3) = 1
        Dim oCard As BluetoothReaderCard
        For i = 0 To oCardList.Count - 1
            oCard = oCardList(i)
            Array.Copy(oCard.GetBytes(), 0, bytValue, iOffset, singleCardLen)
            iOffset = iOffset + singleCardLen
            ' iSeek stays one past the cards packed so far, so after a full frame it is the next
            ' frame's start number. With 25 cards the frames start at 1, 11 and 21 and hold 10, 10
            ' and 5 cards.
            iSeek += 1
            iIndex = iIndex + 1
            If iIndex = iSingleFrameCardNum Then
                bytTmp = Int32ToByte(CType(iIndex, UInt32))
                Array.Copy(bytTmp, 0, bytValue, 4, 4)
                CreateFrame(7, 6, 2, bytValue.Length, bytValue)
                Array.Clear(bytValue, 0, bytValue.Length)

                bytTmp = Int32ToByte(CType(iSeek, UInt32))
                Array.Copy(bytTmp, bytValue, 4)
                iIndex = 0
                iOffset = 8
            ElseIf i + 1 = oCardList.Count Then
                bytTmp = Int32ToByte(CType(iIndex, UInt32))
                Array.Copy(bytTmp, 0, bytValue, 4, 4)
                iOffset = 8 + iIndex * singleCardLen
                ' The last partial frame is trimmed to 8 + n × 13 bytes, for example 73 bytes for
                ' 5 cards.
                CreateFrame(7, 6, 2, iOffset, copyOfRange(bytValue, 0, iOffset))
            End If
        Next

        CreateFrame(7, 6, 3)

        ' Progress spans the cards plus the start and end frames.
        mProgressMaxCount = oCardList.Count + 2
        mDatabuf.Clear()
        Return True
    End Function

    Public Sub WriteSortCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        Dim bWriteOK As Boolean
        If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then bWriteOK = True

        If bWriteOK = True Then
            ' Acknowledgement of the end frame finishes the command and raises the achieve event.
            ' mParValue is cleared just before, so the event carries no data.
            If mActivityPacket.Data.CmdPar = 3 Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mParValue)
            End If
            ' For a data frame, progress grows by the value in bytes 4-7 of the frame that was
            ' answered. Start and end frames use the parameterless ProgressAdd.
            If mActivityPacket.Data.CmdPar = 2 Then
                Dim iSeek As Integer = ByteToInt32(mActivityPacket.Data.CmdData, 4, 4)
                ProgressAdd(oEvents, iSeek)
            Else
                ProgressAdd(oEvents)
            End If

            oRtn.SendNew = True
            Me.CommandNex()
            ' Progress beyond the maximum is the second completion test, checked after the next
            ' frame has been requested.
            If mProgressValue > mProgressMaxCount Then '写卡完成
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
            End If
        End If
    End Sub

    '********************************************************************
    '删除设备卡列表
    Public Function DeleteCardList(ByVal oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteCardList
        mParValue = oCardList
        Dim iSingleFrameCardNum As Integer = 10
        ' Deletion packs 4 bytes per card from Int32ToByte, up to 10 per frame after a count byte.
        ' A full frame is 41 bytes and the last 1 + n × 4, so 25 cards give 41, 41 and 21 bytes.
        Dim singleCardLen As Integer = 4
        Dim iIndex As Integer = 0
        Dim iOffset As Integer = 0

        Dim bytValue() As Byte
        ReDim bytValue(singleCardLen * iSingleFrameCardNum)
        Array.Clear(bytValue, 0, bytValue.Length)

        iOffset = 1
        Dim oCard As Card
        For i = 0 To oCardList.Count - 1
            oCard = oCardList(i)
            Array.Copy(Int32ToByte(oCard.ma), 0, bytValue, iOffset, singleCardLen)
            iOffset = iOffset + singleCardLen
            iIndex = iIndex + 1
            If iIndex = iSingleFrameCardNum Then
                bytValue(0) = CType(iIndex, Byte)
                CreateFrame(7, 5, 0, bytValue.Length, bytValue)
                Array.Clear(bytValue, 0, bytValue.Length)
                iIndex = 0
                iOffset = 1
            ElseIf i + 1 = oCardList.Count Then
                bytValue(0) = CType(iIndex, Byte)
                iOffset = 1 + iIndex * singleCardLen
                CreateFrame(7, 5, 0, iOffset, copyOfRange(bytValue, 0, iOffset))
            End If
        Next

        ' Progress is measured against the queue length, so it counts frames rather than cards.
        mProgressMaxCount = mPacketDataList.Count
        mDatabuf.Clear()
        Return True
    End Function

    Public Sub DeleteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            ' When progress has reached the frame count, the command ends with Nothing as its
            ' result. Otherwise the next frame is sent and progress advances.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
            Else
                oRtn.SendNew = True
                Me.CommandNex()
                ProgressAdd(oEvents)
            End If
        End If
    End Sub

    '********************************************************************
    '监控信息解码
    '<param name="iRecordCode">记录数字编码</param>
    '<param name="bData">记录数据</param>
    Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
        ' Record codes 1 to 5 map to a record type. Other codes give -1, and the method returns
        ' False without touching oRecord.
        Dim t As Record.eRecordType = GetRecordTypeOnNum(iRecordCode)
        If t = -1 Then Return False

        Dim tRtn As Type = GetType(Record)
        Dim iLen As Integer
        ' GetRecordLen picks the concrete record class through its ByRef argument; its length is
        ' used here only to reject unknown types.
        iLen = GetRecordLen(t, tRtn)
        If iLen = 0 Then Return False

        ' The record is created by reflection from the chosen type and fills itself from bData
        ' through SetBytes.
        oRecord = Activator.CreateInstance(tRtn)
        oRecord.SetBytes(t, bData)

        Return True
    End Function

    '********************************************************************
    '获取记录信息
    Public Function GetRecordInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRecordInfo
        CreateFrame(8, 1, 0)
        Return True
    End Function

    Public Sub GetRecordInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' The 65-byte record info covers five record types at 13 bytes each.
        oRtn.Over = CheckDataType(oData, 8, 1, 0, 65)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCol As Collection = AnalyzeRecordInfo(oData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
    End Sub

    Private Function AnalyzeRecordInfo(ByVal oData As IMPacketData) As Collection
        Dim oCol As New Collection
        Dim bytValue() As Byte = oData.CmdData

        Dim iSingleLen As Integer = 13
        Dim bytTmp(iSingleLen) As Byte
        Dim iIndex As Integer = 0
        Dim sMode As String = String.Empty
        Dim i As Integer = 0
        Dim lMaxCount, lRecordAddr, lUploadAddr As UInt32
        Dim iCircle As Integer
        Dim lNewRecord As Integer
        Do
            ' Each 13-byte block holds a 4-byte capacity, 4-byte write address, 4-byte upload
            ' address and 1 circle byte. Key prefixes come from ConnectMain.GetRecordModeKey for
            ' codes 1 to 5 in order.
            Array.Copy(bytValue, iIndex, bytTmp, 0, iSingleLen)
            iIndex += iSingleLen

            sMode = ConnectMain.GetRecordModeKey(GetRecordTypeOnNum(i + 1))

            lMaxCount = ByteToInt32(bytTmp, 0, 4)
            '记录源
            lRecordAddr = ByteToInt32(bytTmp, 4, 4)
            '上传地址
            lUploadAddr = ByteToInt32(bytTmp, 8, 4)
            '是否循环
            iCircle = bytTmp(12)

            ' Addresses above the capacity are reset to 0, and a circle byte of 0xFF counts as 1.
            If lRecordAddr > lMaxCount Then lRecordAddr = 0
            If lUploadAddr > lMaxCount Then lUploadAddr = 0
            If iCircle = &HFF Then iCircle = 1

            ' With circle set, the new-record count is the whole capacity. Otherwise it is the
            ' distance from upload to write address, wrapping past the end. Capacity 100, write
            ' 20, upload 90 gives 20 + (100 - 90) = 30; write 50, upload 30 gives 20; equal
            ' addresses give 0.
            If iCircle <> 0 Then
                lNewRecord = lMaxCount
            Else
                If lRecordAddr = lUploadAddr Then
                    lNewRecord = 0
                ElseIf lRecordAddr > lUploadAddr Then
                    lNewRecord = lRecordAddr - lUploadAddr
                ElseIf lRecordAddr < lUploadAddr Then
                    lNewRecord = lRecordAddr + (lMaxCount - lUploadAddr)
                End If
            End If
            oCol.Add(lMaxCount, sMode & "MaxCount")
            oCol.Add(lRecordAddr, sMode & "RecordAddr")
            oCol.Add(lUploadAddr, sMode & "UploadAddr")
            oCol.Add(iCircle, sMode & "Circle")
            oCol.Add(lNewRecord, sMode & "NewRecord")

            i += 1
            ' Stops after the fifth block, i from 0 to 4, which matches the 65-byte length.
            If i > 4 Then Exit Do
        Loop

        Return oCol
    End Function

    '获取通过输入类型的记录编号
    Private Function GetRecordTypeOnNum(ByVal i As Short) As Record.eRecordType
        Dim tmp(5) As Record.eRecordType
        If i >= 1 And i <= 5 Then
            tmp(1) = Record.eRecordType.eCardRecord
            tmp(2) = Record.eRecordType.eButtonRecord
            tmp(3) = Record.eRecordType.eSoftwareRecord
            tmp(4) = Record.eRecordType.eAlarmRecord
            tmp(5) = Record.eRecordType.eSystemRecord
            Return tmp(i)
        End If
        Return -1
    End Function

    'Me.GetRecordNumOnType
    Private Function GetRecordNumOnType(ByVal iType As Record.eRecordType) As Byte
        ' Reverse lookup to the one-byte code sent on the wire, indexed by the enum's numeric
        ' value; the table covers values 0 to 10.
        Dim tmp(10) As Byte
        tmp(0) = 1
        tmp(1) = 2
        tmp(3) = 3
        tmp(4) = 4
        tmp(5) = 5
        Return tmp(iType)
    End Function

    '********************************************************************
    '清空所有记录
    Public Function ClearAllRecord() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearAllRecord
        CreateFrame(8, 2, 0)
        Return True
    End Function

    Public Sub ClearAllRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '清空记录
    '<param name="iRecordMode">记录编码，1刷卡记录，2按钮记录，3软件命令记录，4报警记录，5系统状态记录，10全部记录</param>
    Public Function ClearRecordOnly(ByVal iRecordMode As Record.eRecordType) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearRecordOnly
        mParValue = iRecordMode
        CreateFrame(8, 2, 1, 1, New Byte() {GetRecordNumOnType(iRecordMode)})
        Return True
    End Function

    Public Sub ClearRecordOnly_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' IsOKData receives the stored record type as an extra argument; ClearRecordOnly,
        ' UpdateReocrdFlag and UpdateReocrdEndFlag all pass it this way.
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '更新读取记录标记
    '<param name="iRecordMode">记录编码，1刷卡记录，2按钮记录，3软件命令记录，4报警记录，5系统状态记录，10全部记录</param>
    '<param name="lUpdateAddr">更新地址为下一个未上传记录的记录空间中的地址</param>
    '<param name="bCircle">标记是否已过过循环</param>
    Public Function UpdateReocrdFlag(ByVal iRecordMode As Record.eRecordType, ByVal lUpdateAddr As UInt32, ByVal bCircle As Boolean) As Boolean
        Dim bArg(5) As Byte
        ' 6-byte payload: record code, 4-byte address, then 1 if bCircle is set and otherwise 0.
        bArg(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int32ToByte(lUpdateAddr), 0, bArg, 1, 4)
        If bCircle Then
            bArg(5) = 1
        End If
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdFlag
        mParValue = iRecordMode
        CreateFrame(8, 3, 0, 6, bArg)
        Return True
    End Function

    Public Sub UpdateReocrdFlag_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '更新记录空间结尾标记
    '<param name="iRecordMode">记录编码，1刷卡记录，2按钮记录，3软件命令记录，4报警记录，5系统状态记录，10全部记录</param>
    '<param name="lRecordAddr">下一个记录空间中的记录结尾计划索引，计划索引下一个记录不显示不可上传，上传切换为非循环模式的话，最多仅到这个地址停止</param>
    Public Function UpdateReocrdEndFlag(ByVal iRecordMode As Record.eRecordType, ByVal lRecordAddr As Long) As Boolean
        Dim bArg(4) As Byte
        bArg(0) = GetRecordNumOnType(iRecordMode)
        ' 5-byte payload: record code, then the address narrowed to UInt32.
        Array.Copy(Int32ToByte(CType(lRecordAddr, UInt32)), 0, bArg, 1, 4)
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdEndFlag
        mParValue = iRecordMode
        CreateFrame(8, 3, 1, 5, bArg)
        Return True
    End Function

    Public Sub UpdateReocrdEndFlag_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    '********************************************************************
    '读取记录
    '<param name="iRecordMode">记录编码，1刷卡记录，2按钮记录，3软件命令记录，4报警记录，5系统状态记录</param>
    '<param name="lBeginAddr">起始记录编号</param>
    Public Function ReadRecordOnFlay(ByVal iRecordMode As Record.eRecordType, ByVal lBeginAddr As UInt32, ByVal lCount As UInt16) As Boolean
        Dim bArg(6) As Byte
        bArg(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int32ToByte(lBeginAddr), 0, bArg, 1, 4)
        Array.Copy(Int16ToByte(lCount), 0, bArg, 5, 2)
        ' The progress maximum is the requested record count; each data frame adds the count in
        ' its first two bytes.
        mProgressMaxCount = lCount
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordOnFlay
        mParValue = iRecordMode
        CreateFrame(8, 4, 0, 7, bArg)
        Return True
    End Function

    Public Sub ReadRecordOnFlay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        ' Data frames of type 56, index 4, parameter 0 are buffered. The 2-byte end frame with
        ' parameter 255 turns the buffer into records through GetRecordList, using the type in
        ' mParValue, and ends the command.
        If oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
            Dim bytValue() As Byte = oData.CmdData

            mSendTime = Now
            mDatabuf.Add(bytValue)
            Dim iCount As Long
            iCount = ByteToInt32(bytValue, 0, 2)
            ProgressAdd(oEvents, iCount)

        ElseIf oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = &HFF And oData.DataLen = 2 Then
            Dim iCount As Long
            iCount = ByteToInt16(oData.CmdData)
            Dim oCol As New Collection
            Dim oRecordList As List(Of Record) = GetRecordList()
            oCol.Add(mParValue, "RecordType")
            oCol.Add(oRecordList, "Record")

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
            oRtn.Over = True
            mOver = True
        End If
    End Sub

    '********************************************************************
    '获取记录的解码长度
    '<param name="iRecordMode">记录编号</param>
    Private Function GetRecordLen(ByVal iRecordMode As Record.eRecordType, ByRef oType As Type) As Int16
        ' Card records are 12 bytes and the other four known types 8. An unknown type returns 0
        ' and leaves oType unchanged.
        Dim iLen As Integer = 8
        Select Case iRecordMode
            Case Record.eRecordType.eCardRecord
                oType = GetType(BluetoothReader_CardRecord)
                iLen = 12
            Case Record.eRecordType.eButtonRecord
                oType = GetType(BluetoothReader_ButtonRecord)
            Case Record.eRecordType.eSoftwareRecord
                oType = GetType(BluetoothReader_SoftwareRecord)
            Case Record.eRecordType.eAlarmRecord
                oType = GetType(BluetoothReader_AlarmRecord)
            Case Record.eRecordType.eSystemRecord
                oType = GetType(BluetoothReader_SystemRecord)
            Case Else
                Return 0 '返回空值
        End Select
        Return iLen
    End Function

    '********************************************************************
    '获取记录表
    Private Function GetRecordList() As List(Of Record)
        Dim oRecordList As New List(Of Record)
        Dim iLen As Integer
        Dim bytRecord() As Byte
        Dim bytData() As Byte
        Dim iIndex As Integer
        Dim iCount As UInt32
        Dim lEventNum As Long = 0

        Dim oRecordArray() As Record
        Dim oRecordType As Type = GetType(Record)
        ' mParValue must hold the record type here. An unknown type makes the method return
        ' Nothing without clearing mDatabuf.
        iLen = GetRecordLen(mParValue, oRecordType)
        If iLen = 0 Then Return Nothing

        For i = 0 To mDatabuf.Count - 1
            bytRecord = mDatabuf(i)
            If bytRecord.Length < 6 Then Continue For
            ' Each buffered frame holds a 2-byte count, the 4-byte number of its first record,
            ' then records of iLen bytes numbered on from that start. Count 30 in a 186-byte card
            ' frame is clipped to (186 - 6) \ 12 = 15 records.
            iCount = ByteToInt32(bytRecord, 0, 2)
            lEventNum = ByteToInt32(bytRecord, 2, 4)
            iIndex = 6
            If iCount > (bytRecord.Length - iIndex) \ iLen Then iCount = CType((bytRecord.Length - iIndex) \ iLen, UInt32)
            If iCount = 0 Then Continue For
            ReDim bytData(iLen - 1)
            ReDim oRecordArray(iCount - 1)
            For j = 0 To iCount - 1
                Array.Copy(bytRecord, iIndex, bytData, 0, iLen)
                oRecordArray(j) = Activator.CreateInstance(oRecordType)
                oRecordArray(j).EventNum = lEventNum
                oRecordArray(j).SetBytes(mParValue, bytData)
                iIndex = iIndex + iLen
                lEventNum += 1
                ' Stops once the next record would run past the end of the frame.
                If (iIndex + iLen) > bytRecord.Length Then Exit For
            Next
            oRecordList.AddRange(oRecordArray)
        Next
        ' The buffer is emptied after use, so a later read starts without old frames.
        mDatabuf.Clear()
        Return oRecordList
    End Function

    '********************************************************************
    '读取记录
    '<param name="iRecordMode">记录编码，1刷卡记录，2按钮记录，3软件命令记录，4报警记录，5系统状态记录，10全部记录</param>
    '<param name="lCount">获取的记录条数</param>
    Public Function ReadRecord(ByVal iRecordMode As Record.eRecordType, ByVal lCount As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
        ' Only the parameters are stored here and the first frame is the record-info query. The
        ' data requests are planned in ReadRecordStep1 once the addresses are known.
        mReadRecordMode = iRecordMode
        mReadRecordMaxCount = lCount
        mReadRecordStep = 1
        mProgressMaxCount = 1 + lCount
        mDatabuf.Clear()
        CreateFrame(8, 1, 0)
        Return True
    End Function

    Public Sub ReadRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        Select Case mReadRecordStep
            Case 1
                If CheckDataType(oData, 8, 1, 0, 65) Then ReadRecordStep1(oEvents, oData, oRtn)
            Case 2
                If oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
                    Dim bytValue() As Byte = oData.CmdData
                    Dim iNum As Integer
                    Dim iAddr As UInt32
                    iNum = ByteToInt16(bytValue, 0)
                    iAddr = ByteToInt32(bytValue, 2, 4)
                    ' A data frame is kept only when CheckRecordBeginNum accepts its start
                    ' address. SetRecordNum then notes the record count for that address, and
                    ' progress grows by it.
                    If CheckRecordBeginNum(iAddr) = True Then
                        mDatabuf.Add(oData.CmdData)
                        SetRecordNum(iAddr, iNum)
                        ProgressAdd(oEvents, iNum)
                    End If
                    mSendTime = Now

                ElseIf CheckDataType(oData, 8, 4, 255, 2) Then
                    ' On an end marker, if IsEndPacket holds and CheckRecordNum for batch size 30
                    ' returns False, the flow moves to step 3. Otherwise the next queued frame is
                    ' sent.
                    If IsEndPacket() Then
                        If CheckRecordNum(mReadRecordModeByte, 30) = False Then
                            ReadRecordStep3(oRtn)
                            Exit Select
                        End If
                    End If
                    CommandNex()
                    oRtn.SendNew = True
                Else
                    Exit Sub
                End If

            Case 3
                ' Step 3 ends on the acknowledgement of the flag update. The record type is copied
                ' into mParValue for GetRecordList, the records are reported and the begin-number
                ' table is dropped.
                If oData.CmdType = 33 And oData.CmdIndex = 1 Then
                    Dim oCol As New Collection
                    mParValue = mReadRecordMode
                    Dim oRecordList As List(Of Record) = GetRecordList()
                    oCol.Add(mParValue, "RecordType")
                    oCol.Add(oRecordList, "Record")
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCol)
                    oRtn.Over = True
                    mOver = True
                    mRecordBeginNumList = Nothing
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Turns the record-info reply into a plan of read requests and queues all of them before the
    ''' first is sent.
    ''' </summary>
    Private Sub ReadRecordStep1(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        Dim oCol As Collection = AnalyzeRecordInfo(oData)
        Dim sMode As String
        sMode = ConnectMain.GetRecordModeKey(mReadRecordMode)

        Dim lRecordAddr, lUploadAddr, lNewRecord, lMaxCount As UInt32
        Dim bCircle As Integer
        lRecordAddr = oCol(sMode & "RecordAddr")
        lNewRecord = oCol(sMode & "NewRecord")
        lUploadAddr = oCol(sMode & "UploadAddr")
        bCircle = oCol(sMode & "Circle")
        lMaxCount = oCol(sMode & "MaxCount")

        If lNewRecord = 0 Then '没有记录则直接返回
            oRtn.Over = True
            mOver = True
            Dim oRtnCol As New Collection
            Dim oRtnList As New List(Of Record)
            oRtnCol.Add(mReadRecordMode, "RecordType")
            oRtnCol.Add(oRtnList, "Record")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnCol)
            Exit Sub
        End If

        ' The request is clamped. A count of 0, or one above the new records, becomes the
        ' new-record count, and the result may not exceed capacity. 25 requested with 30 new stays
        ' 25; 0 requested with 30 new becomes 30.
        If lNewRecord < mReadRecordMaxCount Or mReadRecordMaxCount = 0 Then mReadRecordMaxCount = lNewRecord
        If mReadRecordMaxCount > lMaxCount Then mReadRecordMaxCount = lMaxCount

        Dim iSetp As Integer = 30
        ' With circle set, reading starts after the write address, otherwise after the upload
        ' address. The increment makes the first request start one past that address.
        If bCircle > 0 Then
            lUploadAddr = lRecordAddr
        End If
        lUploadAddr += 1
        Dim iMaxCount As Integer
        iMaxCount = mReadRecordMaxCount
        mRecordBeginNumList = New Dictionary(Of UInt32, Byte)(mReadRecordMaxCount)

        mReadRecordModeByte = GetRecordNumOnType(mReadRecordMode)

        Dim iRemainder, iCallTimer As Integer
        Dim iCurrCount As UInt16
        Dim bytData() As Byte
        Dim bytTmp() As Byte

        Do
            ' Plans requests of up to 30 records up to the end of the record space, then wraps to
            ' address 1. With capacity 100, upload 90 and 25 wanted, the first pass asks for 10
            ' from 91. It then wraps and asks for 15 from 1, leaving mRecordEndUploadAddr at 15.
            iRemainder = lMaxCount - (lUploadAddr - 1)
            If iRemainder > mReadRecordMaxCount Then iRemainder = mReadRecordMaxCount
            iCallTimer = iRemainder \ iSetp
            If iRemainder Mod iSetp > 0 Then iCallTimer += 1
            iCurrCount = 0
            ' AddRecordNum registers each pass's start address and planned count before its frames
            ' are queued.
            AddRecordNum(lUploadAddr, iRemainder)

            For i = 1 To iCallTimer
                '收集设置日志包添加至发送数据包队列
                iCurrCount = iSetp
                If iCurrCount > iRemainder Then iCurrCount = iRemainder
                ReDim bytData(6)
                bytData(0) = mReadRecordModeByte
                bytTmp = Int32ToByte(lUploadAddr)
                Array.Copy(bytTmp, 0, bytData, 1, 4)
                bytTmp = Int16ToByte(iCurrCount)
                Array.Copy(bytTmp, 0, bytData, 5, 2)
                CreateFrame(8, 4, 0, 7, bytData)
                lUploadAddr = lUploadAddr + iCurrCount
                mReadRecordMaxCount = mReadRecordMaxCount - iCurrCount
                iRemainder = iRemainder - iCurrCount
                If mReadRecordMaxCount <= 0 Then Exit Do
                If iRemainder <= 0 Then Exit For
            Next
            If mReadRecordMaxCount > 0 Then
                ' When the addresses reach the capacity and records are still wanted, the next
                ' pass starts again at address 1.
                If lUploadAddr >= lMaxCount Then lUploadAddr = 1
            Else
                Exit Do
            End If
        Loop
        ' The last address covered is kept for step 3's flag update, and the request count is
        ' restored after the planning loop used it up.
        mRecordEndUploadAddr = lUploadAddr - 1
        mReadRecordMaxCount = iMaxCount
        mReadRecordStep = 2
        mProgressMaxCount = 1 + mReadRecordMaxCount
        ' Progress restarts at 2 against a maximum of records plus 1. mDatabuf becomes a new list
        ' with an initial capacity of half the record count.
        mProgressValue = 2
        mDatabuf = New List(Of Byte())(mReadRecordMaxCount \ 2)

        oRtn.SendNew = True
        Me.CommandNex()
    End Sub

    ''' <summary>
    ''' Builds the same 7-byte read request as ReadRecordStep1: record code, 4-byte start and 2-byte
    ''' count, for the start and count passed in.
    ''' </summary>
    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
        Dim bytData(6) As Byte
        bytData(0) = iReocrdMode
        Dim bytTmp() As Byte = Int32ToByte(iBeginNum)
        Array.Copy(bytTmp, 0, bytData, 1, 4)
        bytTmp = Int16ToByte(iReadCount)
        Array.Copy(bytTmp, 0, bytData, 5, 2)
        CreateFrame(8, 4, 0, 7, bytData)
    End Sub

    Private Sub ReadRecordStep3(ByVal oRtn As CommandReturn)
        ' Same 6-byte layout as UpdateReocrdFlag with bCircle False, carrying the last address
        ' this read covered.
        Dim bytData(5) As Byte
        bytData(0) = mReadRecordModeByte
        Dim bytTmp() As Byte = Int32ToByte(mRecordEndUploadAddr)
        Array.Copy(bytTmp, 0, bytData, 1, 4)
        bytData(5) = 0
        CreateFrame(8, 3, 0, 6, bytData)
        oRtn.SendNew = True
        Me.CommandNex()
        ' The step changes after the frame is queued and sent, so its acknowledgement is handled
        ' by the step-3 branch.
        mReadRecordStep = 3
    End Sub


End Class
End Namespace
