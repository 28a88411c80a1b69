' Builds request frames for a device of type Water and decodes its replies on top of the
' NormalCommand framework. Each request method sets mCommandCode, and often mParValue, then queues
' one or more frames with CreateFrame(type, index, par, length, payload). The matching name_Return
' handler checks the reply with CheckDataType or IsOKData, sets oRtn.Over and mOver, and raises
' RaiseCommandAchieve with a decoded value or a keyed Collection. Multi-frame operations (time
' groups, card lists, record reads) collect reply payloads in mDatabuf and track progress through
' mProgressValue, mProgressMaxCount and ProgressAdd. They ask for the next queued frame by setting
' oRtn.SendNew and calling CommandNex. ReadRecord runs as a three-step state machine held in
' mReadRecordStep: read the counters, fetch records in batches of at most 40, then move the
' device's upload pointer.
Imports QuabeRix.Water
Imports QuabeRix.Connect
Imports QuabeRix.Command
Imports QuabeRix.Packet
Imports QuabeRix.Packet.NormalPacket
Imports QuabeRix.Packet.NormalPacket.CmdLib

Namespace Water
''' <summary>
''' Command set for Water devices. Frame queuing, reply checks, progress tracking and the
''' record-range bookkeeping used by ReadRecord come from NormalCommand.
''' </summary>
Public Class WaterCommand
    Inherits NormalCommand

    ''' <summary>
    ''' Step of the ReadRecord state machine, which ReadRecord_Return switches on. ReadRecord sets
    ''' it to 1, ReadRecordStep1 sets it to 2 after queuing the batch frames, and ReadRecordStep3
    ''' sets it to 3 while waiting for the pointer-update acknowledgement.
    ''' </summary>
    Private mReadRecordStep As Integer = 0
    ''' <summary>
    ''' Starts as the count passed to ReadRecord, where 0 means "all new records". ReadRecordStep1
    ''' clamps it, then counts it down while queuing batches, and finally restores it to the clamped
    ''' total.
    ''' </summary>
    Private mReadRecordMaxCount As Integer
    ''' <summary>
    ''' ReadRecord's record type stored as an Integer. It is used to look up the counter keys and is
    ''' reported as "RecordType" in the result.
    ''' </summary>
    Private mReadRecordMode As Integer
    Private mBeginSendTime As Date

    Sub New(ByVal oInfo As ConnectInfo)
        MyBase.New(oInfo)
    End Sub
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return "Water"
        End Get
    End Property
    ''' <summary>
    ''' Returns False without queuing anything unless sPassword matches the fixed literal. Otherwise
    ''' it sends the ASCII bytes of sSN in frame 1/1/0 with a declared 16-byte payload, the same
    ''' size ReadSN_Return requires.
    ''' </summary>
    Public Function WriteSN(sSN As String, sPassword As String) As Boolean
        If sPassword <> "<SN_WRITE_PASSWORD>" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim b() As Byte = gASCII.GetBytes(sSN)
        CreateFrame(1, 1, 0, 16, b)
        Return True
    End Function
    ''' <summary>
    ''' The reply only needs to be an acknowledgement. IsOKData decides completion and no value is
    ''' raised.
    ''' </summary>
    Sub WriteSN_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Identical to WriteSN, including the command code, except that the frame's par byte is 1
    ''' instead of 0.
    ''' </summary>
    Public Function WriteSN_Bro(sSN As String, sPassword As String) As Boolean
        If sPassword <> "<SN_WRITE_PASSWORD>" Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim b() As Byte = gASCII.GetBytes(sSN)
        CreateFrame(1, 1, 1, 16, b)
        Return True
    End Function
    Sub WriteSN_Bro_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Frame 1/2/0 carries no payload. The reply must be a 16-byte 1/2/0 packet.
    ''' </summary>
    Public Function ReadSN(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSN
        CreateFrame(1, 2, 0)
        Return True
    End Function
    ''' <summary>
    ''' The 16 reply bytes are decoded as ASCII and raised as the serial string. A reply that fails
    ''' the type or length check leaves the command unfinished and raises nothing.
    ''' </summary>
    Sub ReadSN_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 2, 0, 16)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sSN As String = gASCII.GetString(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sSN)
    End Sub
    ''' <summary>
    ''' The password is given as hex text and converted with HexToByte into the 4-byte payload of
    ''' frame 1/3/0. ReadConnPassword_Return turns the same 4 bytes back into hex.
    ''' </summary>
    Public Function WriteConnPassword(sPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword
        mParValue = sPassword
        Dim b() As Byte = HexToByte(sPassword)
        CreateFrame(1, 3, 0, 4, b)
        Return True
    End Function
    Sub WriteConnPassword_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' The current password goes out as the 4-byte payload of frame 1/4/0. The 4-byte reply is
    ''' raised as hex text via ByteToHex.
    ''' </summary>
    Public Function ReadConnPassword(sCheckPassword As String, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
        Dim b() As Byte = HexToByte(sCheckPassword)
        CreateFrame(1, 4, 0, 4, b)
        Return True
    End Function
    Sub ReadConnPassword_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 4, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim s As String = ByteToHex(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, s)
    End Sub
    ''' <summary>
    ''' Frame 1/5/0 carries the current password as its 4-byte payload. Only an acknowledgement is
    ''' expected.
    ''' </summary>
    Public Function DeleteConnPassword(sCheckPassword As String, bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteConnPassword
        Dim b() As Byte = HexToByte(sCheckPassword)
        CreateFrame(1, 5, 0, 4, b)
        Return True
    End Function
    Sub DeleteConnPassword_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function ReadEquptDeadline() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptDeadline
        CreateFrame(1, 7, 0)
        Return True
    End Function
    ''' <summary>
    ''' The deadline comes back as a 2-byte field. ByteToInt32 widens it into an Int64 before it is
    ''' raised.
    ''' </summary>
    Sub ReadEquptDeadline_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 7, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim lDeadline As Int64 = ByteToInt32(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDeadline)
    End Sub
    ''' <summary>
    ''' Uses the same type and index as the read (1/7) with par 1. CUShort limits the value to
    ''' 0–65535: anything outside that range throws OverflowException before a frame is queued.
    ''' </summary>
    Function WriteEquptDeadline(lDeadline As Int64) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteEquptDeadline
        CreateFrame(1, 7, 1, 2, Int16ToByte(CUShort(lDeadline)))
        Return True
    End Function
    Sub WriteEquptDeadline_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Frame 1/8/0. The reply is the 4 ASCII digits decoded by ReadEquptVer_Return.
    ''' </summary>
    Public Function ReadEquptVer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        CreateFrame(1, 8, 0)
        Return True
    End Function
    ''' <summary>
    ''' Four ASCII digits become a version number, so "1205" reads as 12.05. The dotted string is
    ''' parsed with the invariant culture's number format.
    ''' </summary>
    Sub ReadEquptVer_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 8, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sVer As String = gASCII.GetString(oData.CmdData)
        Dim dVer As Double = Double.Parse(Mid(sVer, 1, 2) & "." & Mid(sVer, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, dVer)
    End Sub
    ''' <summary>
    ''' Payload layout is 7 bytes: byte 0 holds the section number, and bytes 1–6 hold the first six
    ''' bytes of HexToByte(sPassword). Array.Copy throws if the hex converts to fewer than six
    ''' bytes, and CByte throws for a section outside 0–255.
    ''' </summary>
    Function SetICPar(iSection As Integer, sPassword As String) As Boolean
        Dim iCmdData(6) As Byte
        iCmdData(0) = CByte(iSection)
        Array.Copy(HexToByte(sPassword), 0, iCmdData, 1, 6)
        mCommandCode = ConnectMain.eCommandCode.cmdSetIC
        CreateFrame(1, 9, 1, 7, iCmdData)
        Return True
    End Function
    Sub SetICPar_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Function GetICPar() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetICPar
        CreateFrame(1, 9, 2)
        Return True
    End Function
    ''' <summary>
    ''' Decodes the 7-byte SetICPar layout. The section byte is stored under "Section" and the
    ''' password bytes from offset 1 as hex under "Password".
    ''' </summary>
    Sub GetICPar_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 9, 2, 7)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oColl As New Collection
        Dim iCmdData() As Byte = oData.CmdData
        oColl.Add(iCmdData(0), "Section")
        oColl.Add(ByteToHex(copyOfRange(iCmdData, 1, 6)), "Password")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
    End Sub
    ''' <summary>
    ''' 16-byte payload. Byte 0 is the enable flag (1 or 0), byte 1 the section, bytes 2–7 six
    ''' password bytes, and bytes 8–15 eight check-data bytes, all from hex strings. Array.Copy
    ''' throws if either string converts to too few bytes.
    ''' </summary>
    Function SetCardManagePar(bUse As Boolean, iSection As Integer, sPassword As String, sCheckData As String) As Boolean
        Dim iCmdData(15) As Byte
        iCmdData(0) = CByte(IIf(bUse, 1, 0))
        iCmdData(1) = CByte(iSection)
        Array.Copy(HexToByte(sPassword), 0, iCmdData, 2, 6)
        Array.Copy(HexToByte(sCheckData), 0, iCmdData, 8, 8)
        mCommandCode = ConnectMain.eCommandCode.cmdSetCardManagePar
        CreateFrame(1, 9, 3, 16, iCmdData)
        Return True
    End Function
    Sub SetCardManagePar_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Function GetCardManagePar() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardManagePar
        CreateFrame(1, 9, 4)
        Return True
    End Function
    ''' <summary>
    ''' Reverses the SetCardManagePar layout into the keys Use, Section, Password and CheckData. Use
    ''' is True only when byte 0 is exactly 1, so any other nonzero value reads as False.
    ''' </summary>
    Sub GetCardManagePar_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 9, 4, 16)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bUse As Boolean
        Dim iSection As Integer
        Dim sPassword, sCheckData As String
        Dim iCmdData() As Byte = oData.CmdData
        bUse = iCmdData(0) = 1
        iSection = iCmdData(1)
        sPassword = ByteToHex(copyOfRange(iCmdData, 2, 6))
        sCheckData = ByteToHex(copyOfRange(iCmdData, 8, 8))
        Dim oColl As New Collection
        oColl.Add(bUse, "Use")
        oColl.Add(iSection, "Section")
        oColl.Add(sPassword, "Password")
        oColl.Add(sCheckData, "CheckData")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)

    End Sub
    ''' <summary>
    ''' One raw mode byte in frame 1/10/1. The read counterpart uses par 129 in the same type and
    ''' index.
    ''' </summary>
    Function WriteRecordMode(lMode As Byte) As Boolean
        Dim b(0) As Byte
        b(0) = lMode
        mCommandCode = ConnectMain.eCommandCode.cmdWriteRecordMode
        CreateFrame(1, 10, 1, 1, b)
        Return True
    End Function
    Sub WriteRecordMode_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Function ReadRecordMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordMode
        CreateFrame(1, 10, 129)
        Return True
    End Function
    ''' <summary>
    ''' The single mode byte is raised unchanged, without mapping.
    ''' </summary>
    Sub ReadRecordMode_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, 129, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    ''' <summary>
    ''' Packs a 21-byte block. Byte 0 is the mode. Bytes 1–3, 4–6 and 7–9 hold volume, price and
    ''' time. Bytes 10–12 hold the three flags as 1 or 0. Bytes 13–15 and 16–18 hold the single and
    ''' daily limits, and bytes 19–20 the 2-byte wait time. For each 3-byte field, only indexes 1–3
    ''' of the 4-byte Int32ToByte or PriceToByte result are kept. CUInt and CUShort throw on
    ''' negative or oversized integers.
    ''' </summary>
    Function SetPrice(iMode As Integer, iWaterML As Integer, sPrice As Double, iTime As Integer, bAutoOpen As Boolean, bUseButton As Boolean, bCardLoseStop As Boolean, sOneMax As Double, sDayMax As Double, iWaitTime As Integer) As Boolean
        Dim iCmdData(20) As Byte
        iCmdData(0) = CByte(iMode)
        Dim oB() As Byte = Int32ToByte(CUInt(iWaterML))
        Array.Copy(oB, 1, iCmdData, 1, 3)
        oB = PriceToByte(sPrice)
        Array.Copy(oB, 1, iCmdData, 4, 3)
        oB = Int32ToByte(CUInt(iTime))
        Array.Copy(oB, 1, iCmdData, 7, 3)
        iCmdData(10) = CByte(IIf(bAutoOpen, 1, 0))
        iCmdData(11) = CByte(IIf(bUseButton, 1, 0))
        iCmdData(12) = CByte(IIf(bCardLoseStop, 1, 0))
        oB = PriceToByte(sOneMax)
        Array.Copy(oB, 1, iCmdData, 13, 3)
        oB = PriceToByte(sDayMax)
        Array.Copy(oB, 1, iCmdData, 16, 3)
        oB = Int16ToByte(CUShort(iWaitTime))
        Array.Copy(oB, 0, iCmdData, 19, 2)
        mCommandCode = ConnectMain.eCommandCode.cmdSetPrice
        CreateFrame(1, 32, 2, 21, iCmdData)
        Return True
    End Function
    Sub SetPrice_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Function GetPrice() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetPrice
        CreateFrame(1, 32, 3)
        Return True
    End Function
    ''' <summary>
    ''' Mirrors SetPrice's 21-byte layout. The 3-byte integer fields are read in place with
    ''' ByteToInt32(data, offset, 3). Each price field is first copied into a fresh 3-byte buffer
    ''' (ReDim oB(2)) for ByteToPrice. Each flag key is True only for a byte value of exactly 1.
    ''' </summary>
    Sub GetPrice_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 32, 3, 21)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oColl As New Collection
        Dim iCmdData() As Byte = oData.CmdData
        oColl.Add(iCmdData(0), "Mode")
        Dim oB() As Byte
        Dim sPrice As Double
        Dim lValue As UInt32 = ByteToInt32(iCmdData, 1, 3)
        oColl.Add(lValue, "WaterML")
        ReDim oB(2)
        Array.Copy(iCmdData, 4, oB, 0, 3)
        sPrice = ByteToPrice(oB)
        oColl.Add(sPrice, "Price")
        lValue = ByteToInt32(iCmdData, 7, 3)
        oColl.Add(lValue, "Time")
        oColl.Add(iCmdData(10) = 1, "AutoOpen")
        oColl.Add(iCmdData(11) = 1, "UseButton")
        oColl.Add(iCmdData(12) = 1, "CardLoseStop")
        ReDim oB(2)
        Array.Copy(iCmdData, 13, oB, 0, 3)
        sPrice = ByteToPrice(oB)
        oColl.Add(sPrice, "OneMax")
        ReDim oB(2)
        Array.Copy(iCmdData, 16, oB, 0, 3)
        sPrice = ByteToPrice(oB)
        oColl.Add(sPrice, "DayMax")
        lValue = ByteToInt32(iCmdData, 19, 2)
        oColl.Add(lValue, "WaitTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
    End Sub

    ''' <summary>
    ''' Frame 1/11/0. The broadcast form uses par 16, CloseWatch uses par 1 and its broadcast form
    ''' par 17, and ReadWatchState uses par 2, all under type 1 index 11.
    ''' </summary>
    Public Function BeginWatch(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch
        CreateFrame(1, 11, 0)
        Return True
    End Function
    Sub BeginWatch_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function BeginWatch_Bro() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch_Bro
        CreateFrame(1, 11, 16)
        Return True
    End Function
    Sub BeginWatch_Bro_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function CloseWatch(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch
        CreateFrame(1, 11, 1)
        Return True
    End Function
    Sub CloseWatch_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function CloseWatch_Bro() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch_Bro
        CreateFrame(1, 11, 17)
        Return True
    End Function
    Sub CloseWatch_Bro_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Function ReadWatchState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadWatchState
        CreateFrame(1, 11, 2)
        Return True
    End Function
    ''' <summary>
    ''' A single reply byte becomes a Boolean that is True only when it equals 1.
    ''' </summary>
    Sub ReadWatchState_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 11, 2, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0) = 1)
    End Sub
    ''' <summary>
    ''' Frame 1/14/0. GetState_Return requires an 11-byte reply.
    ''' </summary>
    Function GetState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetState
        CreateFrame(1, 14, 0)
        Return True
    End Function
    ''' <summary>
    ''' Reply layout: byte 0 is the running flag, bytes 1–3 are BCD year-since-2000, month and day,
    ''' bytes 4–7 the day's money, bytes 8–9 the day's count, and byte 10 the watch state. For
    ''' example, BCD bytes 0x25, 0x06, 0x15 become 25, 6, 15, giving 15 June 2025.
    ''' </summary>
    Sub GetState_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 14, 0, 11)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oColl As New Collection
        Dim iCmdData() As Byte = oData.CmdData
        oColl.Add(iCmdData(0) = 1, "RunWater")
        ' BCDToByte writes the decoded values back over bytes 1–3 of the array held in iCmdData. A
        ' month or day that decodes to 0 or out of range makes the Date constructor throw
        ' ArgumentOutOfRangeException.
        iCmdData(1) = BCDToByte(iCmdData(1))
        iCmdData(2) = BCDToByte(iCmdData(2))
        iCmdData(3) = BCDToByte(iCmdData(3))
        Dim DateTimePar As Date
        DateTimePar = New Date(2000 + iCmdData(1), iCmdData(2), iCmdData(3))
        oColl.Add(DateTimePar, "DateTime")
        ' Four bytes from offset 4 go to ByteToPrice, and bytes 8–9 become the day count.
        Dim oMoney As Double = ByteToPrice(copyOfRange(iCmdData, 4, 4))
        oColl.Add(oMoney, "DayMoney")
        Dim lInt As Int64 = ByteToInt32(iCmdData, 8, 2)
        oColl.Add(lInt, "DayCount")
        oColl.Add(iCmdData(10) = 1, "WatchState")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
    End Sub
    Public Function IniEqupt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        CreateFrame(1, 15, 0)
        Return True
    End Function
    Sub IniEqupt_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' The network number is sent as 2 bytes in frame 1/254/0. CUShort throws for values outside
    ''' 0–65535.
    ''' </summary>
    Public Function SearchEquptOnNetNum(ByVal lNetNum As Int64, ByVal b As Boolean) As Boolean
        Dim iCmdData() As Byte = Int16ToByte(CUShort(lNetNum))
        mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
        CreateFrame(1, 254, 0, 2, iCmdData)
        Return True
    End Function
    ''' <summary>
    ''' The reply must match 1/254/0 with a zero-length payload. The SN and SNByte reported are
    ''' taken from oRtn, not from the payload. Over is forced False, so this handler never completes
    ''' the command: every matching reply from a device raises its own achieve event.
    ''' </summary>
    Sub SearchEquptOnNetNum_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        Dim bData As Boolean = CheckDataType(oData, 1, 254, 0, 0)
        oRtn.Over = False
        If bData Then
            Dim oColl As New Collection
            oColl.Add(oRtn.SNByte, "SNByte")
            oColl.Add(oRtn.SN, "SN")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
        End If
    End Sub
    ''' <summary>
    ''' Same 2-byte encoding as the search, sent in frame 1/254/1, with an acknowledgement expected.
    ''' </summary>
    Public Function SetEquptNetNum(ByVal lNetNum As Int64, ByVal b As Boolean) As Boolean
        Dim iCmdData() As Byte = Int16ToByte(CUShort(lNetNum))
        mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
        CreateFrame(1, 254, 1, 2, iCmdData)
        Return True
    End Function
    Sub SetEquptNetNum_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Always sends exactly 30 bytes in frame 1/240/0. Shorter hex input is padded with zeros and
    ''' longer input is cut at 30 bytes. For example, "0102" gives bytes 01 02 followed by 28 zero
    ''' bytes.
    ''' </summary>
    Function WriteMemory(sHex As String) As Boolean
        Dim bData(29) As Byte
        Dim bDefaultData() As Byte = HexToByte(sHex)
        Dim iDefaultLen As Integer
        If 30 > bDefaultData.Length Then
            iDefaultLen = bDefaultData.Length
        Else
            iDefaultLen = 30
        End If
        Array.Copy(bDefaultData, bData, iDefaultLen)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteMemory
        CreateFrame(1, 240, 0, 30, bData)
        Return True
    End Function
    Sub WriteMemory_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub


    Function ReadMemory() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadMemory
        CreateFrame(1, 240, 1)
        Return True
    End Function
    ''' <summary>
    ''' The 30-byte memory block comes back and is raised as one hex string.
    ''' </summary>
    Sub ReadMemory_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 240, 1, 30)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sHex As String = ByteToHex(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sHex)
    End Sub
    ''' <summary>
    ''' The payload byte is 1 when bUse is True and stays 0 otherwise. Frame 1/16/0 writes it and
    ''' 1/16/1 reads it back.
    ''' </summary>
    Function SetDisabledMifare(bUse As Boolean) As Boolean
        Dim b(0) As Byte
        If bUse Then b(0) = 1
        mCommandCode = ConnectMain.eCommandCode.cmdSetDisabledMifare
        CreateFrame(1, 16, 0, 1, b)
        Return True
    End Function
    Sub SetDisabledMifare_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Function GetDisabledMifare() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetDisabledMifare
        CreateFrame(1, 16, 1)
        Return True
    End Function
    Sub GetDisabledMifare_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 16, 1, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    ''' <summary>
    ''' Frame 2/1/0. The 7-byte reply is turned into a Date by ByteToDateTime.
    ''' </summary>
    Public Function ReadTime() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadTime
        CreateFrame(2, 1, 0)
        Return True
    End Function
    Sub ReadTime_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 2, 1, 0, 7)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bBDateTime() As Byte = oData.CmdData
        Dim oDate As Date = ByteToDateTime(bBDateTime)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDate)
    End Sub
    ''' <summary>
    ''' Encodes the current time with GetBCDTime into frame 2/2/0 and records the broadcast flag in
    ''' mBroadcast for the base class.
    ''' </summary>
    Public Function WriteTime(ByVal bBroadcast As Boolean) As Boolean
        Dim bData() As Byte = GetBCDTime()
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTime
        CreateFrame(2, 2, 0, 7, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    ''' <summary>
    ''' Hook override: it replaces the payload of the packet at mActivityPacketIndex with a fresh
    ''' BCD encoding of Now. When the base class calls it, a time frame queued earlier carries the
    ''' time of that call rather than the time of queuing.
    ''' </summary>
    Protected Overrides Sub UpdateWriteCmdTimeData()
        mPacketDataList(mActivityPacketIndex).CmdData = GetBCDTime(Now)
    End Sub
    Sub WriteTime_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Uses the same frame 2/2/0 as WriteTime but with the caller's date and its own command code.
    ''' It does not set mBroadcast.
    ''' </summary>
    Public Function WriteTimeDefine(ByVal oDate As Date) As Boolean
        Dim bData() As Byte = GetBCDTime(oDate)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeDefine
        CreateFrame(2, 2, 0, 7, bData)
        Return True
    End Function
    Sub WriteTimeDefine_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function ReadAutoTimeRepair() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadAutoTimeRepair
        CreateFrame(2, 3, 0)
        Return True
    End Function
    ''' <summary>
    ''' Two raw bytes come back and are stored under AutoRepair and RepairTime.
    ''' </summary>
    Sub ReadAutoTimeRepair_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 2, 3, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim iCmdData() As Byte = oData.CmdData
        Dim oColl As New Collection
        oColl.Add(iCmdData(0), "AutoRepair")
        oColl.Add(iCmdData(1), "RepairTime")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
    End Sub
    ''' <summary>
    ''' Each argument must fit a byte (0–255), or CByte throws. The two values go out in frame
    ''' 2/3/1.
    ''' </summary>
    Public Function WriteAutoTimeRepair(iAutoRepair As Integer, iRepairTime As Integer) As Boolean
        Dim iCmdData(1) As Byte
        iCmdData(0) = CByte(iAutoRepair)
        iCmdData(1) = CByte(iRepairTime)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteAutoTimeRepair
        CreateFrame(2, 3, 1, 2, iCmdData)
        Return True
    End Function
    Sub WriteAutoTimeRepair_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Function ClearTimeGroup() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearTimeGroup
        CreateFrame(6, 1, 0)
        Return True
    End Function
    Sub ClearTimeGroup_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Index 0 requests every group. It sets progress to a maximum of 64 groups, and the reply
    ''' handler collects all groups into mDatabuf. Any other index requests one group, which the
    ''' handler returns alone. The buffer is cleared in both cases.
    ''' </summary>
    Public Function GetTimeGroup(iGroupIndex As Integer) As Boolean
        Dim iCmdData(0) As Byte
        iCmdData(0) = CByte(iGroupIndex)
        mParValue = iGroupIndex
        If iGroupIndex = 0 Then mProgressMaxCount = 64L
        mDatabuf.Clear()
        mCommandCode = ConnectMain.eCommandCode.cmdGetTimeGroup
        CreateFrame(6, 2, 0, 1, iCmdData)
        Return True
    End Function
    ''' <summary>
    ''' Two kinds of reply arrive. Data packets (6/2/0) are 113 bytes: a group index followed by 112
    ''' bytes of group data. An end packet (6/2/255) carries one byte with the number of groups the
    ''' device reports. iIndex is the index requested in GetTimeGroup.
    ''' </summary>
    Sub GetTimeGroup_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        Dim iIndex As Byte = CByte(mParValue)
        If CheckDataType(oData, 6, 2, 255, 1) Then
            Dim iLen As Integer = oData.CmdData(0)
            ' A reported count of exactly 64 goes straight to assembly. Any other count triggers a
            ' scan for missing groups.
            If iLen = 64 Then
            Else
                ' Sized 65 so group indexes 1–64 can be used directly. The check on data packets
                ' keeps every buffered index at 64 or below.
                Dim bEquiptFlag() As Boolean = New Boolean(64) {}
                For i As Integer = 0 To mDatabuf.Count - 1
                    bEquiptFlag(mDatabuf(i)(0)) = True
                Next
                ' The first index from 1 to 64 missing from mDatabuf is requested on its own, and
                ' the handler returns without finishing. mParValue is still 0, so that group's
                ' data reply is buffered by the iIndex = 0 branch below. Only when no index is
                ' missing does execution fall through to assembly.
                For i As Integer = 1 To 64
                    If bEquiptFlag(i) = False Then
                        oRtn.SendNew = True
                        Dim iCmdData(0) As Byte
                        iCmdData(0) = CByte(i)
                        CreateFrame(6, 2, 0, 1, iCmdData)
                        CommandNex()
                        Exit Sub
                    End If
                Next
            End If
            ' Each buffered packet fills the list entry one below its index with its 112 data
            ' bytes. For example, a packet whose byte 0 is 3 fills entry 2. The buffer is cleared
            ' before the full list is raised.
            Dim oTimeTaskList As New TimeGroupList(ConnectInfo.e_EquptType.Water)
            Dim oWeekTimeGroup As WeekTimeGroup
            For i As Integer = 0 To mDatabuf.Count - 1
                Dim iCmdData() As Byte = mDatabuf(i)
                oWeekTimeGroup = oTimeTaskList(iCmdData(0) - 1)
                iCmdData = copyOfRange(iCmdData, 1, 112)
                oWeekTimeGroup.SetBytes(iCmdData)
            Next
            mDatabuf.Clear()
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTimeTaskList)
            oRtn.Over = True
            mOver = oRtn.Over

        Else
            ' Data packets must be exactly 113 bytes. Refreshing mSendTime on each one marks the
            ' time of the latest data received.
            Dim bData As Boolean = CheckDataType(oData, 6, 2, 0, 113)
            If bData Then
                Dim iCmdData() As Byte = oData.CmdData
                mSendTime = Now
                If iIndex = 0 Then
                    ' Indexes above 64 are dropped, which keeps the bEquiptFlag lookup above in
                    ' range.
                    If iCmdData(0) > 64 Then Exit Sub
                    ' Progress follows the highest index seen so far, not the number of packets
                    ' received.
                    If mProgressValue < iCmdData(0) Then mProgressValue = iCmdData(0)
                    Dim bIsOK As Boolean = True
                    ' A second packet with an already buffered index is ignored, so a resent group
                    ' never appears twice in the assembled list.
                    For i As Integer = 0 To mDatabuf.Count - 1
                        Dim iData() As Byte = mDatabuf(i)
                        If iData(0) = iCmdData(0) Then
                            bIsOK = False
                            Exit For
                        End If
                    Next
                    If bIsOK Then mDatabuf.Add(oData.CmdData)
                    ProgressAdd(oEvents)
                Else
                    ' In single-group mode, a reply for a different index calls TimeOut and leaves
                    ' the command unfinished here.
                    If iCmdData(0) <> iIndex Then
                        TimeOut()
                        Exit Sub
                    End If
                    Dim oWeekTimeGroup As New WeekTimeGroup(ConnectInfo.e_EquptType.Water)
                    oWeekTimeGroup.Index = iCmdData(0)
                    oWeekTimeGroup.SetBytes(ModTool.copyOfRange(iCmdData, 1, 112))
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oWeekTimeGroup)
                    oRtn.Over = True
                    mOver = oRtn.Over
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Payload is the group index (0–255) followed by the 112 bytes from oWeekTimeGroup.GetBytes,
    ''' declared as 113 bytes in frame 6/3/0. GetBytes must return at least 112 bytes or Array.Copy
    ''' throws.
    ''' </summary>
    Public Function WriteTimeGroup(iGroupIndex As Integer, oWeekTimeGroup As WeekTimeGroup) As Boolean
        Dim iCmdData(113) As Byte
        iCmdData(0) = CByte(iGroupIndex)
        Array.Copy(oWeekTimeGroup.GetBytes, 0, iCmdData, 1, 112)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeGroup
        CreateFrame(6, 3, 0, 113, iCmdData)
        Return True
    End Function
    Sub WriteTimeGroup_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Function ReadCardInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadCardInfo
        CreateFrame(7, 1, 0)
        Return True
    End Function
    ''' <summary>
    ''' Reply is 4 bytes: a 2-byte MaxCount at offset 0 and a 2-byte NowCount at offset 2.
    ''' </summary>
    Sub ReadCardInfo_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 7, 1, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oColl As New Collection
        Dim iCmdData() As Byte = oData.CmdData
        oColl.Add(ByteToInt16(iCmdData, 0), "MaxCount")
        oColl.Add(ByteToInt16(iCmdData, 2), "NowCount")
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
    End Sub
    Public Function ClearCard() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearCard
        CreateFrame(7, 2, 0)
        Return True
    End Function
    Sub ClearCard_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Starts with the same 7/1/0 info request as ReadCardInfo. The initial progress maximum of 2
    ''' is raised once the handler learns how many cards are stored.
    ''' </summary>
    Public Function GetCardList() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardList
        mProgressMaxCount = 2
        CreateFrame(7, 1, 0)
        Return True
    End Function
    ''' <summary>
    ''' The handler treats mProgressValue = 1 as the info-reply stage. Any other value means the
    ''' upload has started and data or end packets are expected.
    ''' </summary>
    Sub GetCardList_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        If mProgressValue = 1 Then
            If CheckDataType(oData, 7, 1, 0, 4) Then
                Dim iCmdData() As Byte = oData.CmdData
                ' The value at offset 2, the field ReadCardInfo reports as NowCount, decides
                ' whether an upload is needed. When it is 0 the command finishes at once with
                ' uploadCount 0 and an empty list.
                Dim iMaxCount As Integer = ByteToInt16(iCmdData, 2)
                If iMaxCount = 0 Then
                    oRtn.Over = True
                    mOver = oRtn.Over
                    Dim oColl As New Collection
                    oColl.Add(0, "uploadCount")
                    oColl.Add(New List(Of Card), "CardList")
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
                Else
                    ' With cards present, the progress maximum becomes card count + 2. Frame 7/3/0
                    ' is queued and sent next to start the upload.
                    mProgressMaxCount = iMaxCount + 2
                    CreateFrame(7, 3, 0)
                    CommandNex()
                    oRtn.SendNew = True
                    ProgressAdd(oEvents)
                End If
            End If
        Else
            ' An end packet (7/3/255, 2 bytes) holds the total reported as uploadCount, which is
            ' not recomputed from the parsed cards. Every buffered data packet is then parsed.
            If CheckDataType(oData, 7, 3, 255, 2) Then
                Dim iCardCount As Integer = CInt(ByteToInt32(oData.CmdData))
                Dim oColl As New Collection
                oColl.Add(iCardCount, "uploadCount")
                Dim oCardList As New List(Of Card)
                Dim bData() As Byte
                Dim iIndex As Integer = 2
                Dim iInterval As Integer = 8
                Dim cards() As Card
                Dim iUploadCount As Integer = 0
                For i As Integer = 0 To mDatabuf.Count - 1
                    bData = mDatabuf(i)
                    ' Each data packet begins with a 2-byte card count, followed by 8-byte card
                    ' entries from offset 2. Parsing stops at the first entry that would run past
                    ' the packet's end.
                    iCardCount = CInt(ByteToInt32(bData, 0, 2))
                    If iCardCount > 0 Then
                        iIndex = 2
                        ReDim cards(iCardCount - 1)
                        iUploadCount = 0
                        For n As Integer = 0 To iCardCount - 1
                            If bData.Length < iIndex + iInterval Then
                                Exit For
                            Else
                                cards(n) = New Card()
                                cards(n).SetBytes(ModTool.copyOfRange(bData, iIndex, iInterval))
                                iUploadCount = iUploadCount + 1
                                iIndex = iIndex + iInterval
                            End If
                        Next
                        ' The array is trimmed to the cards actually parsed. For example, a
                        ' 26-byte packet claiming 4 cards fits entries at 2, 10 and 18, so it
                        ' stops at the fourth (34 > 26) and keeps 3.
                        If cards.Length > iUploadCount Then
                            ReDim Preserve cards(iUploadCount - 1)
                        End If

                        oCardList.AddRange(cards)
                    End If
                Next
                oColl.Add(oCardList, "CardList")
                oRtn.Over = True
                mOver = oRtn.Over
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
            ElseIf oData.CmdType = 55 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                Dim bData As Byte() = oData.CmdData
                Dim iCardCount As Integer = CInt(ByteToInt32(bData, 0, 2))
                mDatabuf.Add(oData.CmdData)
                ProgressAdd(oEvents, iCardCount)
                mSendTime = Now

            End If
        End If
    End Sub
    ''' <summary>
    ''' The card number goes out as the 4-byte payload of frame 7/3/1 and is kept in mParValue.
    ''' </summary>
    Public Function GetCard(iCard As UInt32) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCard
        CreateFrame(7, 3, 1, 4, Int32ToByte(iCard))
        mParValue = iCard
        Return True
    End Function
    ''' <summary>
    ''' An 8-byte reply in which every byte is 255 means no such card, and Nothing is raised. Any
    ''' other reply is decoded into a Card.
    ''' </summary>
    Sub GetCard_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 7, 3, 1, 8)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim bIsOK As Boolean = False
        For i As Integer = 0 To 7
            If bData(i) <> 255 Then
                bIsOK = True
                Exit For
            End If
        Next
        If bIsOK Then
            Dim oCard As New Card
            oCard.SetBytes(bData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCard)
        Else
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Splits the list into frames of up to 10 cards under 7/4/0. Byte 0 of each frame holds the
    ''' count, followed by 5 bytes per card from GetBytes. A full batch sends the whole 51-byte
    ''' buffer, and the final partial batch sends 1 + count × 5 bytes. For example, 23 cards give
    ''' frames of 51, 51 and 16 bytes. An empty list queues no frames.
    ''' </summary>
    Public Function WriteCardList(oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteCardList
        mParValue = oCardList
        Dim iMaxCount As Integer = 10
        Dim iInterval As Integer = 5
        Dim iCount As Integer = 0
        Dim iIndex As Integer = 0
        Dim bData((iInterval * iMaxCount)) As Byte
        Array.Clear(bData, 0, bData.Length)
        iIndex = 1
        For i As Integer = 0 To oCardList.Count - 1
            Array.Copy(oCardList(i).GetBytes, 0, bData, iIndex, iInterval)
            iIndex = iIndex + iInterval
            iCount = iCount + 1
            If iCount = iMaxCount Then
                bData(0) = CByte(iCount)
                CreateFrame(7, 4, 0, bData.Length, bData)
                Array.Clear(bData, 0, bData.Length)
                iCount = 0
                iIndex = 1
            ElseIf i + 1 = oCardList.Count Then
                bData(0) = CByte(iCount)
                iIndex = 1 + iCount * iInterval
                CreateFrame(7, 4, 0, iIndex, ModTool.copyOfRange(bData, 0, iIndex))
            End If
        Next
        ' The progress maximum equals the number of frames queued, so the handler finishes when
        ' progress reaches it.
        mProgressMaxCount = mPacketDataList.Count
        mDatabuf.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Two reply forms count as progress: an acknowledgement (raw 33/1/0), and a 55/4/255 reply
    ''' whose payload is buffered for the final result.
    ''' </summary>
    Sub WriteCardList_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        Dim bData As Boolean
        If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bData = True
        ElseIf oData.CmdType = 55 And oData.CmdIndex = 4 And oData.CmdPar = 255 Then
            mDatabuf.Add(oData.CmdData)
            bData = True
        End If
        If bData Then
            ' On the last reply, the handler clears the queued packets and mParValue. It then
            ' rebuilds cards from each buffered payload, where byte 0 is a count and 4-byte values
            ' from offset 1 become Card.ma. For example, count 2 reads bytes 1–4 and 5–8.
            ' Otherwise it sends the next frame and advances progress.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                mPacketDataList.Clear()
                mParValue = Nothing
                Dim oCardList As New List(Of Card)
                Dim iCARDS() As Card
                Dim iIndex As Integer
                Dim iInterval As Integer = 4
                Dim bRead() As Byte
                iIndex = 1
                For i As Integer = 0 To mDatabuf.Count - 1
                    bRead = mDatabuf(i)
                    ReDim iCARDS(bRead(0) - 1)
                    iIndex = 1
                    For iCardIndex As Integer = 0 To bRead(0) - 1
                        iCARDS(iCardIndex) = New Card
                        iCARDS(iCardIndex).ma = ByteToInt32(bRead, iIndex, iInterval)
                        iIndex = iIndex + iInterval
                    Next
                    oCardList.AddRange(iCARDS)
                Next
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
    ''' Same batching as WriteCardList under 7/5/0, but each card contributes only its 4-byte ma
    ''' value, so a full frame is 41 bytes. For example, 23 cards give frames of 41, 41 and 13
    ''' bytes.
    ''' </summary>
    Public Function DeleteCardList(oCardList As List(Of Card)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteCardList
        mParValue = oCardList
        Dim iMaxCount As Integer = 10
        Dim iInterval As Integer = 4
        Dim iCount As Integer = 0
        Dim iIndex As Integer = 0
        Dim bData((iInterval * iMaxCount)) As Byte
        Array.Clear(bData, 0, bData.Length)
        iIndex = 1
        For i As Integer = 0 To oCardList.Count - 1
            Array.Copy(Int32ToByte(oCardList(i).ma), 0, bData, iIndex, iInterval)
            iIndex = iIndex + iInterval
            iCount = iCount + 1
            If iCount = iMaxCount Then
                bData(0) = CByte(iCount)
                CreateFrame(7, 5, 0, bData.Length, bData)
                Array.Clear(bData, 0, bData.Length)
                iCount = 0
                iIndex = 1
            ElseIf i + 1 = oCardList.Count Then
                bData(0) = CByte(iCount)
                iIndex = 1 + iCount * iInterval
                CreateFrame(7, 5, 0, iIndex, ModTool.copyOfRange(bData, 0, iIndex))
            End If
        Next
        mProgressMaxCount = mPacketDataList.Count
        mDatabuf.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Only acknowledgements (raw 33/1/0) advance this command. After the last frame is
    ''' acknowledged, the handler clears its state and raises Nothing.
    ''' </summary>
    Sub DeleteCardList_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        Dim bData As Boolean
        If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bData = True
        End If
        If bData Then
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
    ''' <summary>
    ''' Record code 1 maps to card records and 2 to system records. Other codes, or a type with no
    ''' known length, return False and leave oRecord untouched. GetRecordLen replaces tType with the
    ''' concrete class (RecordWater or RecordSystem), which is created through reflection and filled
    ''' from bData.
    ''' </summary>
    Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
        Dim iRecordType As Record.eRecordType = GetRecordTypeOnNum(CShort(iRecordCode))
        If iRecordType = -1 Then
            Return False
        Else
            Dim tType As Type = GetType(Record)
            Dim iByteLen As Integer = GetRecordLen(iRecordType, tType)
            If iByteLen = 0 Then
                Return False
            Else
                oRecord = CType(Activator.CreateInstance(tType), Record)
                oRecord.SetBytes(iRecordType, bData)
                Return True
            End If
        End If
    End Function
    Public Function GetRecordInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRecordInfo
        CreateFrame(8, 1, 0)
        Return True
    End Function
    ''' <summary>
    ''' The 14-byte reply holds two 7-byte counter blocks. AnalyzeRecordInfo decodes them.
    ''' </summary>
    Sub GetRecordInfo_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = CheckDataType(oData, 8, 1, 0, 14)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oColl As Collection = AnalyzeRecordInfo(oData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
    End Sub
    ''' <summary>
    ''' Block 0 describes record type 1 and block 1 describes type 2, and each set of keys is
    ''' prefixed by GetRecordModeKey. A block holds a 2-byte capacity, a 2-byte write address and a
    ''' 2-byte upload address, followed by a wrap flag byte. Addresses beyond capacity are treated
    ''' as 0, and a flag of 255 counts as 1.
    ''' </summary>
    Private Function AnalyzeRecordInfo(oData As NormalData) As Collection
        Dim oColl As New Collection
        Dim bRecord() As Byte = oData.CmdData
        Dim iByteLen As Integer = 7
        Dim iOneRecordByte(iByteLen - 1) As Byte
        Dim keyIndex As Integer
        Dim keyBase As String = String.Empty
        Dim iMax, iRecordAddr, iUploadAddr, iCircle, iCount As Integer
        For i As Integer = 0 To 1
            Array.Copy(bRecord, keyIndex, iOneRecordByte, 0, iByteLen)
            keyIndex = keyIndex + iByteLen
            keyBase = ConnectMain.GetRecordModeKey(GetRecordTypeOnNum(CShort(i + 1)))
            iMax = CInt(ByteToInt32(iOneRecordByte, 0, 2))
            iRecordAddr = CInt(ByteToInt32(iOneRecordByte, 2, 2))
            iUploadAddr = CInt(ByteToInt32(iOneRecordByte, 4, 2))
            iCircle = iOneRecordByte(6)
            If iRecordAddr > iMax Then iRecordAddr = 0
            If iUploadAddr > iMax Then iUploadAddr = 0
            If iCircle = 255 Then iCircle = 1
            ' A nonzero wrap flag reports the full capacity as new. Otherwise the count is the
            ' distance from the upload address forward to the write address, wrapping at capacity.
            ' For example, capacity 1000, write 300, upload 100 gives 200, while write 50, upload
            ' 900 gives 50 + (1000 − 900) = 150.
            If iCircle <> 0 Then iCount = iMax
            If iCircle = 0 Then
                If iRecordAddr = iUploadAddr Then iCount = 0
                If iRecordAddr > iUploadAddr Then iCount = iRecordAddr - iUploadAddr
                If iRecordAddr < iUploadAddr Then iCount = iRecordAddr + (iMax - iUploadAddr)
            End If
            oColl.Add(iMax, keyBase & "MaxCount")
            oColl.Add(iRecordAddr, keyBase & "RecordAddr")
            oColl.Add(iUploadAddr, keyBase & "UploadAddr")
            oColl.Add(iCircle, keyBase & "Circle")
            oColl.Add(iCount, keyBase & "NewRecord")
        Next
        Return oColl
    End Function
    ''' <summary>
    ''' Maps 1 to eCardRecord and 2 to eSystemRecord. Any other number gives the value −1, which
    ''' callers test for.
    ''' </summary>
    Private Function GetRecordTypeOnNum(i As Short) As Record.eRecordType
        Dim t(2) As Record.eRecordType
        If i >= 1 And i <= 2 Then
            t(1) = Record.eRecordType.eCardRecord
            t(2) = Record.eRecordType.eSystemRecord
            Return t(i)
        Else
            Return CType(-1, Record.eRecordType)
        End If
    End Function
    ''' <summary>
    ''' Looks up the enum's numeric value in an 11-entry table: 0 gives 1, 5 gives 2, other values
    ''' up to 10 give 0, and larger values throw IndexOutOfRangeException.
    ''' </summary>
    Private Function GetRecordNumOnType(iType As Record.eRecordType) As Byte
        Dim t(10) As Byte
        t(0) = 1
        t(5) = 2
        Return t(CInt(iType))
    End Function
    Public Function ClearAllRecord() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearAllRecord
        CreateFrame(8, 2, 0)
        Return True
    End Function
    Sub ClearAllRecord_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Frame 8/2/1 carries the record number byte. The record type is kept in mParValue and passed
    ''' to IsOKData with the reply.
    ''' </summary>
    Public Function ClearRecordOnly(iRecordMode As Record.eRecordType) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearRecordOnly
        mParValue = iRecordMode
        Dim bData(0) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        CreateFrame(8, 2, 1, 1, bData)
        Return True
    End Function
    Sub ClearRecordOnly_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' 4-byte payload in frame 8/3/0: the record number, the new upload address as 2 bytes, and the
    ''' wrap flag as 1 or 0. ReadRecordStep3 builds the same frame with the flag set to 0.
    ''' </summary>
    Public Function UpdateReocrdFlag(iRecordMode As Record.eRecordType, lUpdateAddr As Int64, bCircle As Boolean) As Boolean
        Dim bData(3) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int16ToByte(CUShort(lUpdateAddr)), 0, bData, 1, 2)
        bData(3) = CByte(IIf(bCircle, 1, 0))
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdFlag
        mParValue = iRecordMode
        CreateFrame(8, 3, 0, 4, bData)
        Return True
    End Function
    Sub UpdateReocrdFlag_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Frame 8/3/1 carries the record number and a 2-byte write address. CUShort throws for
    ''' addresses outside 0–65535.
    ''' </summary>
    Public Function UpdateReocrdEndFlag(iRecordMode As Record.eRecordType, lRecordAddr As Int64) As Boolean
        Dim bData(2) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int16ToByte(CUShort(lRecordAddr)), 0, bData, 1, 2)
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdEndFlag
        mParValue = iRecordMode
        CreateFrame(8, 3, 1, 3, bData)
        Return True
    End Function
    Sub UpdateReocrdEndFlag_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mParValue)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Frame 8/4/0 asks for lCount records from lBeginAddr. The payload is the record number byte
    ''' followed by two 2-byte fields, and progress is measured against lCount.
    ''' </summary>
    Public Function ReadRecordOnFlay(ByVal iRecordMode As Record.eRecordType, lBeginAddr As Integer, lCount As Integer) As Boolean
        Dim bData(4) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(Int16ToByte(CUShort(lBeginAddr)), 0, bData, 1, 2)
        Array.Copy(Int16ToByte(CUShort(lCount)), 0, bData, 3, 2)
        mProgressMaxCount = lCount
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordOnFlay
        mParValue = iRecordMode
        CreateFrame(8, 4, 0, 5, bData)
        Return True
    End Function
    ''' <summary>
    ''' Data packets (raw 56/4/0) are buffered, and progress advances by the value in bytes 0–1,
    ''' which GetRecordList reads as the packet's record count. A 2-byte end packet (56/4/255) makes
    ''' the handler parse the buffer and finish.
    ''' </summary>
    Sub ReadRecordOnFlay_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        If oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
            Dim bData() As Byte = oData.CmdData
            mSendTime = Now
            mDatabuf.Add(bData)
            Dim lAddr As Int64 = ByteToInt32(bData, 0, 2)
            ProgressAdd(oEvents, CInt(lAddr))
        ElseIf oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 255 And oData.DataLen = 2 Then
            Dim oColl As New Collection
            Dim oRecordList As List(Of Record) = GetRecordList()
            oColl.Add(mParValue, "RecordType")
            oColl.Add(oRecordList, "Record")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
            oRtn.Over = True
            mOver = True
        End If
    End Sub
    ''' <summary>
    ''' Card records are 24 bytes, built as RecordWater. System records use the default of 8 bytes,
    ''' built as RecordSystem. Any other type returns 0 and leaves oType unchanged.
    ''' </summary>
    Private Function GetRecordLen(iRecordMode As Record.eRecordType, ByRef oType As Type) As Int16
        Dim iByteLen As Integer = 8
        Select Case iRecordMode
            Case Record.eRecordType.eCardRecord
                oType = GetType(RecordWater)
                iByteLen = 24
            Case Record.eRecordType.eSystemRecord
                oType = GetType(RecordSystem)
            Case Else
                Return 0
        End Select
        Return CShort(iByteLen)
    End Function
    ''' <summary>
    ''' Uses mParValue as the record type and returns Nothing when that type has no length. Each
    ''' buffered packet holds a 2-byte count, then the 2-byte address of its first record, then
    ''' fixed-size records from byte 4. Records receive consecutive EventNum values starting at that
    ''' address, and the buffer is cleared afterwards.
    ''' </summary>
    Private Function GetRecordList() As List(Of Record)
        Dim oRecordList As New List(Of Record)
        Dim iByteLen As Integer
        Dim bData() As Byte
        Dim iAddr, iAllCount As Integer
        iAddr = 0
        Dim tRecordType As Type = GetType(Record)
        iByteLen = GetRecordLen(CType(mParValue, Record.eRecordType), tRecordType)
        If iByteLen = 0 Then Return Nothing
        For i As Integer = 0 To mDatabuf.Count - 1
            bData = mDatabuf(i)
            iAllCount = ByteToInt16(bData)
            iAddr = ByteToInt16(bData, 2)
            Dim sIndex As Integer = 4
            Dim bSingle(iByteLen - 1) As Byte
            Dim oRecordVary(iAllCount - 1) As Record
            For k As Integer = 0 To iAllCount - 1
                Array.Copy(bData, sIndex, bSingle, 0, iByteLen)
                oRecordVary(k) = CType(Activator.CreateInstance(tRecordType), Record)
                oRecordVary(k).EventNum = CUInt(iAddr)
                oRecordVary(k).SetBytes(CType(mParValue, Record.eRecordType), bSingle)
                sIndex = sIndex + iByteLen
                iAddr = iAddr + 1
                ' Stops before reading past the packet. For example, 24-byte records in a 52-byte
                ' packet are taken from offsets 4 and 28, and the next one would need 76 bytes, so
                ' the loop ends.
                If sIndex + iByteLen > bData.Length Then Exit For
            Next
            oRecordList.AddRange(oRecordVary)
        Next
        mDatabuf.Clear()
        Return oRecordList
    End Function
    ''' <summary>
    ''' Step 1 only sends the 8/1/0 counter request. A count of 0 means "every new record", as
    ''' ReadRecordStep1 treats it. Progress starts against 1 + lCount and is reset once the real
    ''' count is known.
    ''' </summary>
    Public Function ReadRecord(iRecordMode As Record.eRecordType, lCount As Integer) As Boolean  '指定获取记录条数
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
        mReadRecordMode = CInt(iRecordMode)
        mReadRecordMaxCount = lCount
        mReadRecordStep = 1
        mProgressMaxCount = 1 + lCount
        mDatabuf.Clear()
        CreateFrame(8, 1, 0)
        Return True
    End Function
    Private Sub DebugTime(sTitle As String)
        Dim iTimeOut As Double = Date.Now.Subtract(mSendTime).TotalMilliseconds
        Dim sText As String = String.Format("{1}指令接收间隔：{0}", iTimeOut, sTitle)
    End Sub
    ''' <summary>
    ''' The stored step decides how each reply is read. Step 1 waits for the counters, step 2
    ''' collects batch data, and step 3 waits for the pointer-update acknowledgement.
    ''' </summary>
    Public Sub ReadRecord_Return(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)
        Select Case mReadRecordStep
            Case 1
                If CheckDataType(oData, 8, 1, 0, 14) Then
                    ReadRecordStep1(oEvents, oData, oRtn)
                End If
            Case 2
                ' Batch data packets start with a 2-byte record count and a 2-byte start address.
                ' A packet is buffered and counted only when CheckRecordBeginNum accepts its start
                ' address. SetRecordNum then records the range received.
                If oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
                    Dim bData() As Byte = oData.CmdData
                    Dim iLen As UInt16 = ByteToInt16(bData, 0)
                    Dim lAddr As UInt16 = ByteToInt16(bData, 2)
                    If CheckRecordBeginNum(lAddr) Then
                        mDatabuf.Add(oData.CmdData)
                        ProgressAdd(oEvents, CInt(iLen))
                        SetRecordNum(lAddr, iLen)
                    End If
                    mSendTime = Date.Now
                ElseIf CheckDataType(oData, 8, 4, 255, 2) Then
                    If IsEndPacket() Then   '上条指令已把所有的记录读取完毕
                        If Not CheckRecordNum(mReadRecordModeByte, 40) Then
                            ReadRecordStep3(oRtn)
                            Exit Sub
                        End If
                    End If
                    CommandNex()
                    oRtn.SendNew = True
                End If
            Case 3
                ' Step 3 finishes on any 33/1 acknowledgement. mParValue is set to the record type
                ' first because GetRecordList reads the type from it, and the range list is
                ' dropped.
                Dim btrue As Boolean = oData.CmdType = 33 And oData.CmdIndex = 1
                If btrue Then
                    Dim oColl As New Collection
                    mParValue = mReadRecordMode
                    Dim oRecordList As List(Of Record) = GetRecordList()
                    oColl.Add(mParValue, "RecordType")
                    oColl.Add(oRecordList, "Record")
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
                    oRtn.Over = True
                    mOver = True
                    mRecordBeginNumList = Nothing
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Turns the counters for the requested type into a queue of 8/4/0 read frames of at most 40
    ''' records each. Reading starts one past the upload address, or one past the write address when
    ''' the wrap flag is set. The queue wraps from the end of storage back to address 1.
    ''' </summary>
    Private Sub ReadRecordStep1(oEvents As INConnectEvent, oData As NormalData, oRtn As CommandReturn)

        Dim iResult As Collection
        iResult = AnalyzeRecordInfo(oData)
        Dim keyBase As String = ConnectMain.GetRecordModeKey(CType(mReadRecordMode, Record.eRecordType))
        Dim iRecordAddr As Long = CLng(iResult(keyBase & "RecordAddr"))
        Dim iNewCount As Long = CLng(iResult(keyBase & "NewRecord"))
        Dim iUploadAddr As Integer = CInt(iResult(keyBase & "UploadAddr"))
        Dim iClrcle As Integer = CInt(iResult(keyBase & "Circle"))
        Dim iMaxCount As Integer = CInt(iResult(keyBase & "MaxCount"))
        Dim iEveryByLen As Integer
        ' No new records means the command finishes at once with an empty list and no frames are
        ' queued.
        If iNewCount = 0 Then
            oRtn.Over = True
            mOver = True
            Dim oColl As New Collection
            Dim oRecordList As New List(Of Record)
            oColl.Add(mReadRecordMode, "RecordType")
            oColl.Add(oRecordList, "Record")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oColl)
        Else
            ' The target becomes the new-record count whenever the request was 0 or larger than
            ' that count, and is then capped at capacity.
            If iNewCount < mReadRecordMaxCount Or mReadRecordMaxCount = 0 Then mReadRecordMaxCount = CInt(iNewCount)
            If mReadRecordMaxCount > iMaxCount Then mReadRecordMaxCount = iMaxCount
            iEveryByLen = 40
            If iClrcle > 0 Then iUploadAddr = CInt(iRecordAddr)

            iUploadAddr = iUploadAddr + 1
            Dim count As Integer = mReadRecordMaxCount

            mRecordBeginNumList = New Dictionary(Of UInt32, Byte)(mReadRecordMaxCount)
            mReadRecordModeByte = GetRecordNumOnType(CType(mReadRecordMode, Record.eRecordType))
            Do
                ' Each pass covers records up to the end of storage, limited by what is still
                ' wanted. For example, with capacity 1000, upload 950, write 30 and no wrap, there
                ' are 80 new records. Pass one queues (951, 40) and (991, 10). Address 1001 then
                ' wraps to 1, and pass two queues (1, 30).
                Dim iCountToEnd As Integer = iMaxCount - (iUploadAddr - 1)
                If iCountToEnd > mReadRecordMaxCount Then iCountToEnd = mReadRecordMaxCount
                ' Frames per pass = ceiling(records this pass ÷ 40). For example, 50 records need
                ' 2 frames.
                Dim iThisCommandCount As Integer = iCountToEnd \ iEveryByLen
                If iCountToEnd Mod iEveryByLen > 0 Then iThisCommandCount = iThisCommandCount + 1
                Dim readCount As Integer = 0
                Dim bData() As Byte
                Dim bP() As Byte
                ' Registers each contiguous range with the base class before its frames are
                ' queued.
                AddRecordNum(CUInt(iUploadAddr), CUInt(iCountToEnd))
                For i As Integer = 1 To iThisCommandCount
                    readCount = iEveryByLen
                    If readCount > iCountToEnd Then readCount = iCountToEnd
                    ReDim bData(4)
                    bData(0) = mReadRecordModeByte
                    bP = Int16ToByte(CUShort(iUploadAddr))
                    Array.Copy(bP, 0, bData, 1, 2)
                    bP = Int16ToByte(CUShort(readCount))
                    Array.Copy(bP, 0, bData, 3, 2)
                    CreateFrame(8, 4, 0, 5, bData)
                    iUploadAddr = iUploadAddr + readCount
                    mReadRecordMaxCount = mReadRecordMaxCount - readCount
                    iCountToEnd = iCountToEnd - readCount
                    If mReadRecordMaxCount <= 0 Then Exit For
                    If iCountToEnd <= 0 Then Exit For
                Next
                If mReadRecordMaxCount > 0 Then
                    ' After a pass ends at the end of storage the address is past capacity, so
                    ' reading continues from address 1 while records are still wanted.
                    If iUploadAddr >= iMaxCount Then
                        iUploadAddr = 1
                    End If
                Else
                    Exit Do
                End If
            Loop While True
            ' The last address queued is kept for ReadRecordStep3; in the example above it is 30.
            ' The target count is restored, and progress restarts at 2 against 1 + that count. The
            ' buffer is preallocated for half as many packets, and the first queued frame is sent.
            mRecordEndUploadAddr = CUInt(iUploadAddr - 1)
            mReadRecordMaxCount = count
            mReadRecordStep = 2
            mProgressMaxCount = 1 + mReadRecordMaxCount
            mProgressValue = 2.0R
            mDatabuf = New List(Of Byte())(mReadRecordMaxCount \ 2)
            oRtn.SendNew = True
            CommandNex()
        End If
    End Sub
    ''' <summary>
    ''' Builds the same 8/4/0 read frame for a range the base class asks to re-read: the record mode
    ''' byte, then a 2-byte start address and a 2-byte count. CUShort throws for a start above
    ''' 65535.
    ''' </summary>
    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, iReocrdMode As Byte)
        Dim bData(4) As Byte
        bData(0) = iReocrdMode
        Dim bP() As Byte = Int16ToByte(CUShort(iBeginNum))
        Array.Copy(bP, 0, bData, 1, 2)
        bP = Int16ToByte(iReadCount)
        Array.Copy(bP, 0, bData, 3, 2)
        CreateFrame(8, 4, 0, 5, bData)
    End Sub
    ''' <summary>
    ''' Sends 8/3/0 with the last address read and the wrap flag cleared, moving the device's upload
    ''' pointer past the records just collected. The step changes to 3 so the acknowledgement
    ''' completes the command.
    ''' </summary>
    Private Sub ReadRecordStep3(oRtn As CommandReturn)
        Dim bData(3) As Byte
        bData(0) = mReadRecordModeByte
        Dim tp() As Byte = Int16ToByte(CUShort(mRecordEndUploadAddr))
        Array.Copy(tp, 0, bData, 1, 2)
        bData(3) = 0
        CreateFrame(8, 3, 0, 4, bData)
        oRtn.SendNew = True
        CommandNex()
        mReadRecordStep = 3
    End Sub
End Class
End Namespace
