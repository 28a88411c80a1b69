' Builds request frames for a SafeHouse device and decodes its replies, with one public method
' pair per operation. Each request method stores the command code in mCommandCode, queues one or
' more frames through CreateFrame with a type, index, parameter and optional payload, and may set
' mBroadcast. The matching method with the _Return suffix receives each reply, sets oRtn.Over and
' mOver once the exchange is finished, and passes the parsed values to
' oEvents.RaiseCommandAchieve, usually in a Collection keyed by name. Single-reply commands finish
' on the first valid answer. Card and record transfers keep state across many replies in mDatabuf,
' mProgressValue, mProgressMaxCount and mParValue, and move forward with CommandNex and
' oRtn.SendNew. ReadRecord runs three steps in order: read the counters, fetch the new records in
' 40-record chunks, then write back the last address it requested.
Imports QuabeRix.Command
Imports QuabeRix.Connect
Imports QuabeRix.Packet
Imports QuabeRix.Packet.DESPacket

Namespace SafeHouse
''' <summary>
''' Device-specific command set that drives state not declared in this class, namely
''' mPacketDataList, mDatabuf, mParValue and the progress counters, together with helpers such as
''' CreateFrame, CheckDataType and IsOKData.
''' </summary>
Public Class SafeHouseCommand
    Inherits DESPackCommand

#Region " 模块设置 "
    ''' <summary>
    ''' Keeps no state of its own; the connection info is handed unchanged to the base constructor.
    ''' </summary>
    Public Sub New(ByVal oInfo As ConnectInfo)
        MyBase.New(oInfo)
    End Sub
#End Region  ' 模块设置

#Region " 基本信息 "
    ''' <summary>
    ''' Fixed type label for this device family; it does not depend on the connection.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "SafeHouse"
        End Get
    End Property
#End Region  ' 基本信息

