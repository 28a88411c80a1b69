' Builds request frames for the LAN converter device and decodes the device's replies, one pair of
' methods per operation. Each request method sets mCommandCode, and sometimes mParValue and
' mBroadcast, then calls the inherited CreateFrame with a command type, index, parameter and, when
' there is a payload, a declared length and the data. The matching _Return method checks the
' reply. It uses CheckDataType against the same type, index, parameter and an expected length, or
' IsOKData for a plain acknowledgement. It stores the outcome in both oRtn.Over and mOver and, on
' success, passes the decoded value to RaiseCommandAchieve together with mCommandCode. The request
' method has to run before its _Return, because mCommandCode is only set by the request and tells
' the event which operation the result belongs to.
Namespace LANConverter
Public Class LANConverterCommand
    Inherits Command.DESPackCommand

#Region "内部函数"
    Sub New(ByVal oInfo As Connect.ConnectInfo)
        MyBase.New(oInfo)
    End Sub

    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "LANConverter"
        End Get
    End Property

    ''' <summary>
    ''' Overridden with an empty body, so no time data is updated for this device.
    ''' </summary>
    Protected Overrides Sub UpdateWriteCmdTimeData()
    End Sub

    ''' <summary>
    ''' Returns False for every record code and leaves oRecord untouched, so no watch record is
    ''' decoded by this class.
    ''' </summary>
    Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Empty override: no re-read packet is built, and iBeginNum and iReadCount come back
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInteger, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
    End Sub

    ''' <summary>
    ''' 设备序列号
    ''' </summary>
    Public Function ReadSN(bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSN
        ' Type 1, index 1, parameter 0 with no payload; ReadSN_Return expects 16 data bytes back
        ' under the same type, index and parameter.
        CreateFrame(1, 1, &H0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' On a 16-byte match the payload is published twice in one Collection: as raw bytes under
        ' "SNByte" and as text decoded with gASCII under "SN".
        oRtn.Over = CheckDataType(oData, 1, 1, &H0, 16)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oReadData As New Collection
            oReadData.Add(oData.CmdData, "SNByte")
            oReadData.Add(gASCII.GetString(oData.CmdData), "SN")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReadData)
        End If
    End Sub
    Public Function WriteSN(sSN As String, sPassword As String) As Boolean
        ' The password must equal this fixed text exactly (a case-sensitive string compare).
        ' Otherwise the method returns False before it changes mCommandCode or builds a frame.
        If sPassword <> "A4678A8FE8A2A164" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bData() As Byte
        With New List(Of Byte)
            ' The payload is the password bytes followed by the SN bytes. The declared length of
            ' 24 equals 8 password bytes plus a 16-character SN; the SN length itself is not
            ' checked here.
            .AddRange(ModTool.HexToByte(sPassword))
            .AddRange(gASCII.GetBytes(sSN))
            bData = .ToArray
        End With
        CreateFrame(1, 1, &HF0, 24, bData)
        Return True
    End Function
    Public Sub WriteSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' No decoded data is published; success is whatever IsOKData reports for the reply.
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function WriteSN_Bro(sSN As String, sPassword As String) As Boolean
        ' Same layout as WriteSN but with a different fixed password, parameter &HFF instead of
        ' &HF0, and mBroadcast forced to True rather than taken from the caller.
        If sPassword <> "87F8580C043AAE08" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bData() As Byte
        With New List(Of Byte)
            .AddRange(ModTool.HexToByte(sPassword))
            .AddRange(gASCII.GetBytes(sSN))
            bData = .ToArray
        End With

        CreateFrame(1, 1, &HFF, 24, bData)
        mBroadcast = True
        Return True
    End Function
    Public Sub WriteSN_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 设定设备连接密码
    ''' </summary>
    Public Function WriteConnPassword(ByVal sPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword
        ' The password text goes through CheckHexLen with 16 before conversion, and that
        ' normalised text is what mParValue keeps. The frame declares 8 data bytes, matching 16
        ' hex digits.
        mParValue = CheckHexLen(sPassword, 16)
        Dim bData() As Byte = ModTool.HexToByte(mParValue)
        CreateFrame(1, 2, 0, 8, bData)
        Return True
    End Function
    Public Sub WriteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 验证设备连接密码
    ''' </summary>
    Public Function ReadConnPassword(ByVal sCheckPassword As String, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
        ' Verification sends the candidate password under parameter 1, using the same 8-byte form
        ' as WriteConnPassword (parameter 0) and DeleteConnPassword (parameter 2).
        Dim bData() As Byte = ModTool.HexToByte(CheckHexLen(sCheckPassword, 16))
        CreateFrame(1, 2, 1, 8, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub ReadConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 8-byte reply is published as hex text from ByteToHex, not as a byte array.
        oRtn.Over = CheckDataType(oData, 1, 2, 1, 8)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim bReadData As String = ModTool.ByteToHex(oData.CmdData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bReadData)
        End If
    End Sub

    ''' <summary>
    ''' 删除设备连接密码
    ''' </summary>
    Public Function DeleteConnPassword(ByVal sCheckPassword As String, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteConnPassword
        ' Deletion needs the current password in the same 8-byte form. The reply is only a plain
        ' acknowledgement.
        Dim bData() As Byte = ModTool.HexToByte(CheckHexLen(sCheckPassword, 16))
        CreateFrame(1, 2, 2, 8, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub DeleteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 设备到期时间
    ''' </summary>
    Public Function WriteEquptDeadline(ByVal oDeadline As Date) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteEquptDeadline
        ' The date is formatted as eight decimal digits (yyyyMMdd), and those digits are then read
        ' as hex. Each pair of digits becomes one byte whose hex form shows the same two digits,
        ' so the 8 digits give the 4 bytes declared.
        Dim bData() As Byte = ModTool.HexToByte(oDeadline.ToString("yyyyMMdd"))
        CreateFrame(1, 3, 0, 4, bData)
        Return True
    End Function
    Public Sub WriteEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function ReadEquptDeadline() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptDeadline
        CreateFrame(1, 3, 1)
        Return True
    End Function
    Public Sub ReadEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' Reverses WriteEquptDeadline: the 4 reply bytes are turned back into hex text and split
        ' into a 4-character year, a 2-character month and a 2-character day, each parsed as a
        ' decimal number.
        oRtn.Over = CheckDataType(oData, 1, 3, 1, 4)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim sDeadline As String = ByteToHex(oData.CmdData)
            Dim bDeadline(2) As String
            bDeadline(0) = sDeadline.Substring(0, 4)
            bDeadline(1) = sDeadline.Substring(4, 2)
            bDeadline(2) = sDeadline.Substring(6, 2)
            ' Date.MinValue is the fallback result. If the digits do not form a valid date, for
            ' example a month of "13", or the text contains hex letters that CLng cannot parse,
            ' the exception is swallowed and MinValue is published instead.
            Dim oReadDeadline As Date = Date.MinValue
            Try
                oReadDeadline = New Date(CLng(bDeadline(0)), CLng(bDeadline(1)), CLng(bDeadline(2)))
            Catch ex As Exception
            End Try
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReadDeadline)
        End If
    End Sub

    ''' <summary>
    ''' 设备软件版本号
    ''' </summary>
    Public Function ReadEquptVer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        CreateFrame(1, 4, 0)
        Return True
    End Function
    Public Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 4 reply bytes are treated as ASCII text.
        oRtn.Over = CheckDataType(oData, 1, 4, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oReadData As New Collection
            Dim sVer As String = gASCII.GetString(oData.CmdData)
            ' Numeric text is split into two digits before the point and two after, then parsed
            ' with the invariant culture so "." is the separator under any locale; for example
            ' "0213" becomes "02.13", which is 2.13. Non-numeric text publishes 0 under
            ' "Software".
            If IsNumeric(sVer) Then
                Dim d As Double = Double.Parse(Mid(sVer, 1, 2) & "." & Mid(sVer, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
                oReadData.Add(d, "Software")
            Else
                oReadData.Add(0, "Software")
            End If

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReadData)
        End If
    End Sub

    ''' <summary>
    ''' 继电器参数
    ''' </summary>
    Public Function SetRelayInfo(iRelayNum As Byte, iUse As Boolean, iRelayType As Byte, iHoldTime As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayInfo
        ' The 5-byte payload is: relay number, use flag, relay type, then the hold time as two
        ' bytes. The use flag is 1 when iUse is set and otherwise stays 0 from the array's
        ' default.
        Dim bData(4) As Byte
        bData(0) = iRelayNum
        If iUse = True Then bData(1) = &H1
        bData(2) = iRelayType
        ' Whatever byte order Int16ToByte produces is the order GetRelayInfo_Return reads back
        ' with ByteToInt16.
        Dim bBuf() As Byte = ModTool.Int16ToByte(iHoldTime)
        bData(3) = bBuf(0)
        bData(4) = bBuf(1)

        CreateFrame(1, 5, &H0, 5, bData)
        Return True
    End Function
    Public Sub SetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function GetRelayInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayInfo
        CreateFrame(1, 5, &H1)
        Return True
    End Function
    Public Sub GetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 8-byte reply holds two 4-byte relay records. Unlike the SetRelayInfo payload, these
        ' records carry no relay number; the loop counter i supplies it in the keys.
        oRtn.Over = CheckDataType(oData, 1, 5, &H1, 8)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oReadData As New Microsoft.VisualBasic.Collection
            Dim bBuf() As Byte = oData.CmdData
            ' A clone of the reply buffer is stored under "ByteData", separate from the array the
            ' fields below are read from.
            oReadData.Add(bBuf.Clone, "ByteData")

            Dim iHoldTime As Integer
            Dim StrKey As String = "Relay"
            Dim iPos As Integer = 0
            Dim bSubBuffer() As Byte
            ' Record i starts at offset 4*(i-1). Its byte 0 equal to 1 gives "Relay{i}Use", byte 1
            ' gives "Relay{i}Type", and bytes 2-3 give "Relay{i}HoldTime". For example, relay 2's
            ' hold time comes from reply bytes 6 and 7.
            For i = 1 To 2
                bSubBuffer = CopyOfRange(bBuf, iPos, 4)
                iPos = iPos + 4
                StrKey = "Relay" & i
                oReadData.Add(bSubBuffer(0) = 1, StrKey & "Use")
                oReadData.Add(bSubBuffer(1), StrKey & "Type")
                iHoldTime = ByteToInt16(bSubBuffer, 2)
                oReadData.Add(iHoldTime, StrKey & "HoldTime")
            Next

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReadData)
        End If
    End Sub
    Public Function OpenRelay(iRelayNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        ' Open, close and hold share type 1, index 5, parameter 2 with a two-byte payload: the
        ' relay number, then an action code of 1 for open, 3 for close and 2 for hold.
        CreateFrame(1, 5, &H2, 2, New Byte() {iRelayNum, &H1})
        Return True
    End Function
    Public Sub OpenRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function CloseRelay(iRelayNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseRelay
        ' Action code 3 selects close; the frame is otherwise the same as in OpenRelay.
        CreateFrame(1, 5, &H2, 2, New Byte() {iRelayNum, &H3})
        Return True
    End Function
    Public Sub CloseRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function HoldRelay(iRelayNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdHoldRelay
        ' Action code 2 selects hold; the frame is otherwise the same as in OpenRelay.
        CreateFrame(1, 5, &H2, 2, New Byte() {iRelayNum, &H2})
        Return True
    End Function
    Public Sub HoldRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 设备当前状态
    ''' </summary>
    Public Function GetState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetState
        CreateFrame(1, 6, 0)
        Return True
    End Function
    Public Sub GetState_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 21-byte status reply is read at fixed offsets, so an added or shifted field would
        ' break every key after it.
        oRtn.Over = CheckDataType(oData, 1, 6, 0, 21)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oReadData As New Microsoft.VisualBasic.Collection
            Dim bBuf() As Byte = oData.CmdData
            ' Unlike the relay and test-button replies, the buffer here is stored without cloning,
            ' so "ByteData" is the same array as oData.CmdData.
            oReadData.Add(bBuf, "ByteData")

            oReadData.Add(bBuf(0), "voltage")
            ' Byte 1 is reinterpreted as signed through ByteToSByte, so the temperature can be
            ' negative.
            oReadData.Add(ByteToSByte(bBuf(1)), "temperature")
            oReadData.Add(bBuf(2), "battery")
            oReadData.Add(bBuf(3), "source")
            oReadData.Add(bBuf(4), "LockRelay")
            oReadData.Add(bBuf(5), "AlarmRelay")
            oReadData.Add(bBuf(6), "WIFIType")
            oReadData.Add(bBuf(7), "WIFIStatus")
            ' Bytes 8-11 form the IP address. The 16-bit values then sit at 15-16 and 17-18, and
            ' byte 20 is the last one in the 21-byte reply.
            oReadData.Add(TCPInfo.ByteToIP(CopyOfRange(bBuf, 8, 4)), "WIFIIP")
            oReadData.Add(bBuf(12), "GPRSSignal")
            oReadData.Add(bBuf(13), "GPRSStatus")
            oReadData.Add(bBuf(14), "W485Status")
            oReadData.Add(ByteToInt16(bBuf, 15), "W485FAN")
            oReadData.Add(ByteToInt16(bBuf, 17), "W485Local")
            oReadData.Add(bBuf(19), "W485Channel")
            oReadData.Add(bBuf(20), "LANStatus")

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReadData)
        End If
    End Sub

    ''' <summary>
    ''' 设备初始化
    ''' </summary>
    Public Function IniEqupt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        ' Type 1, index 7, parameter 0 with no payload; the reply is only a plain acknowledgement.
        CreateFrame(1, 7, 0)
        Return True
    End Function
    Public Sub IniEqupt_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 设置设备编号
    ''' </summary>
    Public Function SearchEquptOnNetNum(ByVal lNetNum As UInt16, bBroadcast As Boolean) As Boolean
        ' The network number becomes a 2-byte payload for index 254, parameter 0. SetEquptNetNum
        ' uses the same payload with parameter 1.
        Dim bBuf() As Byte = ModTool.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
        CreateFrame(1, 254, 0, 2, bBuf)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SearchEquptOnNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The reply is matched directly against the literal type 49, index 254 and parameter 0,
        ' with no length check through CheckDataType. Over is left False even when a reply
        ' matches, and mOver is not touched. As a result each matching reply publishes its own
        ' result, and this handler never marks the command as finished.
        oRtn.Over = False
        If oData.CmdType = 49 And oData.CmdIndex = 254 And oData.CmdPar = 0 Then
            Dim oReadData As New Collection
            Dim bBuf() As Byte = oData.CmdData
            ' "SNByte" and "SN" come from oRtn, the return object, while "DataSN" and "DataSNByte"
            ' come from the first 16 payload bytes, decoded with gEncDefault.
            oReadData.Add(oRtn.SNByte, "SNByte")
            oReadData.Add(oRtn.SN, "SN")
            Dim bData() As Byte = ModTool.copyOfRange(bBuf, 0, 16)
            oReadData.Add(gEncDefault.GetString(bData), "DataSN")
            oReadData.Add(bData, "DataSNByte")

            Dim bNetWorkType As Byte = bBuf(16)
            oReadData.Add(bNetWorkType, "NetWorkType")

            ' Byte 16 selects how the remaining bytes from offset 17 are read. A value of 1 parses
            ' them as LANTCP, 0 or 2 as WifiTCP, and 3 or more adds no "TCP" entry. For example, a
            ' 48-byte payload leaves 48 - 17 = 31 bytes, the size of the LANTCP block.
            If bNetWorkType < 3 Then
                Dim iLen As Integer = bBuf.Length - 17
                bData = ModTool.copyOfRange(bBuf, 17, iLen)
                If bNetWorkType = 1 Then
                    Dim oGetTCP As New LANTCP
                    oGetTCP.SetByte(bData)
                    oReadData.Add(oGetTCP, "TCP")
                Else
                    Dim oGetTCP As New WifiTCP
                    oGetTCP.SetByte(bData)
                    oReadData.Add(oGetTCP, "TCP")
                End If
            End If

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReadData)
        End If
    End Sub
    Public Function SetEquptNetNum(ByVal lNetNum As UInt16, bBroadcast As Boolean) As Boolean
        Dim bBuf() As Byte = ModTool.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
        ' Parameter 1 sets the number, where parameter 0 searches by it. The reply here goes
        ' through the normal IsOKData check.
        CreateFrame(1, 254, &H1, 2, bBuf)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetEquptNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 写入设备存储信息
    ''' </summary>
    Public Function WriteMemory(ByVal sHex As String) As Boolean
        ' Exactly 30 bytes are always sent. The decoded hex is copied up to 30 bytes, so longer
        ' input is cut off and shorter input is padded with zeros from the array default; for
        ' example, "0A0B" sends 0A 0B followed by 28 zero bytes.
        Dim bData(29) As Byte
        Dim bBuf() As Byte = ModTool.HexToByte(sHex)
        Dim iLen As Integer
        If 30 > bBuf.Length Then iLen = bBuf.Length Else iLen = 30
        Array.Copy(bBuf, bData, iLen)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteMemory
        CreateFrame(1, 9, &H0, 30, bData)
        Return True
    End Function
    Public Sub WriteMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function ReadMemory() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadMemory
        CreateFrame(1, 9, &H1)
        Return True
    End Function
    Public Sub ReadMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 30-byte reply is published as the raw byte array, with no decoding.
        oRtn.Over = CheckDataType(oData, 1, 9, &H1, 30)
        mOver = oRtn.Over
        If oRtn.Over Then
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End If
    End Sub

    ''' <summary>
    ''' 一体机TCP信息
    ''' </summary>
    Public Function GetLANTCPInfo(bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPInfo
        ' Index 10, parameter 0 reads the LAN settings. GetLANTCPInfo_Return expects the 31-byte
        ' block that LANTCP.SetByte parses.
        CreateFrame(1, 10, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub GetLANTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, 0, 31)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oGetTCP As New LANTCP
            oGetTCP.SetByte(oData.CmdData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oGetTCP)
        End If
    End Sub
    Public Function SetLANTCPInfo(oTCP As LANTCP, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPInfo
        Dim bData() As Byte = oTCP.GetBytes
        ' The declared length comes from the array GetBytes produces (31 bytes for LANTCP), not
        ' from a fixed number.
        CreateFrame(1, 10, 1, bData.Length, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetLANTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function SetLANTCPMAC(oTCP As LANTCP, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPMAC
        Dim bData() As Byte = oTCP.GetBytes
        ' Sends the same full settings block as SetLANTCPInfo, but under parameter 2 instead of 1.
        CreateFrame(1, 10, 2, bData.Length, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetLANTCPMAC_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 无线TCP信息
    ''' </summary>
    Public Function GetWIFIInfo(bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetWIFI
        CreateFrame(1, 11, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub GetWIFIInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The wireless reply must be 92 bytes, and WifiTCP.SetByte parses all of it.
        oRtn.Over = CheckDataType(oData, 1, 11, 0, 92)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oGetTCP As New WifiTCP
            oGetTCP.SetByte(oData.CmdData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oGetTCP)
        End If
    End Sub
    Public Function SetWIFIInfo(oTCP As WifiTCP, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetWIFI
        Dim bData() As Byte = oTCP.GetBytes
        ' As with the LAN settings, the declared length is taken from the produced array.
        CreateFrame(1, 11, 1, bData.Length, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetWIFIInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' TCP服务终端列表
    ''' </summary>
    Public Function GetTCPServer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPServerEx
        CreateFrame(1, 12, &H0)
        Return True
    End Function
    Public Sub GetTCPServer_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The server-list reply must be 237 bytes, and ServerTCP.SetByte parses it.
        oRtn.Over = CheckDataType(oData, 1, 12, &H0, 237)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oGetTCP As New ServerTCP
            oGetTCP.SetByte(oData.CmdData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oGetTCP)
        End If
    End Sub
    Public Function SetTCPServer(oTCP As ServerTCP) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPServerEx
        Dim bData() As Byte = oTCP.GetBytes
        CreateFrame(1, 12, &H1, bData.Length, bData)
        Return True
    End Function
    Public Sub SetTCPServer_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 无线共网参数
    ''' </summary>
    Public Function GetWireless485() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetWireless485
        CreateFrame(1, 13, 0)
        Return True
    End Function
    Public Sub GetWireless485_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 8-byte reply is parsed by Wireless485.SetBytes, and the result is published as that
        ' object.
        oRtn.Over = CheckDataType(oData, 1, 13, 0, 8)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim o485 As New Wireless485
            o485.SetBytes(oData.CmdData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, o485)
        End If
    End Sub
    Public Function SetWireless485(o485 As Wireless485) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetWireless485
        Dim bData() As Byte = o485.GetBytes
        ' The length again comes from GetBytes, so the frame matches whatever Wireless485
        ' serialises.
        CreateFrame(1, 13, 1, bData.Length, bData)
        Return True
    End Function
    Public Sub SetWireless485_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 超时时间
    ''' </summary>
    Public Function GetReceiveTimeout() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReceiveTimeout
        CreateFrame(1, 14, 0)
        Return True
    End Function
    Public Sub GetReceiveTimeout_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 5-byte timeout reply is published raw, with no interpretation here.
        oRtn.Over = CheckDataType(oData, 1, 14, 0, 5)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim bReadData() As Byte = oData.CmdData
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bReadData)
        End If
    End Sub
    Public Function SetReceiveTimeout(ByVal iBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReceiveTimeout
        ' The buffer passes through CheckBuffLen with 5 before sending, so the frame always
        ' declares 5 bytes whatever the caller passed.
        iBuf = ModTool.CheckBuffLen(iBuf, 5)
        CreateFrame(1, 14, 1, 5, iBuf)
        Return True
    End Function
    Public Sub SetReceiveTimeout_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetTestButton() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTestButton
        CreateFrame(1, 15, 0)
        Return True
    End Function
    Public Sub GetTestButton_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' The 65-byte reply is a flag byte followed by 64 data bytes. The flag reads as True only
        ' when it equals 1, and "Data" holds bytes 1-64.
        oRtn.Over = CheckDataType(oData, 1, 15, 0, 65)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim oReadData As New Microsoft.VisualBasic.Collection
            Dim bBuf() As Byte = oData.CmdData
            oReadData.Add(bBuf.Clone, "ByteData")
            oReadData.Add(bBuf(0) = &H1, "Use")
            oReadData.Add(copyOfRange(bBuf, 1, 64), "Data")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReadData)
        End If
    End Sub
    Public Function SetTestButton(ByVal bUse As Boolean, ByVal iBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTestButton
        ' The payload is built as one flag byte from BoolToByte followed by the buffer after
        ' CheckBuffLen with 64, giving the 65 bytes the frame declares.
        Dim bData As New List(Of Byte)(65)
        bData.Add(BoolToByte(bUse))
        iBuf = ModTool.CheckBuffLen(iBuf, 64)
        bData.AddRange(iBuf)
        CreateFrame(1, 15, 1, 65, bData.ToArray)
        Return True
    End Function
    Public Sub SetTestButton_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' 转发
    ''' </summary>
    Public Function GetTransmit() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTransmit
        CreateFrame(1, 16, 0)
        Return True
    End Function
    Public Sub GetTransmit_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        ' Index 16 uses the same 5-byte raw layout as the receive-timeout settings, in both the
        ' read and the set.
        oRtn.Over = CheckDataType(oData, 1, 16, 0, 5)
        mOver = oRtn.Over
        If oRtn.Over Then
            Dim bReadData() As Byte = oData.CmdData
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bReadData)
        End If
    End Sub
    Public Function SetTransmit(ByVal iBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTransmit
        ' CheckBuffLen with 5 makes the sent length match the declared 5 bytes.
        iBuf = ModTool.CheckBuffLen(iBuf, 5)
        CreateFrame(1, 16, 1, 5, iBuf)
        Return True
    End Function
    Public Sub SetTransmit_Return(ByVal oEvents As INConnectEvent, ByVal oData As Packet.DESPacket.DESPacketData, ByVal oRtn As Command.CommandReturn)
        oRtn.Over = Me.IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

#End Region

End Class
End Namespace
