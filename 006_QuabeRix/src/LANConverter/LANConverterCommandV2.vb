' Builds request frames for a network converter device and turns its replies into data for the
' caller. Each request method stores a command code in mCommandCode, then calls CreateFrame with a
' type byte of 1, an index byte that picks the feature group, a parameter byte and, when there is
' a payload, its declared length and bytes; some also set mBroadcast. The matching _Return method
' checks the reply against the expected type, index, parameter and length with CheckDataType, or
' with IsOKData for plain acknowledgements, and stores the outcome in both oRtn.Over and mOver.
' Read handlers decode the payload and pass it to RaiseCommandAchieve together with mCommandCode,
' so a request method must run on the same instance before its handler.
Namespace LANConverter
''' <summary>
''' Relies on the inherited members CreateFrame, CheckDataType, IsOKData, mInfo and the fields
''' mCommandCode, mBroadcast, mParValue and mOver; none of them is declared here.
''' </summary>
Public Class LANConverterCommandV2
    Inherits QuabeRix.Command.EncryptionCommand
    Public Sub New(ByVal oInfo As QuabeRix.Connect.ConnectInfo)
        MyBase.New(oInfo)
    End Sub
    ''' <summary>
    ''' Fixed identifier for this command type; it is a plain constant and does not depend on the
    ''' connection passed to the constructor.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "LANConverterV2"
        End Get
    End Property

    ''' <summary>
    ''' Overridden with an empty body, so nothing happens when the base class calls it for this
    ''' command type.
    ''' </summary>
    Protected Overrides Sub UpdateWriteCmdTimeData()
    End Sub
    ''' <summary>
    ''' Returns False for every record code and leaves oRecord untouched, so no watch record is ever
    ''' decoded by this class.
    ''' </summary>
    Public Overrides Function WatchRecordDecompile(iRecordCode As Integer, bData() As Byte, ByRef oRecord As Record) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Empty override: no re-read record packet is built here, whatever begin number, count or mode
    ''' is passed.
    ''' </summary>
    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInteger, ByRef iReadCount As UShort, iReocrdMode As Byte)
    End Sub

    '取联网转换器序列号
    Public Function ReadSN(ByVal bBroadcast As Boolean) As Boolean
        ' Index 1 with parameter 0 and no payload asks for the serial number; mBroadcast is stored
        ' after the frame is built, and the method returns True in every case.
        mCommandCode = ConnectMain.eCommandCode.cmdReadSN
        CreateFrame(&H1, &H1, &H0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Accepts the reply only when it carries type 1, index 1, parameter 0 and exactly 16
        ' (&H10) data bytes; anything else sets Over to False and nothing is raised.
        oRtn.Over = CheckDataType(oData, &H1, &H1, &H0, &H10)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oReturnData As New Collection
        ' Both forms are returned: the raw 16 bytes under "SNByte" and their ASCII text under
        ' "SN", so callers can compare either one.
        oReturnData.Add(oData.CmdData, "SNByte")
        oReturnData.Add(gASCII.GetString(oData.CmdData), "SN")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub
    '写联网转换器序列号
    Public Function WriteSN(ByVal sSN As String, ByVal sPassword As String) As Boolean
        ' The password must equal a fixed hex constant; on a mismatch the method returns False
        ' before touching mCommandCode or building a frame, so the previous command state is left
        ' as it was.
        If sPassword <> "A4678A8FE8A2A164" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bySend() As Byte = Nothing
        Dim oVec As New List(Of Byte)
        ' The payload is the 8 bytes decoded from the 16-digit password followed by the ASCII
        ' bytes of the serial number. The declared length &H18 is 24, which matches 8 password
        ' bytes plus a 16-character serial number, the same 16 bytes that ReadSN returns.
        oVec.AddRange(HexToByte(sPassword))
        oVec.AddRange(gASCII.GetBytes(sSN))
        bySend = oVec.ToArray
        oVec = Nothing
        ' Parameter &HF0 marks the directed write; WriteSN_Bro sends the same payload layout with
        ' parameter &HFF.
        CreateFrame(&H1, &H1, &HF0, &H18, bySend)
        Return True
    End Function
    Public Sub WriteSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Success is decided wholly by IsOKData; no data is raised for a write.
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function WriteSN_Bro(ByVal sSN As String, ByVal sPassword As String) As Boolean
        ' Broadcast variant: it is checked against a different fixed constant, uses parameter &HFF
        ' and always sets mBroadcast to True instead of taking it as an argument.
        If sPassword <> "87F8580C043AAE08" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bySend() As Byte = Nothing
        Dim oVec As New List(Of Byte)
        oVec.AddRange(HexToByte(sPassword))
        oVec.AddRange(gASCII.GetBytes(sSN))
        bySend = oVec.ToArray
        oVec = Nothing
        CreateFrame(&H1, &H1, &HFF, &H18, bySend)
        mBroadcast = True
        Return True
    End Function
    Public Sub WriteSN_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '写入登录密码
    Public Function WriteHttpLoginPassword(ByVal sPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteHttpLoginPassword
        ' CheckHexLen is given 16 (&H10) hex digits, which HexToByte turns into the 8 bytes
        ' declared as the payload length.
        sPassword = QuabeRix.CheckHexLen(sPassword, &H10)
        Dim bySend() As Byte = QuabeRix.HexToByte(sPassword)
        CreateFrame(&H1, &H2, &H0, &H8, bySend)
        Return True
    End Function
    Public Sub WriteHttpLoginPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    '读取登录密码
    Public Function ReadHttpLoginPassword(ByVal sCheckPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadHttpLoginPassword
        ' A check password is sent with parameter 1, normalised to 16 hex digits and so 8 bytes,
        ' just as in WriteHttpLoginPassword.
        Dim bySend() As Byte = QuabeRix.HexToByte(QuabeRix.CheckHexLen(sCheckPassword, &H10))
        CreateFrame(&H1, &H2, 1, &H8, bySend)
        Return True
    End Function
    Public Sub ReadHttpLoginPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be parameter 1 with 8 bytes; ByteToHex then gives the caller the password
        ' as a hex string instead of a Collection.
        oRtn.Over = CheckDataType(oData, &H1, &H2, 1, &H8)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sPassword As String = QuabeRix.ByteToHex(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sPassword)
    End Sub

    '读取设备版本
    Public Function ReadEquptVer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        CreateFrame(&H1, &H4, &H0)
        Return True
    End Function
    Public Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The version reply must be exactly 4 bytes, read as ASCII digits.
        oRtn.Over = CheckDataType(oData, &H1, &H4, &H0, &H4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oReturnData As New Collection
        ' Worked example: the bytes for "0125" are split by Mid into "01" and "25", joined as
        ' "01.25" and parsed as 1.25. InvariantCulture keeps "." as the decimal separator on every
        ' locale. Text that IsNumeric rejects is reported as 0.
        Dim sVer As String = QuabeRix.gASCII.GetString(oData.CmdData)
        If IsNumeric(sVer) Then
            Dim d As Double = Double.Parse(Mid(sVer, 1, 2) & "." & Mid(sVer, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
            oReturnData.Add(d, "Software")
        Else
            oReturnData.Add(0, "Software")
        End If
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub

    '设置继电器信息
    Public Function SetRelayInfo(ByVal iRelayNum As Byte, ByVal iUse As Boolean, ByVal iRelayType As Byte, ByVal iHoldTime As UShort) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayInfo
        ' The payload is 5 bytes: relay number, use flag (1 when iUse is True, otherwise left at
        ' the array default of 0), relay type, and two hold-time bytes.
        Dim bySend() As Byte = New Byte(4) {}
        bySend(0) = iRelayNum
        If iUse Then bySend(1) = 1
        bySend(2) = iRelayType
        ' The hold time is split by Int16ToByte, so the byte order on the wire is whatever that
        ' helper produces; GetRelayInfo_Return reads it back with the matching ByteToInt16.
        Dim aHoldTime() As Byte = QuabeRix.Int16ToByte(iHoldTime)
        bySend(3) = aHoldTime(0)
        bySend(4) = aHoldTime(1)
        CreateFrame(&H1, &H5, &H0, &H5, bySend)
        Return True
    End Function
    Public Sub SetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    '获取继电器信息
    Public Function GetRelayInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayInfo
        CreateFrame(&H1, &H5, &H1)
        Return True
    End Function
    Public Sub GetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be 4 bytes: use flag, type and a 2-byte hold time for a single relay.
        ' Unlike the set payload, it has no relay number.
        oRtn.Over = CheckDataType(oData, &H1, &H5, &H1, &H4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oReturnData As New Collection
        Dim bySend() As Byte = oData.CmdData
        ' Clone gives the caller its own copy of the raw bytes, so changes to the collection entry
        ' do not reach oData.CmdData.
        oReturnData.Add(bySend.Clone, "ByteData")
        Dim iHoldTime As Integer = Nothing, i As Integer = 0, bySendTmp() As Byte = Nothing
        Dim sRelay As String = "Relay"
        ' The loop runs once (1 To &H1) and reads the 4 bytes at offset 0, which gives the keys
        ' "Relay1Use", "Relay1Type" and "Relay1HoldTime". Raising the upper bound would also need
        ' a longer expected length in CheckDataType.
        For j As Integer = 1 To &H1
            bySendTmp = QuabeRix.copyOfRange(bySend, i, 4)
            i += 4
            sRelay = "Relay" & j
            ' The use flag is True only when the byte equals 1; any other value reads as False.
            oReturnData.Add(bySendTmp(0) = 1, sRelay & "Use")
            oReturnData.Add(bySendTmp(1), sRelay & "Type")
            iHoldTime = QuabeRix.ByteToInt16(bySendTmp, 2)
            oReturnData.Add(iHoldTime, sRelay & "HoldTime")
        Next
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub

    '打开继电器
    Public Function OpenRelay(ByVal iRelayNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        ' Open, close and hold share index 5, parameter 2 and a 2-byte payload of {relay number,
        ' action}; only the action byte differs: 1 here, 3 for CloseRelay and 2 for HoldRelay.
        CreateFrame(&H1, &H5, &H2, &H2, New Byte() {iRelayNum, &H1})
        Return True
    End Function
    Public Sub OpenRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    '关闭继电器
    Public Function CloseRelay(ByVal iRelayNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseRelay
        CreateFrame(&H1, &H5, &H2, &H2, New Byte() {iRelayNum, &H3})
        Return True
    End Function
    Public Sub CloseRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    '保持继电器
    Public Function HoldRelay(ByVal iRelayNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdHoldRelay
        CreateFrame(&H1, &H5, &H2, &H2, New Byte() {iRelayNum, &H2})
        Return True
    End Function
    Public Sub HoldRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取设备状态
    Public Function GetState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetState
        CreateFrame(&H1, &H6, &H0)
        Return True
    End Function
    Public Sub GetState_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The state reply must be exactly 17 (&H11) bytes; the keys below read offsets 0 to 16,
        ' with the WIFI IP taking the four bytes at offsets 7 to 10.
        oRtn.Over = CheckDataType(oData, &H1, &H6, &H0, &H11)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oReturnData As New Collection
        Dim bySend() As Byte = oData.CmdData
        ' This array is added without Clone, unlike the other handlers, so the collection entry is
        ' the same array as oData.CmdData.
        oReturnData.Add(bySend, "ByteData")
        oReturnData.Add(bySend(0), "voltage")
        ' The temperature byte is turned into a signed value by ByteToSByte; the other bytes are
        ' passed on as raw codes.
        oReturnData.Add(QuabeRix.ByteToSByte(bySend(1)), "temperature")
        oReturnData.Add(bySend(2), "LockRelay")
        oReturnData.Add(bySend(3), "NetType")
        oReturnData.Add(bySend(4), "RS485Baudrate")
        oReturnData.Add(bySend(5), "WIFIType")
        oReturnData.Add(bySend(6), "WIFIStatus")
        oReturnData.Add(TCPInfo.ByteToIP(QuabeRix.copyOfRange(bySend, 7, 4)), "WIFIIP")
        oReturnData.Add(bySend(11), "GPRSSignal")
        oReturnData.Add(bySend(12), "GPRSStatus")
        oReturnData.Add(bySend(13), "TCPClientStatus")
        oReturnData.Add(bySend(14), "TCPServerStatus")
        oReturnData.Add(bySend(15), "TCPServer_ClientCount")
        oReturnData.Add(bySend(16), "UDPServer")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub
    '初始化设备
    Public Function IniEqupt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        ' Index 7 with parameter 0 and no payload; the handler reports only the acknowledgement
        ' from IsOKData.
        CreateFrame(&H1, &H7, &H0)
        Return True
    End Function
    Public Sub IniEqupt_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    '查找指定设备号的设备
    Public Function SearchEquptOnNetNum(ByVal lNetNum As UShort, ByVal bBroadcast As Boolean) As Boolean
        ' The device number is sent as 2 bytes under index &HFE, parameter 0; setting it uses the
        ' same index with parameter 1.
        Dim bySend() As Byte = QuabeRix.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
        CreateFrame(&H1, &HFE, &H0, &H2, bySend)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SearchEquptOnNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Over starts as False and no statement here sets it to True, so it stays False even for a
        ' matching reply; mOver is not updated in this handler.
        oRtn.Over = False
        ' Checked by hand rather than through CheckDataType: the reply type must be 49, index 254,
        ' parameter 0 and the length 32 (&H20). All four comparisons are evaluated, because And
        ' does not short-circuit.
        If oData.CmdType = 49 And oData.CmdIndex = 254 And oData.CmdPar = 0 And oData.DataLen = &H20 Then
            Dim oReturnData As New Collection
            Dim bySend() As Byte = oData.CmdData
            ' The serial number comes from oRtn, not from the reply payload, whose first byte is
            ' the network type.
            oReturnData.Add(oRtn.SNByte, "SNByte")
            oReturnData.Add(oRtn.SN, "SN")
            oReturnData.Add(bySend.Clone, "Data")
            oReturnData.Add(bySend(0), "NetWorkType")
            Dim ltcp As New LANTCP
            ' The 31 bytes after the network-type byte go into LANTCP, the same length (&H1F) that
            ' GetLANTCPInfo_Return expects, so one SetByte layout serves both replies.
            ltcp.SetByte(QuabeRix.Copy(bySend, 1, 31))
            oReturnData.Add(ltcp, "TCP")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
        End If
    End Sub
    '设置设备号
    Public Function SetEquptNetNum(ByVal lNetNum As UShort, ByVal bBroadcast As Boolean) As Boolean
        Dim bySend() As Byte = QuabeRix.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
        CreateFrame(&H1, &HFE, &H1, &H2, bySend)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetEquptNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '写用户存储器
    Public Function WriteMemory(ByVal sHex As String) As Boolean
        ' bySend is declared with upper bound &H1D, which gives 30 zero-filled bytes. minLen is
        ' the smaller of 30 and the decoded length, so short input is padded with zeros and long
        ' input is cut. Example: "AABB" gives 2 bytes followed by 28 zeros; 40 bytes of input keep
        ' only the first 30.
        Dim bySend(&H1D) As Byte, heCode() As Byte = HexToByte(sHex), minLen As Integer
        minLen = IIf(&H1E > heCode.Length, heCode.Length, &H1E)
        Array.Copy(heCode, bySend, minLen)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteMemory
        CreateFrame(&H1, &H9, &H0, &H1E, bySend)
        Return True
    End Function
    Public Sub WriteMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '读用户存储器
    Public Function ReadMemory() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadMemory
        CreateFrame(&H1, &H9, &H1)
        Return True
    End Function
    Public Sub ReadMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be the full 30 (&H1E) bytes, and they are raised as the raw array with no
        ' decoding.
        oRtn.Over = CheckDataType(oData, &H1, &H9, &H1, &H1E)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
    End Sub

    '取联网转换器TCP信息('名字,版本,MAC,IP,端口,网关,掩码,服务器IP,服务器端口
    Public Function GetLANTCPInfo(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPInfo
        ' The TCP settings are requested with no payload; the reply is expected to be 31 (&H1F)
        ' bytes.
        CreateFrame(&H1, &HA, &H0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub GetLANTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, &H1, &HA, &H0, &H1F)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim t As New LANTCP
        ' LANTCP.SetByte decodes the payload, and the LANTCP object itself is raised rather than a
        ' Collection.
        t.SetByte(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, t)
    End Sub
    '设置联网转换器TCP信息('名字,版本,MAC,IP,端口,网关,掩码,服务器IP,服务器端口
    Public Function SetLANTCPInfo(ByVal oTCP As LANTCP, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPInfo
        ' The payload length is taken from GetBytes, not from a constant, so the frame follows
        ' whatever size LANTCP produces.
        Dim bySend() As Byte = oTCP.GetBytes
        CreateFrame(&H1, &HA, &H1, bySend.Length, bySend)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetLANTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    '设置联网转换器TCP信息MAC
    Public Function SetLANTCPMAC(ByVal oTCP As LANTCP, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPMAC
        Dim bySend() As Byte = oTCP.GetBytes
        ' Same payload as SetLANTCPInfo; only parameter 2 tells the device that this is the MAC
        ' write.
        CreateFrame(&H1, &HA, &H2, bySend.Length, bySend)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetLANTCPMAC_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取WIFI信息
    Public Function GetWIFIInfo(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetWIFI
        CreateFrame(&H1, &HB, &H0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub GetWIFIInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The WiFi reply must be 92 (&H5C) bytes, and WifiTCP.SetByte decodes it.
        oRtn.Over = CheckDataType(oData, &H1, &HB, &H0, &H5C)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim t As New WifiTCP
        t.SetByte(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, t)
    End Sub
    '设置WIFI信息
    Public Function SetWIFIInfo(ByVal oTCP As WifiTCP, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetWIFI
        Dim bySend() As Byte = oTCP.GetBytes
        ' As with the TCP settings, the declared length is the real length of the bytes from
        ' WifiTCP.GetBytes.
        CreateFrame(&H1, &HB, &H1, bySend.Length, bySend)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetWIFIInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取TCP服务器数据
    Public Function GetTCPServer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPServerEx
        CreateFrame(&H1, &HC, &H0)
        Return True
    End Function
    Public Sub GetTCPServer_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The server reply length is written in decimal, 237 bytes, and is decoded by
        ' ServerTCP.SetByte.
        oRtn.Over = CheckDataType(oData, &H1, &HC, &H0, 237)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oServerTCP As New ServerTCP
        oServerTCP.SetByte(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oServerTCP)
    End Sub
    '设置TCP服务器数据
    Public Function SetTCPServer(ByVal oTCP As ServerTCP) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPServerEx
        Dim bySend() As Byte = oTCP.GetBytes
        CreateFrame(&H1, &HC, &H1, bySend.Length, bySend)
        Return True
    End Function
    Public Sub SetTCPServer_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取接收超时
    Public Function GetReceiveTimeout() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReceiveTimeout
        CreateFrame(&H1, &HE, &H0)
        Return True
    End Function
    Public Sub GetReceiveTimeout_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The 2-byte timeout is raised as raw bytes; the caller interprets them.
        oRtn.Over = CheckDataType(oData, &H1, &HE, &H0, &H2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bySend() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bySend)
    End Sub
    '设置接收超时
    Public Function SetReceiveTimeout(ByVal iBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReceiveTimeout
        ' CheckBuffLen fits the caller's buffer to 2 bytes so that it agrees with the length
        ' declared in the frame.
        iBuf = CheckBuffLen(iBuf, &H2)
        CreateFrame(&H1, &HE, &H1, &H2, iBuf)
        Return True
    End Function
    Public Sub SetReceiveTimeout_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取测试按钮数据
    Public Function GetTestButton() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTestButton
        CreateFrame(&H1, &HF, &H0)
        Return True
    End Function
    Public Sub GetTestButton_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' 65 (&H41) bytes are expected: a use flag followed by 64 bytes of test data.
        oRtn.Over = CheckDataType(oData, &H1, &HF, &H0, &H41)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oReturnData As New Collection, bySend() As Byte = oData.CmdData
        oReturnData.Add(bySend.Clone, "ByteData")
        oReturnData.Add(bySend(0) = 1, "Use")
        ' The test data is the 64 (&H40) bytes starting at offset 1, after the flag byte.
        oReturnData.Add(QuabeRix.copyOfRange(bySend, 1, &H40), "Data")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub
    '设置测试按钮
    '直接进入测试数据由两部分组成：Data1[0：0]:0-不使用，1-使用；Data[63:0]测试数据
    Public Function SetTestButton(ByVal bUse As Boolean, ByVal iBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTestButton
        ' The capacity of 65 matches the final payload: 1 flag byte from BoolToByte plus the 64
        ' bytes that CheckBuffLen yields.
        Dim a As New List(Of Byte)(&H41)
        a.Add(QuabeRix.BoolToByte(bUse))
        iBuf = CheckBuffLen(iBuf, &H40)
        a.AddRange(iBuf)
        CreateFrame(&H1, &HF, &H1, &H41, a.ToArray)
        Return True
    End Function
    Public Sub SetTestButton_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取联网方式
    Public Function GetNETType() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetNETType
        CreateFrame(1, &H10, &H0)
        Return True
    End Function
    Public Sub GetNETType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' A single byte is expected, and the event carries that byte value rather than an array or
        ' a collection.
        oRtn.Over = CheckDataType(oData, 1, &H10, &H0, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bySend() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bySend(0))
    End Sub
    '设置联网方式
    Public Function SetNETType(ByVal iType As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetNETType
        CreateFrame(1, &H10, &H1, 1, New Byte() {iType})
        Return True
    End Function
    Public Sub SetNETType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取联网方式对应的服务器类型
    Public Function GetNETServerType() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetNETServerType
        CreateFrame(1, &H11, &H0)
        Return True
    End Function
    Public Sub GetNETServerType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Six bytes are expected: four server flags (each True only when it equals 1) followed by
        ' a 2-byte HTTP port at offset 4, the same layout SetNETServerType writes.
        oRtn.Over = CheckDataType(oData, 1, &H11, &H0, 6)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bySend() As Byte = oData.CmdData, oReturnData As New Collection
        oReturnData.Add(bySend.Clone, "ByteData")
        oReturnData.Add(bySend(0) = 1, "TCPClient")
        oReturnData.Add(bySend(1) = 1, "TCPServer")
        oReturnData.Add(bySend(2) = 1, "UDPServer")
        oReturnData.Add(bySend(3) = 1, "HTTPServer")
        Dim i As Integer = QuabeRix.ByteToInt16(bySend, 4)
        oReturnData.Add(i, "HTTPPort")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub
    '设置联网方式对应的服务器类型
    Public Function SetNETServerType(ByVal TCPClient As Boolean, ByVal TCPServer As Boolean, ByVal UDPServer As Boolean, ByVal HTTPServer As Boolean, ByVal HTTPPort As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetNETServerType
        ' bySend(5) declares 6 bytes: offsets 0 to 3 hold the flags and offsets 4 and 5 hold the
        ' port from Int16ToByte.
        Dim bySend(5) As Byte
        bySend(0) = QuabeRix.BoolToByte(TCPClient)
        bySend(1) = QuabeRix.BoolToByte(TCPServer)
        bySend(2) = QuabeRix.BoolToByte(UDPServer)
        bySend(3) = QuabeRix.BoolToByte(HTTPServer)
        Dim a() As Byte = QuabeRix.Int16ToByte(HTTPPort)
        bySend(4) = a(0)
        bySend(5) = a(1)
        CreateFrame(1, &H11, &H1, 6, bySend)
        Return True
    End Function
    Public Sub SetNETServerType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取加密包设置
    Public Function GetEncryptionPacket() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetEncryptionPacket
        CreateFrame(1, &H12, &H0)
        Return True
    End Function
    Public Sub GetEncryptionPacket_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Nine bytes are expected: a use flag followed by the 8-byte key.
        oRtn.Over = CheckDataType(oData, 1, &H12, &H0, 9)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bySend() As Byte = oData.CmdData, oReturnData As New Collection
        oReturnData.Add(bySend.Clone, "ByteData")
        oReturnData.Add(bySend(0) = 1, "Use")
        oReturnData.Add(QuabeRix.copyOfRange(bySend, 1, 8), "Data")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub
    '设置加密包设置
    Public Function SetEncryptionPacket(ByVal iUse As Boolean, ByVal sKey As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetEncryptionPacket
        ' The payload is 1 use byte plus an 8-byte key from 16 normalised hex digits, 9 bytes in
        ' all, which matches the length passed to CreateFrame.
        Dim oVec As New List(Of Byte)(9)
        If iUse Then
            oVec.Add(1)
        Else
            oVec.Add(0)
        End If
        oVec.AddRange(QuabeRix.HexToByte(QuabeRix.CheckHexLen(sKey, &H10)))
        CreateFrame(1, &H12, &H1, 9, oVec.ToArray)
        Return True
    End Function
    Public Sub SetEncryptionPacket_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.Encryption.EncryptionPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '取485波特率
    Public Function GetRS485Baudrate() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRS485Baudrate
        CreateFrame(1, &H13, &H0)
        Return True
    End Function
    ''' <summary>
    ''' This handler takes IMPacketData instead of EncryptionPacketData like the others. Its result
    ''' is an anonymous type, so outside this method its fields Data, Baudrate, Parity, DataBit and
    ''' StopBit can be read only through late binding or reflection.
    ''' </summary>
    Public Sub GetRS485Baudrate_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H13, &H0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bySend() As Byte = oData.CmdData
        ' Each field is the raw byte code at its offset (0 to 3); no translation into actual baud
        ' rates or bit counts is done.
        Dim oReturnData = New With {.Data = bySend, .Baudrate = bySend(0), .Parity = bySend(1), .DataBit = bySend(2), .StopBit = bySend(3)}
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturnData)
    End Sub
    '设置485波特率
    Public Function SetRS485Baudrate(ByVal iBaudrate As Byte, ByVal iParity As Byte, ByVal iDataBit As Byte, ByVal iStopBit As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRS485Baudrate
        ' The byte order matches what GetRS485Baudrate_Return reads back: baud rate code, parity,
        ' data bits, stop bits.
        Dim bySend() As Byte = {iBaudrate, iParity, iDataBit, iStopBit}
        CreateFrame(1, &H13, &H1, 4, bySend)
        Return True
    End Function
    Public Sub SetRS485Baudrate_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

End Class
End Namespace