#Region " 运行状态 "
    ''' <summary>
    ''' Queues a type 1, index 1, parameter 0 frame with no payload, and marks it for broadcast when
    ''' bBroadcast is True.
    ''' </summary>
    Public Function ReadSN(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSN
        CreateFrame(1, 1, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' The reply must match type 1, index 1, parameter 0 and carry 16 bytes. Any other reply
        ' leaves Over False, and nothing is raised.
        oRtn.Over = CheckDataType(oData, 1, 1, 0, 16)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData As Collection
        oRtnData = New Collection
        ' Both the raw 16 bytes and their ASCII text are returned, so callers still have the exact
        ' bytes if some of them are not printable ASCII.
        oRtnData.Add(oData.CmdData, "SNByte")
        oRtnData.Add(gASCII.GetString(oData.CmdData), "SN")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' A frame is queued only when sPassword equals the fixed value. Any other password returns
    ''' False, and mCommandCode and the packet list stay untouched. The SN goes out as ASCII in a
    ''' 16-byte field with parameter &amp;HF0.
    ''' </summary>
    Public Function WriteSN(ByVal sSN As String, ByVal sPassword As String) As Boolean
        If sPassword = "<SN_WRITE_PASSWORD>" Then
            mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
            mParValue = sSN
            Dim bPar = gASCII.GetBytes(sSN)
            CreateFrame(1, 1, &HF0, 16, bPar)
            Return True
        End If
        Return False
    End Function
    Public Sub WriteSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' Completion is whatever IsOKData decides for this reply. The same two-line pattern serves
        ' every write or action command below that returns no data.
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Broadcast variant of WriteSN. It uses the same password gate and ASCII payload, but sends
    ''' parameter &amp;HFF instead of &amp;HF0 and always sets mBroadcast.
    ''' </summary>
    Public Function WriteSN_Bro(ByVal sSN As String, ByVal sPassword As String) As Boolean
        If sPassword = "<SN_WRITE_PASSWORD>" Then
            mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
            mParValue = sSN
            Dim bPar = gASCII.GetBytes(sSN)
            CreateFrame(1, 1, &HFF, 16, bPar)
            mBroadcast = True
            Return True
        End If
        Return False
    End Function
    Public Sub WriteSN_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function WriteConnPassword(ByVal sPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword
        ' CheckHexLen is asked for 16 hex digits, which matches the 8-byte payload declared below.
        ' Its result, not the raw input, is both kept in mParValue and converted to bytes.
        mParValue = CheckHexLen(sPassword, 16)
        Dim bPassword = HexToByte(CStr(mParValue))
        CreateFrame(1, 2, 0, 8, bPassword)
        Return True
    End Function
    Public Sub WriteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' The caller supplies the current password as an 8-byte check value. Index 2 with parameter 1
    ''' distinguishes this read from the write (parameter 0) and the delete (parameter 2).
    ''' </summary>
    Public Function ReadConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
        Dim bPassword = HexToByte(CheckHexLen(sCheckPassword, 16))
        CreateFrame(1, 2, 1, 8, bPassword)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub ReadConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 2, 1, 8)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        ' The 8 returned bytes are raised as hex text, the same form that WriteConnPassword
        ' accepts.
        Dim sPassword = ByteToHex(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sPassword)
    End Sub

    ''' <summary>
    ''' Same 8-byte check payload as ReadConnPassword, sent with parameter 2 of index 2.
    ''' </summary>
    Public Function DeleteConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteConnPassword
        Dim bPassword = HexToByte(CheckHexLen(sCheckPassword, 16))
        CreateFrame(1, 2, 2, 8, bPassword)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub DeleteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' CUShort narrows the value before Int16ToByte turns it into 2 bytes, so lDeadline must fit in
    ''' 0 to 65535.
    ''' </summary>
    Public Function WriteEquptDeadline(ByVal lDeadline As Int64) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteEquptDeadline
        CreateFrame(1, 3, 0, 2, ModTool.Int16ToByte(CUShort(lDeadline)))
        Return True
    End Function
    Public Sub WriteEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function ReadEquptDeadline() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptDeadline
        CreateFrame(1, 3, 1)
        Return True
    End Function
    Public Sub ReadEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 3, 1, 2)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        ' The 2-byte payload is converted through ByteToInt32 and raised as a Long.
        Dim lrtn As Long = ByteToInt32(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lrtn)
    End Sub

    Public Function ReadEquptVer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        CreateFrame(1, 4, 0)
        Return True
    End Function
    Public Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' Expects exactly 8 ASCII characters that hold two version numbers, four digits each.
        oRtn.Over = CheckDataType(oData, 1, 4, 0, 8)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return

        Dim oRtnData = New Collection
        Dim sver = gASCII.GetString(oData.CmdData)
        ' IsNumeric guards the parse. Text that is not numeric gives 0 for both keys, so a
        ' successful reply always carries Software and Control.
        If IsNumeric(sver) Then
            ' Digits 1-2 and 3-4 become one number joined by a point, and digits 5-8 form the
            ' second the same way; for example, 01020304 yields Software 1.02 and Control 3.04.
            ' InvariantCulture keeps the point as the decimal separator on any machine locale.
            Dim dVer As Double = Double.Parse(Mid(sver, 1, 2) & "." & Mid(sver, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
            oRtnData.Add(dVer, "Software")
            dVer = Double.Parse(Mid(sver, 5, 2) & "." & Mid(sver, 7, 2), System.Globalization.CultureInfo.InvariantCulture)
            oRtnData.Add(dVer, "Control")
        Else
            oRtnData.Add(0, "Control")
            oRtnData.Add(0, "Software")
        End If
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' The date is formatted as 14 decimal digits, and each pair of digits is read as one hex byte,
    ''' giving 7 BCD-style bytes; the digits 45 become byte &amp;H45. The frame declares exactly
    ''' those 7 bytes.
    ''' </summary>
    Public Function SetCreateTime(ByVal oDate As Date) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetCreateTime
        Dim bPar = HexToByte(Format(oDate, "yyyyMMddHHmmss"))
        CreateFrame(1, 4, 3, 7, bPar)
        Return True
    End Function
    Public Sub SetCreateTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetCreateTime() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCreateTime
        CreateFrame(1, 4, 2)
        Return True
    End Function
    Public Sub GetCreateTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 4, 2, 7)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return

        ' Reverses the SetCreateTime encoding. The 7 bytes become 14 hex characters, which are
        ' sliced into a 4-digit year, then month, day, hour, minute and second.
        Dim sTime = ByteToHex(oData.CmdData)
        Dim yy = sTime.Substring(0, 4)
        Dim mm = sTime.Substring(4, 2)
        Dim dd = sTime.Substring(6, 2)
        Dim hh = sTime.Substring(8, 2)
        Dim ii = sTime.Substring(10, 2)
        Dim ss = sTime.Substring(12, 2)
        Dim oTime As Date = Date.MinValue
        ' A nibble above 9 makes CInt fail, and an impossible field such as month 13 makes the
        ' Date constructor throw. In either case the raised value is Date.MinValue rather than an
        ' exception.
        Try
            oTime = New Date(CInt(yy), CInt(mm), CInt(dd), CInt(hh), CInt(ii), CInt(ss))
        Catch ex As Exception
            oTime = Date.MinValue
        End Try
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTime)
    End Sub
#End Region  ' 运行状态

#Region " 网络设置 "
    Public Function GetTCPInfo(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPInfo
        CreateFrame(1, 5, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub GetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' The reply must be exactly 135 bytes, the block that TCPInfo.SetByte parses.
        ' SearchEquptOnNetNum_Return accepts the same 135-byte block after a serial number.
        oRtn.Over = CheckDataType(oData, 1, 5, 0, 135)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return

        Dim oTCP = New TCPInfo
        oTCP.SetByte(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTCP)
    End Sub

    ''' <summary>
    ''' The payload length is taken from whatever GetByte_IPInfo returns, so the frame follows
    ''' TCPInfo's layout rather than a size fixed here.
    ''' </summary>
    Public Function SetTCPInfo(ByVal oTCP As TCPInfo, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPInfo
        Dim bIPInfo = oTCP.GetByte_IPInfo
        CreateFrame(1, 5, 1, bIPInfo.Length, bIPInfo)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' The frame declares a 6-byte payload, so MACToByte has to produce 6 bytes for the frame to be
    ''' consistent.
    ''' </summary>
    Public Function SetTCPMAC(ByVal sMAC As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPMAC
        Dim bMAC = TCPInfo.MACToByte(sMAC)
        CreateFrame(1, 5, 2, 6, bMAC)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetTCPMAC_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Same approach as SetTCPInfo, but it sends the server part of TCPInfo with parameter 3 of
    ''' index 5.
    ''' </summary>
    Public Function SetTCPServer(ByVal oTCP As TCPInfo, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPServer
        Dim bIPInfo = oTCP.GetByte_ServerInfo
        CreateFrame(1, 5, 3, bIPInfo.Length, bIPInfo)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetTCPServer_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 网络设置

#Region " 记录模式 "
    ''' <summary>
    ''' The reply is a single byte, raised as a raw Byte with no interpretation.
    ''' </summary>
    Public Function ReadRecordMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordMode
        CreateFrame(1, 6, 0)
        Return True
    End Function
    Public Sub ReadRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 6, 0, 1)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    ''' <summary>
    ''' Wraps the mode in a 1-byte payload under index 6, parameter 1, which is the write
    ''' counterpart of ReadRecordMode.
    ''' </summary>
    Public Function WriteRecordMode(ByVal lMode As Byte) As Boolean
        Dim bData(0) As Byte
        bData(0) = lMode
        mCommandCode = ConnectMain.eCommandCode.cmdWriteRecordMode
        CreateFrame(1, 6, 1, 1, bData)
        Return True
    End Function
    Public Sub WriteRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 记录模式

#Region " 系统状态 "
    Public Function GetState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetState
        CreateFrame(1, 7, 0)
        Return True
    End Function
    Public Sub GetState_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' Needs exactly 36 bytes. Bytes 0 to 34 are decoded below and byte 35 is not read.
        oRtn.Over = CheckDataType(oData, 1, 7, 0, 36)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return

        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        Dim lrtn As Integer
        ' Layout: bytes 0-1 are Voltage, byte 2 (CPU) and byte 3 (Temperature) are signed, bytes
        ' 4-5, 6-7 and 8-9 are three 16-bit counters, bytes 10-15 are StartTime, byte 16 is
        ' People, and bytes 17-22 are PeopleEnterTime.
        lrtn = ByteToInt16(bPar, 0)
        oRtnData.Add(lrtn, "Voltage")
        lrtn = ByteToSByte(bPar(2))
        oRtnData.Add(lrtn, "CPU")
        lrtn = ByteToSByte(bPar(3))
        oRtnData.Add(lrtn, "Temperature")
        lrtn = ByteToInt16(bPar, 4)
        oRtnData.Add(lrtn, "PowerCount")
        lrtn = ByteToInt16(bPar, 6)
        oRtnData.Add(lrtn, "RestartCount")
        lrtn = ByteToInt16(bPar, 8)
        oRtnData.Add(lrtn, "ButtonRestartCount")

        ' Each time field is a 6-byte slice copied out and decoded by ModDefine.ByteToDateTime.
        Dim oTime = ModDefine.ByteToDateTime(ModTool.copyOfRange(bPar, 10, 6))
        oRtnData.Add(oTime, "StartTime")
        oRtnData.Add(bPar(16), "People")
        oTime = ModDefine.ByteToDateTime(ModTool.copyOfRange(bPar, 17, 6))
        oRtnData.Add(oTime, "PeopleEnterTime")

        ' BitArray numbers its bits from the least significant bit of its first byte, so StateList
        ' bit 0 is bit 0 of byte 23.
        Dim bitArray = New BitArray(New Byte() {bPar(23)})
        oRtnData.Add(bitArray, "StateList")
        bitArray = New BitArray(New Byte() {bPar(24)})
        oRtnData.Add(bitArray, "RelayList")
        ' Two-byte fields are passed higher index first. For InputList, bits 0-7 come from byte 26
        ' and bits 8-15 from byte 25, which treats byte 25 as the high byte. AlarmList reads bytes
        ' 27-28 the same way.
        bitArray = New BitArray(New Byte() {bPar(26), bPar(25)})
        oRtnData.Add(bitArray, "InputList")
        bitArray = New BitArray(New Byte() {bPar(28), bPar(27)})
        oRtnData.Add(bitArray, "AlarmList")

        ' Bytes 29-34 hold the device clock.
        oTime = ModDefine.ByteToDateTime(ModTool.copyOfRange(bPar, 29, 6))
        oRtnData.Add(oTime, "Clock")

        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Watch on and off share index 8 and differ only in parameter (0 to begin, 1 to close). Both
    ''' can be broadcast.
    ''' </summary>
    Public Function BeginWatch(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch
        CreateFrame(1, 8, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub BeginWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function CloseWatch(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch
        CreateFrame(1, 8, 1)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub CloseWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 系统状态

#Region " LED设置 "
    Public Function GetLEDInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetLEDInfo
        CreateFrame(1, 9, 0)
        Return True
    End Function
    Public Sub GetLEDInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 9, 0, 2)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return

        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        ' Use is True only for the value 1. ByteData is a cloned array, so changes made to it do
        ' not reach the reply buffer.
        oRtnData.Add(bPar(0) = 1, "Use")
        oRtnData.Add(bPar(1), "Num")
        oRtnData.Add(bPar.Clone, "ByteData")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' bData(0) stays 0 when bUse is False because a new byte array starts zeroed.
    ''' </summary>
    Public Function SetLEDInfo(ByVal bUse As Boolean, ByVal iNum As Byte) As Boolean
        Dim bData(1) As Byte
        mCommandCode = ConnectMain.eCommandCode.cmdSetLEDInfo
        If bUse Then bData(0) = 1
        bData(1) = iNum
        CreateFrame(1, 9, 1, bData.Length, bData)
        Return True
    End Function
    Public Sub SetLEDInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Asks for the text stored in slot iNum with a 1-byte payload.
    ''' </summary>
    Public Function GetLEDText(ByVal iNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetLEDText
        CreateFrame(1, 9, 2, 1, New Byte() {iNum})
        Return True
    End Function
    Public Sub GetLEDText_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' No length is passed to CheckDataType, so any reply length is accepted, since the text
        ' size varies.
        oRtn.Over = CheckDataType(oData, 1, 9, 2)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        oRtnData.Add(bPar(0), "Num")
        ' A length byte of 255 is treated as no text.
        If bPar(1) = 255 Then bPar(1) = 0
        oRtnData.Add(bPar(1), "Len")
        ' TextBuf is added only when the length is above zero, so callers must check for the key
        ' before reading it. A length of 5 copies bytes 2 to 6.
        If bPar(1) > 0 Then oRtnData.Add(ModTool.copyOfRange(bPar, 2, bPar(1)), "TextBuf")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Payload layout: slot number, text length, then the text bytes. This is the same layout
    ''' GetLEDText_Return reads back.
    ''' </summary>
    Public Function SetLEDText(ByVal iNum As Byte, ByVal iTextBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetLEDText
        Dim oList As New List(Of Byte)
        ' 255 is the largest payload: slot byte, length byte and up to 253 text bytes.
        oList.Capacity = 255
        oList.Add(iNum)
        ' Both Nothing and a single zero byte mean "clear the text", so only the slot and a zero
        ' length are sent.
        If iTextBuf Is Nothing Then
            oList.Add(0)
        Else
            If iTextBuf.Length = 1 AndAlso iTextBuf(0) = 0 Then
                oList.Add(0)
            Else
                ' Text longer than 253 bytes is cut so the payload never exceeds 255. For example,
                ' 300 bytes of text give a length byte of 253 and a 255-byte frame.
                If iTextBuf.Length > 253 Then iTextBuf = ModTool.copyOfRange(iTextBuf, 0, 253)
                oList.Add(iTextBuf.Length)
                oList.AddRange(iTextBuf)
            End If
        End If
        CreateFrame(1, 9, 3, oList.Count, oList.ToArray)
        Return True
    End Function
    Public Sub SetLEDText_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' LED设置

#Region " 语音配置 "
    Public Function GetVoiceInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetVoiceInfo
        CreateFrame(1, 10, 0)
        Return True
    End Function
    Public Sub GetVoiceInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, 0, 32)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim bPar() As Byte = oData.CmdData
        ' The 32 bytes are reversed before the BitArray is built, so bit 0 is the least
        ' significant bit of the last byte received. The 256 flags count upward from the end of
        ' the payload.
        Array.Reverse(bPar)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, New BitArray(bPar))
    End Sub

    ''' <summary>
    ''' Inverse of GetVoiceInfo_Return: the flags are packed into 32 bytes from bit 0 upward and
    ''' then reversed, so an array read from the device can be written back unchanged. CopyTo needs
    ''' the BitArray to hold at most 256 bits; fewer bits leave the remaining flags at zero.
    ''' </summary>
    Public Function SetVoiceInfo(ByVal bONOFF As BitArray) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetVoiceInfo
        Dim bData(31) As Byte
        bONOFF.CopyTo(bData, 0)
        Array.Reverse(bData)
        CreateFrame(1, 10, 1, 32, bData)
        Return True
    End Function
    Public Sub SetVoiceInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 语音配置

#Region " 监测设置 "
    Public Function GetBlacklist() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetBlacklist
        CreateFrame(1, 11, 0)
        Return True
    End Function
    Public Sub GetBlacklist_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' The reply is a single byte; only the value 1 is reported as True.
        oRtn.Over = CheckDataType(oData, 1, 11, 0, 1)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0) = 1)
    End Sub

    Public Function SetBlacklist(ByVal bUse As Boolean) As Boolean
        Dim bData(0) As Byte
        mCommandCode = ConnectMain.eCommandCode.cmdSetBlacklist
        If bUse Then bData(0) = 1
        CreateFrame(1, 11, 1, 1, bData)
        Return True
    End Function
    Public Sub SetBlacklist_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetOccupyAlarm() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetOccupyAlarm
        CreateFrame(1, 11, 2)
        Return True
    End Function
    ''' <summary>
    ''' The 4 bytes are: an enable flag (True only for 1), a 16-bit time in bytes 1-2, and the door
    ''' value in byte 3, which is returned as a raw byte.
    ''' </summary>
    Public Sub GetOccupyAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 11, 2, 4)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return

        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        Dim lrtn As Boolean
        Dim lTime As UInt16
        lrtn = bPar(0) = 1
        oRtnData.Add(lrtn, "AlarmUse")
        lTime = ByteToInt16(bPar, 1)
        oRtnData.Add(lTime, "Time")
        oRtnData.Add(bPar(3), "OpenDoor")
        oRtnData.Add(bPar.Clone, "ByteData")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Mirrors the reply layout, with the time bytes taken in Int16ToByte order. Flags that are
    ''' False stay 0 because the array starts zeroed.
    ''' </summary>
    Public Function SetOccupyAlarm(ByVal bUse As Boolean, ByVal iTime As UInt16, ByVal bOpenDoor As Boolean) As Boolean
        Dim bData(3) As Byte
        mCommandCode = ConnectMain.eCommandCode.cmdSetOccupyAlarm
        If bUse Then bData(0) = 1
        Dim iTimeByte() As Byte = ModTool.Int16ToByte(iTime)
        bData(1) = iTimeByte(0)
        bData(2) = iTimeByte(1)
        If bOpenDoor Then bData(3) = 1
        CreateFrame(1, 11, 3, 4, bData)
        Return True
    End Function
    Public Sub SetOccupyAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetCPUCriticalValue() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCPUCriticalValue
        CreateFrame(1, 11, 4)
        Return True
    End Function
    ''' <summary>
    ''' Both thresholds are decoded with ByteToSByte, so they are signed values. SetCPUCriticalValue
    ''' encodes them back with SBytetobyte.
    ''' </summary>
    Public Sub GetCPUCriticalValue_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 11, 4, 2)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        oRtnData.Add(ByteToSByte(bPar(0)), "high")
        oRtnData.Add(ByteToSByte(bPar(1)), "low")
        oRtnData.Add(bPar.Clone, "ByteData")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Two signed thresholds, high then low, sent as 2 bytes under parameter 5.
    ''' </summary>
    Public Function SetCPUCriticalValue(ByVal ihigh As SByte, ByVal ilow As SByte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetCPUCriticalValue
        Dim bTemp(1) As Byte
        bTemp(0) = ModTool.SBytetobyte(ihigh)
        bTemp(1) = ModTool.SBytetobyte(ilow)
        CreateFrame(1, 11, 5, 2, bTemp)
        Return True
    End Function
    Public Sub SetCPUCriticalValue_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Same two-signed-byte layout as the CPU thresholds, using parameters 6 and 7.
    ''' </summary>
    Public Function GetAirCriticalValue() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetAirCriticalValue
        CreateFrame(1, 11, 6)
        Return True
    End Function
    Public Sub GetAirCriticalValue_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 11, 6, 2)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        oRtnData.Add(ByteToSByte(bPar(0)), "high")
        oRtnData.Add(ByteToSByte(bPar(1)), "low")
        oRtnData.Add(bPar.Clone, "ByteData")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    Public Function SetAirCriticalValue(ByVal ihigh As SByte, ByVal ilow As SByte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetAirCriticalValue
        Dim btemp(1) As Byte
        btemp(0) = SBytetobyte(ihigh)
        btemp(1) = SBytetobyte(ilow)
        CreateFrame(1, 11, 7, 2, btemp)
        Return True
    End Function
    Public Sub SetAirCriticalValue_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetVoltageCriticalValue() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetVoltageCriticalValue
        CreateFrame(1, 11, 8)
        Return True
    End Function
    ''' <summary>
    ''' Four bytes: a 16-bit high threshold in bytes 0-1 and a 16-bit low threshold in bytes 2-3.
    ''' </summary>
    Public Sub GetVoltageCriticalValue_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 11, 8, 4)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        oRtnData.Add(ByteToInt16(bPar), "high")
        oRtnData.Add(ByteToInt16(bPar, 2), "low")
        oRtnData.Add(bPar.Clone, "ByteData")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Array.Copy with a length of 2 takes the first two bytes of each conversion, placing high in
    ''' bytes 0-1 and low in bytes 2-3.
    ''' </summary>
    Public Function SetVoltageCriticalValue(ByVal ihigh As UInt16, ByVal ilow As UInt16) As Boolean
        Dim bData(3) As Byte
        mCommandCode = ConnectMain.eCommandCode.cmdSetVoltageCriticalValue
        Array.Copy(Int16ToByte(ihigh), bData, 2)
        Array.Copy(Int16ToByte(ilow), 0, bData, 2, 2)
        CreateFrame(1, 11, 9, 4, bData)
        Return True
    End Function
    Public Sub SetVoltageCriticalValue_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Packs up to 16 alarm flags into two bytes and reverses them, so flags 8-15 go first. This is
    ''' the same order GetState_Return uses to read AlarmList. bAlarmFlg must hold at most 16 bits.
    ''' </summary>
    Public Function CloseAlarm(ByVal bPorts As BitArray, ByVal bAlarmFlg As BitArray) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseAlarm
        Dim bPar(1) As Byte
        bAlarmFlg.CopyTo(bPar, 0)
        Array.Reverse(bPar)
        CreateFrame(1, 12, 0, 2, bPar)
        Return True
    End Function
    Public Sub CloseAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 监测设置

#Region " 工作模式 "
    Public Function SetWorkType(ByVal iType As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetWorkType
        CreateFrame(1, 14, 0, 1, New Byte() {iType})
        Return True
    End Function
    Public Sub SetWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function SetBusinessType(ByVal iType As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetBusinessType
        CreateFrame(1, 14, 1, 1, New Byte() {iType})
        Return True
    End Function
    Public Sub SetBusinessType_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Reads use parameter &amp;H82 while SetConstantTemperature writes with 2, so the read code is
    ''' the write code plus &amp;H80. GetCheckTumble pairs &amp;H83 with 3 in the same way.
    ''' </summary>
    Public Function GetConstantTemperature() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetConstantTemperature
        CreateFrame(1, 14, &H82)
        Return True
    End Function
    Public Sub GetConstantTemperature_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 14, &H82, 1)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        ' Only a byte value of 1 is reported as enabled.
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0) = 1)
    End Sub

    Public Function SetConstantTemperature(ByVal bUse As Boolean) As Boolean
        Dim bData(0) As Byte
        mCommandCode = ConnectMain.eCommandCode.cmdSetConstantTemperature
        If bUse Then bData(0) = 1
        CreateFrame(1, 14, 2, 1, bData)
        Return True
    End Function
    Public Sub SetConstantTemperature_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function GetCheckTumble() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCheckTumble
        CreateFrame(1, 14, &H83)
        Return True
    End Function
    Public Sub GetCheckTumble_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 14, &H83, 3)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        oRtnData.Add(bPar(0) = 1, "Use")
        ' BeginAlarmTime is the 16-bit value in bytes 1-2 of the 3-byte reply.
        oRtnData.Add(ByteToInt16(bPar, 1), "BeginAlarmTime")
        oRtnData.Add(bPar, "Bytes")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Builds a 3-byte payload from an enable flag and a 16-bit time, in the layout
    ''' GetCheckTumble_Return reads. The list capacity of 3 matches the fixed frame length.
    ''' </summary>
    Public Function SetCheckTumble(ByVal bUse As Boolean, ByVal iBeginAlarmTime As UInt16) As Boolean
        Dim oList As New List(Of Byte)(3)
        oList.Add(IIf(bUse, 1, 0))
        oList.AddRange(ModTool.Int16ToByte(iBeginAlarmTime))

        mCommandCode = ConnectMain.eCommandCode.cmdSetCheckTumble
        If bUse Then oList(0) = 1
        CreateFrame(1, 14, 3, 3, oList.ToArray())
        Return True
    End Function
    Public Sub SetCheckTumble_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 工作模式

#Region " 调试工具 "
    ''' <summary>
    ''' Type 1, index 32, with no payload and no broadcast option.
    ''' </summary>
    Public Function IniEqupt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        CreateFrame(1, 32, 0)
        Return True
    End Function
    Public Sub IniEqupt_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' As in WriteEquptDeadline, the number is narrowed with CUShort, so it must fit in 0 to 65535.
    ''' It is sent under index 254 with parameter 0.
    ''' </summary>
    Public Function SearchEquptOnNetNum(ByVal lNetNum As Int64, ByVal bBroadcast As Boolean) As Boolean
        Dim bPar = ModTool.Int16ToByte(CUShort(lNetNum))
        mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
        CreateFrame(1, 254, 0, 2, bPar)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SearchEquptOnNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' Over is always left False in this handler, so a reply never ends the command here. Each
        ' matching reply raises its own result.
        oRtn.Over = False
        ' Matched on the raw reply type 49 rather than through CheckDataType, so any payload
        ' length is accepted.
        If oData.CmdType = 49 And oData.CmdIndex = 254 And oData.CmdPar = 0 Then
            Dim orData = New Collection
            Dim bPar() As Byte = oData.CmdData
            ' SNByte and SN come from oRtn rather than from the payload. DataSN and DataSNByte
            ' come from the first 16 payload bytes, decoded with gEncDefault instead of gASCII.
            orData.Add(oRtn.SNByte, "SNByte")
            orData.Add(oRtn.SN, "SN")
            Dim bSN() As Byte = ModTool.copyOfRange(bPar, 0, 16)
            orData.Add(gEncDefault.GetString(bSN), "DataSN")
            orData.Add(bSN, "DataSNByte")
            ' Only a 151-byte payload, made of 16 SN bytes plus a 135-byte block, also carries TCP
            ' settings. Any other length omits the TCP key.
            If bPar.Length = 151 Then
                bSN = ModTool.copyOfRange(bPar, 16, 135)
                Dim oTCP = New TCPInfo
                oTCP.SetByte(bSN)
                orData.Add(oTCP, "TCP")
            End If
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, orData)
        End If
    End Sub

    ''' <summary>
    ''' Same 2-byte narrowed number as SearchEquptOnNetNum, but sent with parameter 1 so the device
    ''' stores it.
    ''' </summary>
    Public Function SetEquptNetNum(ByVal lNetNum As Int64, ByVal bBroadcast As Boolean) As Boolean
        Dim bPar = ModTool.Int16ToByte(CUShort(lNetNum))
        mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
        CreateFrame(1, 254, 1, 2, bPar)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Sub SetEquptNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Fills a fixed 30-byte buffer. Shorter hex input is padded with zeros and longer input is cut
    ''' to its first 30 bytes; for example, 0A0B gives bytes &amp;H0A and &amp;H0B followed by 28
    ''' zeros.
    ''' </summary>
    Public Function WriteMemory(ByVal sHex As String) As Boolean
        Dim bPar(29) As Byte
        Dim bCopy = ModTool.HexToByte(sHex)
        Dim lLen As Integer
        If 30 > bCopy.Length Then lLen = bCopy.Length Else lLen = 30
        Array.Copy(bCopy, bPar, lLen)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteMemory
        CreateFrame(1, 240, 0, 30, bPar)
        Return True
    End Function
    Public Sub WriteMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function ReadMemory() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadMemory
        CreateFrame(1, 240, 1)
        Return True
    End Function
    Public Sub ReadMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' The 30-byte reply is raised as the raw byte array with no parsing.
        oRtn.Over = CheckDataType(oData, 1, 240, 1, 30)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
    End Sub

#End Region  ' 调试工具

#Region " 校时管理 "
    ''' <summary>
    ''' Clock commands use frame type 2. Reading sends no payload and expects 7 bytes back.
    ''' </summary>
    Public Function ReadTime() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadTime
        CreateFrame(2, 1, 0)
        Return True
    End Function
    ''' <summary>
    ''' The 7 bytes are decoded by ModDefine.ByteToDateTime and raised as the result.
    ''' </summary>
    Public Sub ReadTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 2, 1, 0, 7)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim bPar() As Byte = oData.CmdData
        Dim lrtn = ModDefine.ByteToDateTime(bPar)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lrtn)
    End Sub

    ''' <summary>
    ''' Takes the PC clock at build time through GetBCDTime and sends it as 7 bytes. The frame may
    ''' be broadcast.
    ''' </summary>
    Public Function WriteTime(ByVal bBroadcast As Boolean) As Boolean
        Dim bPar() As Byte = ModDefine.GetBCDTime()
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTime
        CreateFrame(2, 2, 0, 7, bPar)
        mBroadcast = bBroadcast
        Return True
    End Function
    ''' <summary>
    ''' Overwrites the payload of the packet at mActivityPacketIndex with the current BCD time. As a
    ''' result, a queued time frame carries the clock at the moment of this call rather than at the
    ''' moment it was built.
    ''' </summary>
    Protected Overrides Sub UpdateWriteCmdTimeData()
        mPacketDataList(mActivityPacketIndex).CmdData = ModDefine.GetBCDTime(Now)
    End Sub
    Public Sub WriteTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Uses the same frame (2, 2, 0) as WriteTime, but with the caller's date and without a
    ''' broadcast flag.
    ''' </summary>
    Public Function WriteTimeDefine(ByVal oDate As Date) As Boolean
        Dim bPar() As Byte = ModDefine.GetBCDTime(oDate)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeDefine
        CreateFrame(2, 2, 0, 7, bPar)
        Return True
    End Function
    Public Sub WriteTimeDefine_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function ReadAutoTimeRepair() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadAutoTimeRepair
        CreateFrame(2, 3, 0)
        Return True
    End Function
    Public Sub ReadAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 2, 3, 0, 2)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim bPar() As Byte = oData.CmdData
        Dim oRtnData = New Collection
        oRtnData.Add(bPar(0), "AutoRepair")
        oRtnData.Add(bPar(1), "RepairTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Each Integer is narrowed to a byte on assignment, so both values must lie in 0 to 255.
    ''' </summary>
    Public Function WriteAutoTimeRepair(ByVal iAutoRepair As Integer, ByVal iRepairTime As Integer) As Boolean
        Dim bPar(1) As Byte
        bPar(0) = iAutoRepair
        bPar(1) = iRepairTime
        mCommandCode = ConnectMain.eCommandCode.cmdWriteAutoTimeRepair
        CreateFrame(2, 3, 1, 2, bPar)
        Return True
    End Function
    Public Sub WriteAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 校时管理

#Region " 感应器组 "
    ''' <summary>
    ''' Reader settings use frame type 3. The reply is one byte, raised unchanged.
    ''' </summary>
    Public Function GetReaderInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInfo
        CreateFrame(3, 1, 0)
        Return True
    End Function
    Public Sub GetReaderInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 1, 0, 1)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub

    Public Function SetReaderInfo(ByVal iReadType As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInfo
        CreateFrame(3, 1, 1, 1, New Byte() {iReadType})
        Return True
    End Function
    Public Sub SetReaderInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 感应器组

#Region " 继电器组 "
    ''' <summary>
    ''' The port byte selects the relay. The 4-byte reply echoes the port, then gives the relay type
    ''' and a 16-bit hold time.
    ''' </summary>
    Public Function GetRelayInfo(ByVal iPort As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayInfo
        CreateFrame(3, 2, 0, 1, New Byte() {iPort})
        Return True
    End Function
    Public Sub GetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' ByteData keeps a copy of the whole reply next to the decoded Port, RelayType and
        ' HoldTime.
        oRtn.Over = CheckDataType(oData, 3, 2, 0, 4)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        oRtnData.Add(bPar.Clone, "ByteData")
        oRtnData.Add(bPar(0), "Port")
        oRtnData.Add(bPar(1), "RelayType")
        Dim lrtn As Integer
        lrtn = ByteToInt16(bPar, 2)
        oRtnData.Add(lrtn, "HoldTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Payload mirrors GetRelayInfo's reply: port, type, then the hold time in Int16ToByte order.
    ''' </summary>
    Public Function SetRelayInfo(ByVal iPort As Byte, ByVal iRelayType As Byte, ByVal iHoldTime As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayInfo
        Dim bPar(3) As Byte
        bPar(0) = iPort
        bPar(1) = iRelayType
        Dim iTimeByte() As Byte = ModTool.Int16ToByte(iHoldTime)
        bPar(2) = iTimeByte(0)
        bPar(3) = iTimeByte(1)
        CreateFrame(3, 2, 1, 4, bPar)
        Return True
    End Function
    Public Sub SetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' The port array is passed with a declared payload length of 1.
    ''' </summary>
    Public Function OpenRelay(ByVal iPort() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        CreateFrame(3, 3, 0, 1, iPort)
        Return True
    End Function
    Public Sub OpenRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Overload with parameter &amp;H80 and a two-byte payload: the count first, then the first
    ''' port. It uses the same cmdOpenRelay code as the single-port form.
    ''' </summary>
    Public Function OpenRelay(ByVal iPort() As Byte, ByVal iNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        CreateFrame(3, 3, &H80, 2, New Byte() {iNum, iPort(0)})
        Return True
    End Function

    ''' <summary>
    ''' Close and hold follow OpenRelay on index 3, with parameters 1 and 2.
    ''' </summary>
    Public Function CloseRelay(ByVal iPort() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseRelay
        CreateFrame(3, 3, 1, 1, iPort)
        Return True
    End Function
    Public Sub CloseRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function HoldRelay(ByVal iPort() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdHoldRelay
        CreateFrame(3, 3, 2, 1, iPort)
        Return True
    End Function
    Public Sub HoldRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Lock and unlock use index 4 with parameters 0 and 1, and no payload.
    ''' </summary>
    Public Function LockRelay(ByVal iPort() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdLockRelay
        CreateFrame(3, 4, 0)
        Return True
    End Function
    Public Sub LockRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function UnlockRelay(ByVal iPort() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdUnlockRelay
        CreateFrame(3, 4, 1)
        Return True
    End Function
    Public Sub UnlockRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' CByte requires iRelay to lie in 0 to 255.
    ''' </summary>
    Public Function GetExtendRelayInfo(ByVal iRelay As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetExtendRelayInfo
        CreateFrame(3, 5, 0, 1, New Byte() {CByte(iRelay)})
        Return True
    End Function
    Public Sub GetExtendRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 5, 0, 8)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        ' ByteData is cloned before the loop below converts bytes 2-7 in place, so it keeps the
        ' raw BCD values.
        oRtnData.Add(bPar.Clone, "ByteData")
        oRtnData.Add(bPar(0), "Relay")
        oRtnData.Add(bPar(1), "Type")
        Dim lrtn As Date
        ' Bytes 2-4 hold the begin hour, minute and second, and bytes 5-7 the end ones, all in
        ' BCD.
        For i As Integer = 2 To 7
            bPar(i) = BCDToByte(bPar(i))
        Next i
        ' If TimeSerial throws for these values, Date.MinValue is stored instead of letting the
        ' exception escape.
        Try
            lrtn = TimeSerial(bPar(2), bPar(3), bPar(4))
        Catch ex As Exception
            lrtn = Date.MinValue
        End Try
        oRtnData.Add(lrtn, "BeginTime")
        Try
            lrtn = TimeSerial(bPar(5), bPar(6), bPar(7))
        Catch ex As Exception
            lrtn = Date.MinValue
        End Try
        oRtnData.Add(lrtn, "EndTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Only the time of day of each Date is used. The six fields are converted with ByteToBCDNUM,
    ''' matching the BCDToByte step in GetExtendRelayInfo_Return.
    ''' </summary>
    Public Function SetExtendRelayInfo(ByVal iRelay As Byte, ByVal iType As Byte, ByVal oBeginTime As Date, ByVal oEndTime As Date) As Boolean
        Dim bData(7) As Byte
        mCommandCode = ConnectMain.eCommandCode.cmdSetExtendRelayInfo
        bData(0) = iRelay
        bData(1) = iType
        bData(2) = oBeginTime.Hour
        bData(3) = oBeginTime.Minute
        bData(4) = oBeginTime.Second
        bData(5) = oEndTime.Hour
        bData(6) = oEndTime.Minute
        bData(7) = oEndTime.Second
        For i As Integer = 2 To 7
            bData(i) = ByteToBCDNUM(bData(i))
        Next i
        CreateFrame(3, 5, 1, 8, bData)
        Return True
    End Function
    Public Sub SetExtendRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region  ' 继电器组

#Region " 卡片维护 "
    Public Function ReadCardInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadCardInfo
        CreateFrame(7, 1, 0)
        Return True
    End Function
    Public Sub ReadCardInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' Card storage figures: MaxCount in bytes 0-1 and NowCount in bytes 2-3. GetCardList reads
        ' the same reply to learn how many cards to expect.
        oRtn.Over = CheckDataType(oData, 7, 1, 0, 4)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        oRtnData.Add(ByteToInt16(bPar, 0), "MaxCount")
        oRtnData.Add(ByteToInt16(bPar, 2), "NowCount")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    Public Function ClearCard() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearCard
        CreateFrame(7, 2, 0)
        Return True
    End Function
    Public Sub ClearCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Starts a two-phase download. The first frame reuses the card-info request so the card count
    ''' is known first. mProgressMaxCount starts at 2 and is widened once the count arrives.
    ''' </summary>
    Public Function GetCardList() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardList
        mProgressMaxCount = 2
        CreateFrame(7, 1, 0)
        Return True
    End Function
    Public Sub GetCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' mProgressValue of 1 marks the reply to the card-info request. Later replies are either
        ' card chunks or the end packet.
        If mProgressValue = 1 Then
            If CheckDataType(oData, 7, 1, 0, 4) Then
                Dim bPar() As Byte = oData.CmdData
                Dim lrtn As Integer
                lrtn = ByteToInt16(bPar, 2)
                ' With no stored cards, the command ends at once and raises uploadCount 0 with an
                ' empty list.
                If lrtn = 0 Then
                    oRtn.Over = True
                    mOver = oRtn.Over
                    Dim oRtnData = New Collection
                    oRtnData.Add(0, "uploadCount")
                    oRtnData.Add(New List(Of Card), "CardList")
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
                Else
                    ' Progress then spans NowCount cards plus two steps; 25 cards give 27. The (7,
                    ' 3, 0) request is queued, CommandNex moves to it, and SendNew asks for it to
                    ' be sent.
                    mProgressMaxCount = lrtn + 2
                    CreateFrame(7, 3, 0)
                    CommandNex()
                    oRtn.SendNew = True
                    ProgressAdd(oEvents)
                End If
            End If
            Return
        End If
        ' The 2-byte end packet (7, 3, 255) closes the download. Its value is reported as
        ' uploadCount, and the chunks gathered in mDatabuf are parsed.
        If CheckDataType(oData, 7, 3, 255, 2) Then
            Dim lrtn As Integer
            Dim bPar() As Byte = oData.CmdData
            lrtn = ByteToInt32(bPar)
            Dim oRtnData = New Collection
            oRtnData.Add(lrtn, "uploadCount")
            Dim oCardList = New List(Of Card)
            Dim oCards As SafeHouseCard()
            Dim do_Output As Integer = 2
            Dim cardLen As Integer = 17
            Dim CardCount As Integer = 0
            For i As Integer = 0 To mDatabuf.Count - 1
                bPar = mDatabuf(i)
                ' Each chunk starts with a 2-byte card count, followed by 17-byte card records
                ' from offset 2.
                lrtn = ByteToInt32(bPar, 0, 2)
                do_Output = 2
                ReDim oCards(lrtn - 1)
                CardCount = 0
                For ic As Integer = 0 To lrtn - 1
                    ' A chunk holding fewer bytes than its count claims stops early, and the array
                    ' is trimmed to the cards read. With a count of 3 and 40 bytes, two cards fit,
                    ' ending at offsets 19 and 36, while the third would need 53 bytes.
                    If bPar.Length < do_Output + cardLen Then Exit For
                    oCards(ic) = New SafeHouseCard()
                    oCards(ic).SetBytes(ModTool.copyOfRange(bPar, do_Output, cardLen))
                    CardCount += 1
                    do_Output += cardLen
                Next ic
                If oCards.Length > CardCount Then ReDim Preserve oCards(CardCount - 1)
                oCardList.AddRange(oCards)
            Next i
            oRtnData.Add(oCardList, "CardList")
            oRtn.Over = True
            mOver = oRtn.Over
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
        ElseIf oData.CmdType = 55 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
            Dim bPar() As Byte = oData.CmdData
            Dim iNum As Integer = ModTool.ByteToInt16(bPar, 0)
            mDatabuf.Add(oData.CmdData)
            Me.ProgressAdd(oEvents, iNum)
            mSendTime = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' Splits the list into frames of up to 10 cards. Each frame is a count byte followed by
    ''' 17-byte records from SafeHouseCard.GetBytes. Every item must be a SafeHouseCard, or CType
    ''' throws.
    ''' </summary>
    Public Function WriteCardList(ByVal oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteCardList
        mParValue = oCardList
        Dim ComuByte As Integer = 10
        Dim SccCardLen As Integer = 17
        Dim CardCount As Integer = 0
        Dim Do_Input As Integer = 0
        ' An upper bound of 170 gives 171 bytes: one count byte plus ten 17-byte records.
        Dim iList(ComuByte * SccCardLen) As Byte
        Array.Clear(iList, 0, iList.Length)
        Do_Input = 1
        For i As Integer = 0 To oCardList.Count - 1
            Dim oCard As SafeHouseCard
            oCard = CType(oCardList(i), SafeHouseCard)
            Array.Copy(oCard.GetBytes, 0, iList, Do_Input, SccCardLen)
            Do_Input = Do_Input + SccCardLen
            CardCount = CardCount + 1
            ' A full batch is sent at its full 171 bytes and the buffer is reset. A trailing
            ' partial batch is trimmed to 1 + count × 17 bytes, so 23 cards give frames of 171,
            ' 171 and 52 bytes. A count that is a multiple of 10 ends on a full batch, so no empty
            ' frame follows, and an empty list queues no frame.
            If CardCount = ComuByte Then
                iList(0) = CardCount
                CreateFrame(7, 4, 0, iList.Length, iList)
                Array.Clear(iList, 0, iList.Length)
                CardCount = 0
                Do_Input = 1
            ElseIf i + 1 = oCardList.Count Then
                iList(0) = CardCount
                Do_Input = 1 + (CardCount * SccCardLen)
                CreateFrame(7, 4, 0, Do_Input, ModTool.copyOfRange(iList, 0, Do_Input))
            End If
        Next i
        ' Progress runs over every queued packet. mDatabuf is emptied so that replies collected
        ' during this run are not mixed with older data.
        mProgressMaxCount = mPacketDataList.Count
        mDatabuf.Clear()
        Return True
    End Function
    Public Sub WriteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        Dim bOK As Boolean
        ' Two reply forms count as success: the plain acknowledgement 33, 1, 0, and a 55, 4, 255
        ' reply whose payload is kept in mDatabuf.
        If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bOK = True
        ElseIf oData.CmdType = 55 And oData.CmdIndex = 4 And oData.CmdPar = 255 Then
            mDatabuf.Add(oData.CmdData)
            bOK = True
        End If
        If bOK Then
            ' Once progress reaches the frame count, the packet list and mParValue are cleared and
            ' the kept payloads are parsed. Until then each success sends the next frame and
            ' advances progress.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                Dim oCardList As List(Of Card) = New List(Of Card)
                Dim oCards As SafeHouseCard()
                Dim do_Output As Integer = 1
                Dim cardLen As Integer = 17
                Dim bValue As Byte()
                Dim CardCount As Integer = 0
                ' Kept payloads use a 1-byte count followed by 17-byte records from offset 1,
                ' unlike the 2-byte count in GetCardList chunks. Empty payloads are skipped, and
                ' the resulting list is what the command raises.
                For i As Integer = 0 To mDatabuf.Count - 1
                    bValue = mDatabuf(i)
                    If bValue Is Nothing OrElse bValue.Length = 0 Then Continue For
                    ReDim oCards(bValue(0) - 1)
                    do_Output = 1
                    CardCount = 0
                    For ic As Integer = 0 To bValue(0) - 1
                        If bValue.Length < do_Output + cardLen Then Exit For
                        oCards(ic) = New SafeHouseCard()
                        oCards(ic).SetBytes(ModTool.copyOfRange(bValue, do_Output, cardLen))
                        CardCount += 1
                        do_Output += cardLen
                    Next ic
                    If oCards.Length > CardCount Then ReDim Preserve oCards(CardCount - 1)
                    oCardList.AddRange(oCards)
                Next i
                mDatabuf.Clear()
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCardList)
            Else
                oRtn.SendNew = True
                CommandNex()
                ProgressAdd(oEvents)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same batching as WriteCardList, except each card contributes 16 bytes from GetBytesOnCard. A
    ''' full frame is therefore 161 bytes, and 23 cards give frames of 161, 161 and 49 bytes.
    ''' </summary>
    Public Function DeleteCardList(ByVal oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteCardList
        mParValue = oCardList
        Dim ComuByte As Integer = 10
        Dim SccCardLen As Integer = 16
        Dim CardCount As Integer = 0
        Dim Do_Input As Integer = 0
        Dim iList(ComuByte * SccCardLen) As Byte
        Array.Clear(iList, 0, iList.Length)
        Do_Input = 1
        For i As Integer = 0 To oCardList.Count - 1
            Dim oCard As SafeHouseCard
            oCard = CType(oCardList(i), SafeHouseCard)
            Array.Copy(oCard.GetBytesOnCard, 0, iList, Do_Input, SccCardLen)
            Do_Input = Do_Input + SccCardLen
            CardCount = CardCount + 1
            If CardCount = ComuByte Then
                iList(0) = CardCount
                CreateFrame(7, 5, 0, iList.Length, iList)
                Array.Clear(iList, 0, iList.Length)
                CardCount = 0
                Do_Input = 1
            ElseIf i + 1 = oCardList.Count Then
                iList(0) = CardCount
                Do_Input = 1 + (CardCount * SccCardLen)
                CreateFrame(7, 5, 0, Do_Input, ModTool.copyOfRange(iList, 0, Do_Input))
            End If
        Next i
        mProgressMaxCount = mPacketDataList.Count
        mDatabuf.Clear()
        Return True
    End Function
    Public Sub DeleteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        Dim bOK As Boolean
        ' Only the 33, 1, 0 acknowledgement advances the sequence. The final one raises Nothing as
        ' the result.
        If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then bOK = True
        If bOK Then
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

#End Region  ' 卡片维护

#Region " 记录维护 "
    ''' <summary>
    ''' Turns a record code from 1 to 5 into a record object. The code selects the record type,
    ''' GetRecordLen swaps oType for the matching SafeHouseRecord class, and that class is
    ''' instantiated and fed bData. An unknown code, or a type with length 0, returns False and
    ''' leaves oRecord as it was.
    ''' </summary>
    Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
        Dim iRecordType As Record.eRecordType = GetRecordTypeOnNum(CShort(iRecordCode))
        If iRecordType = -1 Then Return False
        Dim oType = GetType(Record)
        Dim iRecordLen = GetRecordLen(iRecordType, oType)
        If iRecordLen = 0 Then Return False
        oRecord = Activator.CreateInstance(oType)
        oRecord.SetBytes(iRecordType, bData)
        Return True
    End Function

    Public Function GetRecordInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRecordInfo
        CreateFrame(8, 1, 0)
        Return True
    End Function
    Public Sub GetRecordInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' The counters reply is a fixed 80 bytes and is parsed by AnalyzeRecordInfo, the same
        ' routine ReadRecordStep1 uses.
        oRtn.Over = CheckDataType(oData, 8, 1, 0, 80)
        mOver = oRtn.Over
        If Not oRtn.Over Then Return
        Dim oRtnData = AnalyzeRecordInfo(oData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oRtnData)
    End Sub

    ''' <summary>
    ''' Splits the 80-byte block into five 16-byte entries for record numbers 1 to 5. Each entry
    ''' holds four 4-byte values: MaxCount, BeginAddr, RecordAddr and UploadAddr, stored under keys
    ''' prefixed by GetRecordModeKey.
    ''' </summary>
    Private Function AnalyzeRecordInfo(ByVal oData As DESPacketData) As Collection
        Dim oRtnData = New Collection
        Dim bPar() As Byte = oData.CmdData
        Dim lenData = 16
        Dim bytes() As Byte = New Byte(lenData - 1) {}
        Dim mNo = 0
        Dim sKey As String = String.Empty
        For iNum As Integer = 0 To 4
            Array.Copy(bPar, mNo, bytes, 0, lenData)
            mNo = mNo + lenData
            sKey = ConnectMain.GetRecordModeKey(GetRecordTypeOnNum(CShort(iNum + 1)))
            Dim maxNum As Integer = CInt(ModTool.ByteToInt32(bytes, 0, 4))
            Dim readNum = CInt(ModTool.ByteToInt32(bytes, 4, 4))
            Dim numberNow = CInt(ModTool.ByteToInt32(bytes, 8, 4))
            Dim numberUpload = CInt(ModTool.ByteToInt32(bytes, 12, 4))
            ' An upload address behind the begin address is raised to it, so NewRecord never
            ' counts records before BeginAddr. With BeginAddr 100, RecordAddr 250 and UploadAddr
            ' 80, UploadAddr becomes 100 and NewRecord is 150.
            If numberUpload < readNum Then numberUpload = readNum
            Dim mRecordNew = numberNow - numberUpload
            oRtnData.Add(maxNum, sKey & "MaxCount")
            oRtnData.Add(numberNow, sKey & "RecordAddr")
            oRtnData.Add(numberUpload, sKey & "UploadAddr")
            oRtnData.Add(readNum, sKey & "BeginAddr")
            oRtnData.Add(mRecordNew, sKey & "NewRecord")
        Next iNum
        Return oRtnData
    End Function

    Private Function GetRecordTypeOnNum(ByVal i As Short) As Record.eRecordType
        Dim iRecord(5) As Record.eRecordType
        If i >= 1 And i <= 5 Then
            iRecord(1) = Record.eRecordType.eCardRecord
            iRecord(2) = Record.eRecordType.eEventRecord
            iRecord(3) = Record.eRecordType.eDoorStateRecord
            iRecord(4) = Record.eRecordType.eAlarmRecord
            iRecord(5) = Record.eRecordType.eSystemRecord
            Return iRecord(i)
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Inverse lookup through an 11-slot table indexed by the enum value. The five known types give
    ''' 1 to 5, and other values up to 10 give 0.
    ''' </summary>
    Private Function GetRecordNumOnType(ByVal iType As Record.eRecordType) As Byte
        Dim iNum(10) As Byte
        iNum(Record.eRecordType.eCardRecord) = 1
        iNum(Record.eRecordType.eEventRecord) = 2
        iNum(Record.eRecordType.eDoorStateRecord) = 3
        iNum(Record.eRecordType.eAlarmRecord) = 4
        iNum(Record.eRecordType.eSystemRecord) = 5
        Return iNum(iType)
    End Function

    Public Function ClearAllRecord() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearAllRecord
        CreateFrame(8, 2, 0)
        Return True
    End Function
    Public Sub ClearAllRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Sends the single record-number byte for the chosen type and keeps the type in mParValue for
    ''' the reply check.
    ''' </summary>
    Public Function ClearRecordOnly(ByVal iRecordMode As Record.eRecordType) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearRecordOnly
        mParValue = iRecordMode
        CreateFrame(8, 2, 1, 1, New Byte() {GetRecordNumOnType(iRecordMode)})
        Return True
    End Function
    Public Sub ClearRecordOnly_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' The three-argument IsOKData also receives the record type kept in mParValue.
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' The payload is 5 bytes: the record number, then the 32-bit address from Int32ToByte.
    ''' ReadRecordStep3 builds the same frame.
    ''' </summary>
    Public Function UpdateReocrdFlag(ByVal iRecordMode As Record.eRecordType, ByVal lUpdateAddr As UInt32, ByVal bCircle As Boolean) As Boolean
        Dim bPar(4) As Byte
        bPar(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int32ToByte(lUpdateAddr), 0, bPar, 1, 4)
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdFlag
        mParValue = iRecordMode
        CreateFrame(8, 3, 0, 5, bPar)
        Return True
    End Function
    Public Sub UpdateReocrdFlag_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' The 7-byte payload holds the record number, a 32-bit begin address and a 16-bit count.
    ''' Progress is sized to the requested count.
    ''' </summary>
    Public Function ReadRecordOnFlay(ByVal iRecordMode As Record.eRecordType, ByVal lBeginAddr As UInt32, ByVal lCount As UInt16) As Boolean
        Dim bPar(6) As Byte
        bPar(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int32ToByte(lBeginAddr), 0, bPar, 1, 4)
        Array.Copy(Int16ToByte(lCount), 0, bPar, 5, 2)
        mProgressMaxCount = lCount
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordOnFlay
        mParValue = iRecordMode
        CreateFrame(8, 4, 0, 7, bPar)
        Return True
    End Function
    Public Sub ReadRecordOnFlay_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' Data chunks (56, 4, 0) are stored and progress grows by their first byte, which is the
        ' record count in that chunk. mSendTime is refreshed on each chunk.
        If oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
            Dim lrtn As Long
            Dim bPar() As Byte = oData.CmdData
            mSendTime = Now
            mDatabuf.Add(bPar)
            lrtn = bPar(0)
            Me.ProgressAdd(oEvents, CInt(lrtn))
        ElseIf oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 255 And oData.DataLen = 2 Then
            Dim orData = New Collection
            Dim oList As List(Of Record) = GetRecordList()
            orData.Add(mParValue, "RecordType")
            orData.Add(oList, "Record")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, orData)
            oRtn.Over = True
            mOver = True
        End If
    End Sub

    ''' <summary>
    ''' Card records are 16 bytes and the other four types 8 bytes, and oType is set to the matching
    ''' class. Any other type returns 0 and leaves oType as it was passed.
    ''' </summary>
    Private Function GetRecordLen(ByVal iRecordMode As Record.eRecordType, ByRef oType As Type) As Short
        Select Case iRecordMode
            Case Record.eRecordType.eCardRecord
                oType = GetType(SafeHouseRecord_CardRecord)
                Return 16
            Case Record.eRecordType.eEventRecord
                oType = GetType(SafeHouseRecord_EventRecord)
                Return 8
            Case Record.eRecordType.eDoorStateRecord
                oType = GetType(SafeHouseRecord_DoorStateRecord)
                Return 8
            Case Record.eRecordType.eAlarmRecord
                oType = GetType(SafeHouseRecord_AlarmRecord)
                Return 8
            Case Record.eRecordType.eSystemRecord
                oType = GetType(SafeHouseRecord_SystemRecord)
                Return 8
            Case Else : Return 0
        End Select
    End Function
    ''' <summary>
    ''' Each chunk holds a count byte, a 4-byte number for its first record, then that many records
    ''' of the length for the type in mParValue. Records are numbered upward from that first number.
    ''' </summary>
    Private Function GetRecordList() As List(Of Record)
        Dim oList = New List(Of Record)
        Dim lenRecord As Integer
        Dim bPar() As Byte
        Dim i2 As Integer
        Dim di As Integer
        Dim bEve() As Byte
        Dim iNum As Integer = 0
        Dim iCount As Integer = 0
        Dim oRecord() As Record
        Dim oType = GetType(Record)
        lenRecord = GetRecordLen(CType(mParValue, Record.eRecordType), oType)
        For i3 As Integer = 0 To mDatabuf.Count - 1
            bPar = mDatabuf(i3)
            ' Chunks under 5 bytes have no complete header and are skipped. A chunk shorter than
            ' its count claims is trimmed, as the card parsers do.
            If bPar Is Nothing OrElse bPar.Length < 5 Then Continue For
            di = bPar(0)
            iNum = ByteToInt32(bPar, 1, 4)
            i2 = 5
            ReDim bEve(lenRecord - 1)
            ReDim oRecord(di - 1)
            iCount = 0
            ' With card records of 16 bytes, a chunk with count 3 and first number 500 needs 5 +
            ' 48 = 53 bytes and yields records 500, 501 and 502.
            For i As Integer = 0 To di - 1
                If i2 + lenRecord > bPar.Length Then Exit For
                Array.Copy(bPar, i2, bEve, 0, lenRecord)
                oRecord(i) = Activator.CreateInstance(oType)
                oRecord(i).EventNum = iNum
                oRecord(i).SetBytes(CType(mParValue, Record.eRecordType), bEve)
                iCount += 1
                i2 = i2 + lenRecord
                iNum = iNum + 1
            Next i
            If oRecord.Length > iCount Then ReDim Preserve oRecord(iCount - 1)
            oList.AddRange(oRecord)
        Next i3
        ' mDatabuf is cleared after parsing, so these chunks are not parsed again by a later call.
        mDatabuf.Clear()
        Return oList
    End Function

    ''' <summary>
    ''' Starts the three-step read. An lCount of 0 means all new records. The first frame is the
    ''' counters request, which ReadRecordStep1 answers.
    ''' </summary>
    Public Function ReadRecord(ByVal iRecordMode As Record.eRecordType, ByVal lCount As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
        mReadRecordMode = iRecordMode
        mReadRecordMaxCount = lCount
        mReadRecordStep = 1
        mProgressMaxCount = 1 + lCount
        mDatabuf.Clear()
        CreateFrame(8, 1, 0)
        Return True
    End Function
    ''' <summary>
    ''' Current stage of ReadRecord: 1 waits for the counters, 2 receives records, and 3 waits for
    ''' the acknowledgement of the address update.
    ''' </summary>
    Private mReadRecordStep As Integer = 0
    ''' <summary>
    ''' Number of records requested, capped in ReadRecordStep1. The next field holds the record type
    ''' being read.
    ''' </summary>
    Private mReadRecordMaxCount As Integer
    Private mReadRecordMode As Record.eRecordType
    Public Sub ReadRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        Select Case mReadRecordStep
            Case 1
                If CheckDataType(oData, 8, 1, 0, 80) Then ReadRecordStep1(oEvents, oData, oRtn)
            Case 2
                If oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
                    Dim recordNum As Integer
                    Dim da() As Byte = oData.CmdData
                    recordNum = da(0)
                    Dim startNum = ModTool.ByteToInt32(da, 1, 4)
                    ' A chunk is stored only if CheckRecordBeginNum accepts its first record
                    ' number. SetRecordNum then notes that range, and progress grows by its count.
                    ' mSendTime is refreshed whether or not the chunk is kept.
                    If CheckRecordBeginNum(startNum) Then
                        mDatabuf.Add(oData.CmdData)
                        Me.SetRecordNum(startNum, CUInt(recordNum))
                        Me.ProgressAdd(oEvents, recordNum)
                    End If
                    mSendTime = DateTime.Now
                ElseIf CheckDataType(oData, 8, 4, 255, 2) Then
                    If IsEndPacket() Then
                        If Not CheckRecordNum(mReadRecordModeByte, &H28) Then
                            ReadRecordStep3(oRtn)
                            Return
                        End If
                    End If

                    CommandNex()
                    oRtn.SendNew = True
                End If

            Case 3
                Dim b As Boolean
                ' Any 33, 1 reply completes step 3. The gathered chunks become records, the result
                ' is raised with the requested type, and mRecordBeginNumList is released.
                b = oData.CmdType = 33 And oData.CmdIndex = 1
                If b Then
                    Dim oCollection = New Collection
                    mParValue = mReadRecordMode
                    Dim oList = GetRecordList()
                    oCollection.Add(mParValue, "RecordType")
                    oCollection.Add(oList, "Record")
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCollection)
                    oRtn.Over = True
                    mOver = True
                    mRecordBeginNumList = Nothing
                End If
        End Select
    End Sub
    '-----------------------------------------
    Private Sub ReadRecordStep1(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)
        ' Plans the record read from the counters for the requested type only.
        Dim oRecord = AnalyzeRecordInfo(oData)
        Dim sKey = ConnectMain.GetRecordModeKey(mReadRecordMode)
        Dim maxNum = CInt(oRecord(sKey & "NewRecord"))
        Dim startNum = CInt(oRecord(sKey & "UploadAddr"))
        Dim beginNum = CInt(oRecord(sKey & "BeginAddr"))
        Dim maxCount = CInt(oRecord(sKey & "MaxCount"))
        ' With no new records, the command finishes at once with an empty list.
        If maxNum = 0 Then
            oRtn.Over = True
            mOver = True
            Dim oCollection = New Collection
            Dim oList = New List(Of Record)
            oCollection.Add(mReadRecordMode, "RecordType")
            oCollection.Add(oList, "Record")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCollection)
        Else
            ' Reading never starts before BeginAddr.
            If (startNum < beginNum) Then startNum = beginNum
            ' A requested count of 0, or one above the new records, means all new records. Any
            ' count is then capped at the buffer size MaxCount.
            If mReadRecordMaxCount = 0 OrElse mReadRecordMaxCount > maxNum Then mReadRecordMaxCount = maxNum
            If mReadRecordMaxCount > maxCount Then mReadRecordMaxCount = maxCount

            Dim lenTime As Integer = 40
            ' UploadAddr is the last record already taken, so reading starts one past it.
            startNum = startNum + 1

            Dim iReadMaxCount = mReadRecordMaxCount
            ' iFullNum stops at the end of the buffer, so only records up to MaxCount are
            ' requested in this pass. With MaxCount 1000, UploadAddr 950 and 150 new records,
            ' iFullNum is 50, sent as 40 records from 951 and 10 from 991.
            Dim iFullNum = maxCount - (startNum - 1)
            If iFullNum > mReadRecordMaxCount Then iFullNum = mReadRecordMaxCount

            ' The number of frames is iFullNum divided by 40, rounded up. Example: UploadAddr 100,
            ' BeginAddr 100, 150 new records and MaxCount 1000 give iFullNum 150 and four frames:
            ' 40 from 101, 40 from 141, 40 from 181 and 30 from 221.
            Dim numTime As Integer = iFullNum \ lenTime
            If iFullNum Mod lenTime > 0 Then numTime = numTime + 1

            Dim numData As Integer = 0
            mRecordBeginNumList = New Dictionary(Of UInt32, Byte)(mReadRecordMaxCount)
            ' AddRecordNum registers the planned range before any of the frames is sent.
            AddRecordNum(startNum, iFullNum)
            mReadRecordModeByte = GetRecordNumOnType(mReadRecordMode)
            For i As Integer = 1 To numTime
                numData = lenTime
                If numData > iFullNum Then numData = iFullNum
                Dim bPar(6) As Byte
                bPar(0) = mReadRecordModeByte
                Dim bNum() As Byte = Int32ToByte(startNum)
                Array.Copy(bNum, 0, bPar, 1, 4)
                bNum = Int16ToByte(numData)
                Array.Copy(bNum, 0, bPar, 5, 2)
                CreateFrame(8, 4, 0, 7, bPar)
                startNum = startNum + numData
                mReadRecordMaxCount -= numData : If mReadRecordMaxCount <= 0 Then Exit For
                iFullNum -= numData : If iFullNum <= 0 Then Exit For
            Next i
            ' The last address requested, 250 in the first example, is the one ReadRecordStep3
            ' later writes back.
            mRecordEndUploadAddr = startNum - 1
            ' The loop used the capped count as a countdown, so it is restored afterwards.
            ' Progress is then sized as one step plus one per record.
            mReadRecordMaxCount = iReadMaxCount

            mReadRecordStep = 2
            mProgressMaxCount = 1 + mReadRecordMaxCount
            ' Progress is set to 2, past the counters step, and mDatabuf is recreated with room
            ' for half the records.
            mProgressValue = 2
            mDatabuf = New List(Of Byte())(mReadRecordMaxCount \ 2)
            ' The first record frame is sent right away by moving past the counters request.
            oRtn.SendNew = True
            CommandNex()
        End If
    End Sub
    ''' <summary>
    ''' Builds a record request with the same 7-byte layout as ReadRecordStep1, for the base class
    ''' to call with a begin number, a count and a record number.
    ''' </summary>
    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
        Dim bOrder(6) As Byte
        bOrder(0) = iReocrdMode
        Dim bNum() As Byte = Int32ToByte(iBeginNum)
        Array.Copy(bNum, 0, bOrder, 1, 4)
        bNum = Int16ToByte(iReadCount)
        Array.Copy(bNum, 0, bOrder, 5, 2)
        CreateFrame(8, 4, 0, 7, bOrder)
    End Sub

    ''' <summary>
    ''' Queues the address update (8, 3, 0) for the last address requested and sends it next. It
    ''' then moves ReadRecord_Return to step 3, where the acknowledgement ends the command.
    ''' </summary>
    Private Sub ReadRecordStep3(ByVal oRtn As CommandReturn)
        Dim bPar(4) As Byte
        bPar(0) = mReadRecordModeByte
        Dim i = ModTool.Int32ToByte(mRecordEndUploadAddr)
        Array.Copy(i, 0, bPar, 1, 4)
        CreateFrame(8, 3, 0, 5, bPar)
        oRtn.SendNew = True
        CommandNex()

        mReadRecordStep = 3
    End Sub
#End Region  ' 记录维护


End Class
End Namespace
