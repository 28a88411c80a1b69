' Builds and parses the command frames for one access-controller model. Each request has a public
' function and a matching _Return handler for its reply. A request function records the command
' code in mCommandCode, packs its arguments into a byte payload and passes it to CreateFrame with
' a command type, index and parameter. It returns False only when an argument check fails, and
' that happens before any frame is built. The _Return handler decides from each reply, through
' CheckDataType or IsOKData, whether the command is complete, mirrors that in oRtn.Over and mOver,
' and raises RaiseCommandAchieve with the decoded value. List and stream transfers (door
' passwords, cards, time groups, records, file upload) queue several frames or rewrite the active
' one, keep partial replies in mDatabuf, and move forward with CommandNex, oRtn.SendNew and
' ProgressAdd until the progress counters meet.
Imports QuabeRix.Packet.FC8800Packet

#Region "CommandReturn"
Namespace FC8900
''' <summary>
''' Extends the FC8800 command class, which supplies CreateFrame, CheckDataType, IsOKData,
''' CommandNex, ProgressAdd and the shared state (mCommandCode, mParValue, mOver, mBroadcast,
''' mDatabuf, mPacketDataList, the active packet and the progress counters). Replies come back with
''' the request type plus &amp;H30 (&amp;H31, &amp;H35, &amp;H37, &amp;H38), and plain
''' acknowledgements arrive as type &amp;H21 index 1.
''' </summary>
Public Class FC8900Command : Inherits QuabeRix.Command.FC8800Command

#Region "获取记录功能所需变量定义"
    ''' <summary>
    ''' Record type of the current record command. ClearRecordOnly, UpdateReocrdFlag,
    ''' UpdateReocrdEndFlag, ReadRecordOnFlay and ReadRecord set it. Their reply handlers and
    ''' GetRecordList read it back to choose the record class, the entry length and the RecordType
    ''' reported with the result.
    ''' </summary>
    Private mRecordMode As Record.eRecordType
    ''' <summary>
    ''' Stage of the ReadRecord state machine. ReadRecord sets 1 while waiting for the record info,
    ''' ReadRecordStep1 sets 2 while collecting record packets, and ReadRecordStep3 sets 3 while
    ''' waiting for the acknowledgement of the upload-pointer update. ReadRecord_Return does nothing
    ''' for any other value.
    ''' </summary>
    Private mReadRecordStep As Integer = 0

    ''' <summary>
    ''' Number of records ReadRecord was asked for. ReadRecordStep1 first clips it to the new-record
    ''' count and the capacity, then uses it up while splitting the range into frames. Afterwards it
    ''' restores the clipped value so that the value can size the progress total.
    ''' </summary>
    Private mReadRecordMaxCount As Integer
    ''' <summary>
    ''' Largest number of records asked for in one read frame. It is 20 by default, and the
    ''' three-argument ReadRecord keeps it between 20 and 400.
    ''' </summary>
    Private mReadRecordSinglePacketMax As Integer
#End Region

    ''' <summary>
    ''' Passes the connection description to the base class. No FC8900-specific state is prepared
    ''' here, so the record and file fields start at their declared defaults.
    ''' </summary>
    Public Sub New(ByVal oInfo As QuabeRix.Connect.ConnectInfo)
        MyBase.New(oInfo)
    End Sub

    ''' <summary>
    ''' Model name reported by this command class.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "FC8900"
        End Get
    End Property

#Region "序列号设置"
    ''' <summary>
    ''' Writes a 16-character serial number. The call is refused unless sPassword equals the fixed
    ''' hex literal and the serial is exactly 16 characters. The 24-byte payload places the 8
    ''' decoded literal bytes around the serial: bytes 0–4 are literal bytes 0–4, bytes 5–20 are the
    ''' serial, and bytes 21–23 are literal bytes 5–7.
    ''' </summary>
    Public Overloads Function WriteSN(ByVal sSN As String, ByVal sPassword As String) As Boolean
        If sPassword <> "032FC0A65057BFB7" Then Return False
        If sSN.Length <> 16 Then Return False
        Dim tPassword As Byte() = ModTool.HexToByte("032FC0A65057BFB7")
        Dim tSN As Byte() = ModTool.gASCII.GetBytes(sSN)
        ' The character count and the byte count are checked separately. This second guard catches
        ' any gASCII encoding that does not give one byte per character, because the payload
        ' offsets assume exactly 16 serial bytes.
        If tSN.Length <> 16 Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bData() As Byte = New Byte(23) {}
        Array.Copy(tPassword, bData, 5)
        Array.Copy(tSN, 0, bData, 5, 16)
        Array.Copy(tPassword, 5, bData, 21, 3)
        ' Sent as command type 1, index 1, parameter 0. The reply only has to be an
        ' acknowledgement, which IsOKData recognises.
        CreateFrame(1, 1, 0, bData.Length, bData)
        Return True
    End Function
    Public Overloads Sub WriteSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' IsOKData decides whether this reply is the acknowledgement for the command. The handlers
        ' in this class copy the outcome into both oRtn.Over and mOver, so the two agree after
        ' each reply.
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Broadcast form of WriteSN. It uses the same password and length checks and the same 24-byte
    ''' layout, but a different fixed literal and the frame header 193, 209, 247 instead of 1, 1, 0.
    ''' </summary>
    Public Overloads Function WriteSN_Bro(ByVal sSN As String, ByVal sPassword As String) As Boolean
        If sPassword <> "FC656533FFCF3592" Then Return False
        If sSN.Length <> 16 Then Return False
        Dim tPassword As Byte() = ModTool.HexToByte("FC656533FFCF3592")
        Dim tSN As Byte() = ModTool.gASCII.GetBytes(sSN)
        If tSN.Length <> 16 Then Return False
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
        mParValue = sSN
        Dim bData() As Byte = New Byte(23) {}
        Array.Copy(tPassword, bData, 5)
        Array.Copy(tSN, 0, bData, 5, 16)
        Array.Copy(tPassword, 5, bData, 21, 3)
        CreateFrame(193, 209, 247, bData.Length, bData)
        ' Marks the command as broadcast once the frame exists. ReadSN, the password and TCP
        ' commands and the network-number commands set the same flag from their bBroadcast
        ' argument instead.
        mBroadcast = True
        Return True
    End Function
    Public Overloads Sub WriteSN_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Requests the serial number, optionally as a broadcast. The reply is accepted only as type 1,
    ''' index 2, parameter 0 with 16 data bytes.
    ''' </summary>
    Public Overloads Function ReadSN(ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSN
        CreateFrame(1, 2, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' A reply with the wrong header or length leaves the command open, and the handler returns
        ' before decoding anything.
        oRtn.Over = CheckDataType(oData, 1, 2, 0, 16)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        ' The 16 bytes are turned back into text with the same gASCII encoding that WriteSN uses,
        ' so a value written there reads back unchanged.
        Dim sSN As String = ModTool.gASCII.GetString(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sSN)
    End Sub
#End Region

#Region "登录及设置通讯密码"
    ''' <summary>
    ''' Sets the connection password. CheckHexLen brings the text to 8 hex characters, and HexToByte
    ''' turns those into the 4 payload bytes. The normalised text is kept in both mNewPassword and
    ''' mParValue.
    ''' </summary>
    Public Overloads Function WriteConnPassword(ByVal sPassword As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword
        mNewPassword = ModTool.CheckHexLen(sPassword, 8)
        mParValue = mNewPassword
        Dim bPasswordByte() As Byte = ModTool.HexToByte(mNewPassword)
        CreateFrame(1, 3, 0, 4, bPasswordByte)
        Return True
    End Function
    Public Overloads Sub WriteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    ''' <summary>
    ''' Reads the connection password. The check password is brought to 14 hex characters, which
    ''' gives the 7-byte payload that the frame declares.
    ''' </summary>
    Public Overloads Function ReadConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
        Dim bPasswordByte() As Byte = ModTool.HexToByte(ModTool.CheckHexLen(sCheckPassword, 14))
        CreateFrame(1, 4, 0, 7, bPasswordByte)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub ReadConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be exactly 4 bytes under type 1, index 4, parameter 0.
        oRtn.Over = CheckDataType(oData, 1, 4, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        ' The 4 returned bytes become an 8-character hex string, the same form that
        ' WriteConnPassword accepts.
        Dim sPassword As String = ModTool.ByteToHex(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sPassword)
    End Sub

    ''' <summary>
    ''' Clears the connection password. The 7-byte check password is the payload, and mNewPassword
    ''' is set to eight F characters, the value recorded for the password after deletion.
    ''' </summary>
    Public Overloads Function DeleteConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteConnPassword
        mNewPassword = New String("F"c, 8)
        Dim bPasswordByte() As Byte = ModTool.HexToByte(ModTool.CheckHexLen(sCheckPassword, 14))
        CreateFrame(1, 5, 0, 7, bPasswordByte)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub DeleteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    '---------------------------------------------------------------------------
    Public Overloads Function GetTCPInfo(ByVal bBroadcast As Boolean) As Boolean
        ' Reads the network settings, optionally as a broadcast.
        mCommandCode = ConnectMain.eCommandCode.cmdGetTCPInfo
        CreateFrame(1, 6, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub GetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be exactly 137 bytes. TCPInfo_FC8000.SetByte parses that whole block into
        ' the object raised as the result.
        oRtn.Over = CheckDataType(oData, 1, 6, 0, 137)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oTCPInfo As New TCPInfo_FC8000
        oTCPInfo.SetByte(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTCPInfo)
    End Sub

    Public Overloads Function SetTCPInfo(ByVal oTCP As TCPInfo, ByVal bBroadcast As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTCPInfo
        ' The argument is narrowed to TCPInfo_FC8000 by plain assignment, so it must be an
        ' instance of that class; any other TCPInfo makes the conversion throw before a frame is
        ' built. GetBytes supplies both the payload and its length.
        Dim tTCP As TCPInfo_FC8000 = oTCP
        Dim bData() As Byte = tTCP.GetBytes()
        CreateFrame(1, 6, 1, bData.Length, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub SetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "设备注册"
    ''' <summary>
    ''' Reads the registration deadline with type 1, index 7, parameter 0.
    ''' </summary>
    Public Overloads Function ReadEquptDeadline() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptDeadline
        CreateFrame(1, 7, 0)
        Return True
    End Function
    Public Overloads Sub ReadEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is accepted only with 2 data bytes.
        oRtn.Over = CheckDataType(oData, 1, 7, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim lDeadline As Long = ModTool.ByteToInt32(oData.CmdData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDeadline)
    End Sub

    Public Overloads Function WriteEquptDeadline(ByVal lDeadline As Long) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteEquptDeadline
        ' The deadline travels as two bytes. Under Visual Basic's default overflow checking,
        ' CUShort throws for values outside 0 to 65535, so out-of-range input fails before
        ' CreateFrame runs.
        CreateFrame(1, 7, 1, 2, ModTool.Int16ToByte(CUShort(lDeadline)))
        Return True
    End Function
    Public Overloads Sub WriteEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "设备信息"
    ''' <summary>
    ''' Reads the firmware version as 4 ASCII characters.
    ''' </summary>
    Public Overloads Function ReadEquptVer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
        CreateFrame(1, 8, 0)
        Return True
    End Function
    Public Overloads Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 8, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim sEquptVer As String = ModTool.gASCII.GetString(oData.CmdData)
        ' The four characters are split 2+2 into an integer part and a fraction, so "0123" becomes
        ' "01.23" and then 1.23. The invariant culture keeps the dot as the decimal separator
        ' whatever the machine's locale. Non-digit characters make Double.Parse throw.
        Dim dEquptVer As Double = Double.Parse(Mid(sEquptVer, 1, 2) & "." & Mid(sEquptVer, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, dEquptVer)
    End Sub

    ''' <summary>
    ''' Reads runtime statistics with type 1, index 9.
    ''' </summary>
    Public Overloads Function ReadSystemState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSystemState
        CreateFrame(1, 9, 0)
        Return True
    End Function
    Public Overloads Sub ReadSystemState_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be exactly 18 bytes, because the offsets below reach byte 17.
        oRtn.Over = CheckDataType(oData, 1, 9, 0, 18)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim tByte() As Byte

        ' Bytes 0–5 hold three two-byte counters (run days, format count, restart count), and byte
        ' 6 holds the UPS flag.
        Dim iRunDay As UShort = ModTool.ByteToInt16(bData, 0)
        Dim iFormatCount As UShort = ModTool.ByteToInt16(bData, 2)
        Dim iRestartCount As UShort = ModTool.ByteToInt16(bData, 4)
        Dim iUPS As Byte = bData(6)

        tByte = bData.Copy(7, 2)
        ' Temperature is stored as sign and magnitude: byte 8 is the value, and a zero in byte 7
        ' makes it negative. Bytes {0, 15} give -15, and {1, 15} give 15.
        Dim iTemperature As Integer = tByte(1)
        If tByte(0) = 0 Then iTemperature *= -1

        tByte = bData.Copy(9, 7)
        ' Bytes 9–15 are a 7-byte BCD timestamp, decoded with the same routine that ReadTime uses.
        Dim dStartTime As DateTime = ModTool.BCDToDate_FC8800(tByte)

        tByte = bData.Copy(16, 2)

        ' Voltage is two integers joined by a dot, so {12, 5} becomes "12.5". The second byte is
        ' printed without padding, so {12, 50} also parses to 12.5.
        Dim sVoltage As String = String.Format("{0}.{1}", tByte(0), tByte(1))
        Dim dVoltage As Single = Single.Parse(sVoltage, System.Globalization.CultureInfo.InvariantCulture)

        ' Results are anonymous types, so the event consumer reaches their fields by late binding.
        ' The raw 18 bytes are passed along as Data.
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, _
                                    New With {.Data = bData _
                                              , .RunDay = iRunDay _
                                              , .FormatCount = iFormatCount _
                                              , .RestartCount = iRestartCount _
                                              , .UPS = iUPS _
                                              , .Temperature = iTemperature _
                                              , .StartTime = dStartTime _
                                              , .Voltage = dVoltage _
                                              })
    End Sub
#End Region

#Region "系统参数设置"
    ''' <summary>
    ''' Parameter &amp;HFF reads the whole system-parameter block in one request.
    ''' </summary>
    Public Overloads Function ReadSystemPar() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSystemPar
        CreateFrame(1, 10, &HFF)
        Return True
    End Function
    Public Overloads Sub ReadSystemPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be 92 bytes under type 1, index 10, parameter 255.
        oRtn.Over = CheckDataType(oData, 1, 10, 255, 92)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData

        ' Offsets in the 92-byte block are: record mode 0, keyboard 1, lock interaction 6–9, fire
        ' alarm 10, open alarm 11, reader interval 12–13, broadcast switches 14–23, reader check
        ' 24, buzzer 25, smog 26, door limits 27–66, theft alarm 67–79, check in/out 80, card
        ' period 81, and read-card speech 82–91. Bytes 2–5 have no named field but remain in Data.
        ' Each sub-block matches the reply to its own single-field read, so the same parsers serve
        ' both.
        Dim oValue = New With {.Data = bData,
                               .RecordMode = bData(0),
                               .Keyboard = bData(1),
                               .LockInteraction = bData.Copy(6, 4),
                               .FireAlarm = bData(10),
                               .OpenAlarm = bData(11),
                               .ReaderIntervalTime = bData.ToInt16(12),
                               .SpeakOpen = bData.Copy(14, 10),
                               .ReaderCheckMode = bData(24),
                               .BuzzerMode = bData(25),
                               .SmogAlarmMode = bData(26),
                               .EnterDoorLimit = GetEnterDoorLimitParDecompile(bData.Copy(27, 40)),
                               .TheftAlarmPar = GetTheftAlarmParDecompile(bData.Copy(67, 13)),
                               .CheckInOutPar = bData(80),
                               .CardPeriodSpeak = bData(81),
                               .ReadCardSpeak = GetReadCardSpeakParDecompile(bData.Copy(82, 10))
                              }

        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteRecordMode(ByVal lMode As Byte) As Boolean
        ' Writes the record mode. Each single system parameter uses index 10, with parameter n to
        ' write and n + &H80 to read (here 1 and &H81). Every write/read pair down to the
        ' read-card speech settings follows this pairing.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdWriteRecordMode
        CreateFrame(1, 10, 1, 1, bData)
        Return True
    End Function
    Public Overloads Sub WriteRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadRecordMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordMode
        CreateFrame(1, 10, &H81)
        Return True
    End Function
    Public Overloads Sub ReadRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' A one-byte reply is raised as the raw byte; no mapping to named modes is done here.
        oRtn.Over = CheckDataType(oData, 1, 10, &H81, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteKeyboard(ByVal iPar As Byte) As Boolean
        ' Keyboard setting: one byte under index 10, parameter 2, read back with &H82.
        Dim bData() As Byte = {iPar}
        mCommandCode = ConnectMain.eCommandCode.cmdWriteKeyboard
        CreateFrame(1, 10, 2, 1, bData)
        Return True
    End Function
    Public Overloads Sub WriteKeyboard_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadKeyboard() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadKeyboard
        CreateFrame(1, 10, &H82)
        Return True
    End Function
    Public Overloads Sub ReadKeyboard_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H82, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteLockInteraction(ByVal bDoors() As Boolean) As Boolean
        ' Four bytes are built, one per door, from the first four entries of bDoors. An array with
        ' fewer than four entries throws, and extra entries are ignored.
        Dim bData(3) As Byte
        For i As Integer = 0 To 3
            bData(i) = ModTool.BoolToByte(bDoors(i))
        Next
        mCommandCode = ConnectMain.eCommandCode.cmdWriteLockInteraction
        ' Parameter 4 writes the lock-interaction flags. The matching read, &H84, returns the same
        ' four bytes.
        CreateFrame(1, 10, 4, 4, bData)
        Return True
    End Function
    Public Overloads Sub WriteLockInteraction_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadLockInteraction() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadLockInteraction
        CreateFrame(1, 10, &H84)
        Return True
    End Function
    Public Overloads Sub ReadLockInteraction_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H84, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        ' The four per-door bytes are raised as the raw array, not converted back to Boolean.
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteFireAlarm(ByVal lMode As Byte) As Boolean
        ' Fire-alarm option: one byte under parameter 5, read back with &H85.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdWriteFireAlarm
        CreateFrame(1, 10, 5, 1, bData)
        Return True
    End Function
    Public Overloads Sub WriteFireAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadFireAlarm() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadFireAlarm
        CreateFrame(1, 10, &H85)
        Return True
    End Function
    Public Overloads Sub ReadFireAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H85, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteOpenAlarm(ByVal lMode As Byte) As Boolean
        ' Open-alarm option: one byte under parameter 6, read back with &H86.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdWriteOpenAlarm
        CreateFrame(1, 10, &H6, 1, bData)
        Return True
    End Function
    Public Overloads Sub WriteOpenAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadOpenAlarm() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadOpenAlarm
        CreateFrame(1, 10, &H86)
        Return True
    End Function
    Public Overloads Sub ReadOpenAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H86, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteReaderIntervalTime(ByVal iTime As UShort) As Boolean
        ' The interval is sent as two bytes in ModTool's byte order and read back with the
        ' matching ByteToInt16.
        Dim bData() As Byte = ModTool.Int16ToByte(iTime)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteReaderIntervalTime
        CreateFrame(1, 10, &H7, 2, bData)
        Return True
    End Function
    Public Overloads Sub WriteReaderIntervalTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadReaderIntervalTime() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadReaderIntervalTime
        CreateFrame(1, 10, &H87)
        Return True
    End Function
    Public Overloads Sub ReadReaderIntervalTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be exactly 2 bytes before ByteToInt16 decodes it.
        oRtn.Over = CheckDataType(oData, 1, 10, &H87, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim lTime As UShort = ModTool.ByteToInt16(bData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lTime)
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function SetBroadcast(ByVal bSwitch() As Byte) As Boolean
        ' Broadcast switches are a fixed 10-byte field. The input is copied and padded with zeros,
        ' so 3 input bytes are followed by 7 zeros. Arrays longer than 10 are not cut here, while
        ' the frame still declares length 10.
        Dim bPacketData As New List(Of Byte)(10)
        bPacketData.AddRange(TryCast(bSwitch.Clone, Byte()))
        If bPacketData.Count < 10 Then
            Dim iCount As Integer = 10 - bPacketData.Count
            For i As Integer = 1 To iCount
                bPacketData.Add(0)
            Next
        End If
        mCommandCode = ConnectMain.eCommandCode.cmdSetBroadcast
        CreateFrame(1, 10, 8, 10, bPacketData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetBroadcast_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function GetBroadcast() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetBroadcast
        CreateFrame(1, 10, &H88)
        Return True
    End Function
    Public Overloads Sub GetBroadcast_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must carry the same 10 switch bytes; they are raised unchanged.
        oRtn.Over = CheckDataType(oData, 1, 10, &H88, 10)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData)
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function SetReaderCheckMode(ByVal lMode As Byte) As Boolean
        ' Reader check mode: one byte under parameter 9, read back with &H89.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderCheckMode
        CreateFrame(1, 10, 9, 1, bData)
        Return True
    End Function
    Public Overloads Sub SetReaderCheckMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadReaderCheckMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadReaderCheckMode
        CreateFrame(1, 10, &H89)
        Return True
    End Function
    Public Overloads Sub ReadReaderCheckMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H89, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function SetBuzzer(ByVal lMode As Byte) As Boolean
        ' Buzzer mode: one byte under parameter &HA, read back with &H8A.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdSetBuzzer
        CreateFrame(1, 10, &HA, 1, bData)
        Return True
    End Function
    Public Overloads Sub SetBuzzer_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetBuzzer() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetBuzzer
        CreateFrame(1, 10, &H8A)
        Return True
    End Function
    Public Overloads Sub GetBuzzer_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H8A, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteSmogAlarmMode(ByVal lMode As Byte) As Boolean
        ' Smog alarm mode: one byte under parameter &HB, read back with &H8B.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSmogAlarmMode
        CreateFrame(1, 10, &HB, 1, bData)
        Return True
    End Function
    Public Overloads Sub WriteSmogAlarmMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function ReadSmogAlarmMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSmogAlarmMode
        CreateFrame(1, 10, &H8B)
        Return True
    End Function
    Public Overloads Sub ReadSmogAlarmMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H8B, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteEnterDoorLimit(ByVal iShareDoorLimit As UInteger, ByVal iDoorLimit() As UInteger, ByVal iEnterTotal() As UInteger) As Boolean
        ' Builds 36 bytes: the shared door limit, then four per-door limits, then four per-door
        ' entry totals, each a 4-byte number. Both arrays need at least four entries. Unlike the
        ' 40-byte block that the read returns, there is no shared entry total between the limits
        ' and the totals.
        Dim bData As New List(Of Byte)(36)
        bData.AddRange(ModTool.Int32ToByte(iShareDoorLimit))
        For i As Integer = 0 To 3
            bData.AddRange(ModTool.Int32ToByte(iDoorLimit(i)))
        Next
        For i As Integer = 0 To 3
            bData.AddRange(ModTool.Int32ToByte(iEnterTotal(i)))
        Next
        mCommandCode = ConnectMain.eCommandCode.cmdWriteEnterDoorLimit
        CreateFrame(1, 10, 12, 36, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub WriteEnterDoorLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function ReadEnterDoorLimit() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadEnterDoorLimit
        CreateFrame(1, 10, &H8C)
        Return True
    End Function
    Public Overloads Sub ReadEnterDoorLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The 40-byte reply has the same layout as bytes 27–66 of the full system-parameter block.
        oRtn.Over = CheckDataType(oData, 1, 10, &H8C, 40)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, GetEnterDoorLimitParDecompile(bData))
    End Sub

    ''' <summary>
    ''' Parses the 40-byte door-limit block. Bytes 0–3 are the shared limit, bytes 4–19 are four
    ''' door limits read with a running offset, and bytes 20–39 go to the entry-total helper below.
    ''' Only the first 40 bytes are read.
    ''' </summary>
    Private Function GetEnterDoorLimitParDecompile(ByVal bData() As Byte) As Object
        Dim iShareDoorLimit As UInteger
        Dim iDoorLimit(3) As UInteger
        Dim i As Integer = 0
        iShareDoorLimit = bData.ToInt32(i, 4)
        i += 4
        For x As Integer = 0 To 3
            iDoorLimit(x) = bData.ToInt32(i, 4)
            i += 4
        Next
        Dim oEnterTotalDecompile As Object = EnterTotalDecompile(bData.Copy(i, 20))

        ' The helper returns Object, so ShareEnterTotal and EnterTotal are reached through late
        ' binding. Renaming those fields in the helper would fail only at run time, not at compile
        ' time.
        Dim oResult = New With {.Data = bData, .ShareDoorLimit = iShareDoorLimit, .DoorLimit = iDoorLimit _
                        , .ShareEnterTotal = oEnterTotalDecompile.ShareEnterTotal _
                        , .EnterTotal = oEnterTotalDecompile.EnterTotal _
                        }
        Return oResult
    End Function

    ''' <summary>
    ''' Reads 20 bytes as one shared entry total followed by four per-door totals, 4 bytes each.
    ''' Besides the door-limit parser, GetState_Return uses it for bytes 30–49 of its reply.
    ''' </summary>
    Private Function EnterTotalDecompile(ByVal b() As Byte) As Object
        Dim i As Integer = 0
        Dim iShareEnterTotal As UInteger
        Dim iEnterTotal(3) As UInteger
        iShareEnterTotal = b.ToInt32(i, 4)
        i += 4
        For x As Integer = 0 To 3
            iEnterTotal(x) = b.ToInt32(i, 4)
            i += 4
        Next
        Dim oReturnValue = New With {.ShareEnterTotal = iShareEnterTotal _
                                     , .EnterTotal = iEnterTotal _
                                   }
        Return oReturnValue
    End Function
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteTheftAlarmPar(ByVal bOpen As Boolean, ByVal lInTime As Byte, _
                                                 ByVal lOutTime As Byte, ByVal sBeginPassword As String, _
                                                 ByVal sClosePassword As String, ByVal lAlarmTime As UInt16) As Boolean
        ' Both passwords must pass ModTool.IsNum, otherwise nothing is sent and the function
        ' returns False. Each password is brought to 8 hex characters and so becomes 4 bytes.
        Dim bData As List(Of Byte)
        If ModTool.IsNum(sBeginPassword) = True Then
            sBeginPassword = ModTool.CheckHexLen(sBeginPassword, 8)
        Else
            Return False
        End If
        If ModTool.IsNum(sClosePassword) = True Then
            sClosePassword = ModTool.CheckHexLen(sClosePassword, 8)
        Else
            Return False
        End If
        ' 13 bytes in this order: enable flag, in time, out time, 4-byte begin password, 4-byte
        ' close password, 2-byte alarm time (1+1+1+4+4+2).
        bData = New List(Of Byte)(13)
        bData.Add(ModTool.BoolToByte(bOpen))
        bData.Add(lInTime)
        bData.Add(lOutTime)
        bData.AddRange(ModTool.HexToByte(sBeginPassword))
        bData.AddRange(ModTool.HexToByte(sClosePassword))
        bData.AddRange(ModTool.Int16ToByte(lAlarmTime))
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTheftAlarmPar
        CreateFrame(1, 10, 14, 13, bData.ToArray)
        Return True
    End Function

    Public Overloads Function WriteTheftAlarmParByBuf(ByVal bBuf() As Byte) As Boolean
        ' Sends a caller-built 13-byte block in the WriteTheftAlarmPar layout, without the numeric
        ' password checks. The declared length stays 13 whatever bBuf holds.
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTheftAlarmPar
        CreateFrame(1, 10, 14, 13, bBuf)
        Return True
    End Function

    Public Overloads Sub WriteTheftAlarmPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function ReadTheftAlarmPar() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadTheftAlarmPar
        CreateFrame(1, 10, &H8E)
        Return True
    End Function
    Public Overloads Sub ReadTheftAlarmPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be 13 bytes, the same size as the theft block inside the full system
        ' parameters.
        oRtn.Over = CheckDataType(oData, 1, 10, &H8E, 13)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, GetTheftAlarmParDecompile(bData))
    End Sub

    ''' <summary>
    ''' Reverses the WriteTheftAlarmPar layout. The passwords come back as hex text of bytes 3–6 and
    ''' 7–10, and the alarm time comes from bytes 11–12.
    ''' </summary>
    Private Function GetTheftAlarmParDecompile(ByVal b() As Byte) As Object
        Dim oValue = New With {.Data = b _
                               , .Open = b(0) _
                               , .InTime = b(1) _
                               , .OutTime = b(2) _
                               , .BeginPassword = b.Copy(3, 4).ToHex() _
                               , .ClosePassword = b.Copy(7, 4).ToHex() _
                               , .AlarmTime = b.ToInt16(11) _
                               }
        Return oValue
    End Function
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteCheckInOutPar(ByVal lMode As Byte) As Boolean
        ' Check in/out option: one byte under parameter &HF, read back with &H8F.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdWriteCheckInOutPar
        CreateFrame(1, 10, &HF, 1, bData)
        Return True
    End Function
    Public Overloads Sub WriteCheckInOutPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadCheckInOutPar() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadCheckInOutPar
        CreateFrame(1, 10, &H8F)
        Return True
    End Function
    Public Overloads Sub ReadCheckInOutPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H8F, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteCardPeriodSpeak(ByVal lMode As Byte) As Boolean
        ' Card period speech: one byte under parameter &H10, read back with &H90.
        Dim bData() As Byte = {lMode}
        mCommandCode = ConnectMain.eCommandCode.cmdWriteCardPeriodSpeak
        CreateFrame(1, 10, &H10, 1, bData)
        Return True
    End Function
    Public Overloads Sub WriteCardPeriodSpeak_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function ReadCardPeriodSpeak() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadCardPeriodSpeak
        CreateFrame(1, 10, &H90)
        Return True
    End Function
    Public Overloads Sub ReadCardPeriodSpeak_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 10, &H90, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData(0))
    End Sub
    '---------------------------------------------------------------------------------
    Public Overloads Function WriteReadCardSpeak(ByVal bOpen As Boolean, ByVal lMsgIndex As Byte, _
                                                 ByVal dBeginDate As DateTime, _
                                                 ByVal dEndDate As DateTime) As Boolean
        ' Ten bytes: enable flag, message index, then begin and end dates as 4 bytes each.
        ' Formatting with yyMMddHH and reading the digits as hex stores each two-digit field as
        ' one BCD byte, so hour 14 becomes &H14. Minutes and seconds are dropped.
        Dim bData As List(Of Byte)
        Dim sBeginSecond As String
        Dim sEndSecond As String

        sBeginSecond = dBeginDate.ToString("yyMMddHH")
        sEndSecond = dEndDate.ToString("yyMMddHH")
        bData = New List(Of Byte)(10)
        bData.Add(ModTool.BoolToByte(bOpen))
        bData.Add(lMsgIndex)
        bData.AddRange(ModTool.HexToByte(sBeginSecond))
        bData.AddRange(ModTool.HexToByte(sEndSecond))
        mCommandCode = ConnectMain.eCommandCode.cmdWriteReadCardSpeak
        CreateFrame(1, 10, 17, 10, bData.ToArray)
        Return True
    End Function
    ''' <summary>
    ''' Raw form of WriteReadCardSpeak. The caller's 10 bytes go out as they are, with no date
    ''' formatting.
    ''' </summary>
    Public Overloads Function WriteReadCardSpeakByBuf(ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteReadCardSpeak
        CreateFrame(1, 10, 17, 10, bBuf)
        Return True
    End Function
    Public Overloads Sub WriteReadCardSpeak_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadReadCardSpeak() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadReadCardSpeak
        CreateFrame(1, 10, &H91)
        Return True
    End Function
    Public Overloads Sub ReadReadCardSpeak_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be 10 bytes, matching bytes 82–91 of the full system-parameter block.
        oRtn.Over = CheckDataType(oData, 1, 10, &H91, 10)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, GetReadCardSpeakParDecompile(bData))
    End Sub

    ''' <summary>
    ''' Both dates start as DateTime.MinValue. Each is replaced only if its BCD bytes form a real
    ''' date, with the year taken as 2000 plus the first byte.
    ''' </summary>
    Private Function GetReadCardSpeakParDecompile(ByVal bData() As Byte) As Object
        Dim tValue = New With {.Data = bData _
                               , .Open = bData(0) _
                               , .MsgIndex = bData(1) _
                               , .BeginDate = DateTime.MinValue _
                               , .EndDate = DateTime.MinValue _
                               }
        Dim bDateData() As Byte = ModTool.BCDToByte(bData.Copy(2, 4))

        ' An invalid stored date, such as month 0 or bytes that decode out of range, makes the
        ' DateTime constructor throw. The exception is swallowed, so that date keeps MinValue
        ' while the other can still be parsed.
        Try
            tValue.BeginDate = New DateTime(2000 + bDateData(0), bDateData(1), bDateData(2), bDateData(3), 0, 0)
        Catch ex As Exception
        End Try

        bDateData = ModTool.BCDToByte(bData.Copy(6, 4))
        Try
            tValue.EndDate = New DateTime(2000 + bDateData(0), bDateData(1), bDateData(2), bDateData(3), 0, 0)
        Catch ex As Exception
        End Try

        Return tValue
    End Function
#End Region

#Region "视频监控"
    Public Overloads Function BeginWatch(Optional ByVal bBroadcast As Boolean = False) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch
        ' Monitoring uses index 11: parameter 0 starts it, 1 stops it, 2 reads its state, and 16
        ' and 17 are the broadcast start and stop.
        CreateFrame(1, 11, 0)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub BeginWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function CloseWatch(Optional ByVal bBroadcast As Boolean = False) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch
        CreateFrame(1, 11, 1)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub CloseWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadWatchState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadWatchState
        CreateFrame(1, 11, 2)
        Return True
    End Function
    Public Overloads Sub ReadWatchState_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The state reply is one byte, raised raw.
        oRtn.Over = CheckDataType(oData, 1, 11, 2, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    '-------------------------------------------------------------------------
    Public Overloads Function BeginWatch_Bro() As Boolean
        ' Broadcast monitoring start. mOver is set True as soon as the frame is built, so the
        ' command already counts as over before any reply. The return handler still accepts an
        ' acknowledgement.
        mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch_Bro
        CreateFrame(1, 11, 16)
        mBroadcast = True
        mOver = True
        Return True
    End Function
    Public Overloads Sub BeginWatch_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function CloseWatch_Bro() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch_Bro
        ' Broadcast monitoring stop, handled the same way as the broadcast start.
        CreateFrame(1, 11, 17)
        mBroadcast = True
        mOver = True
        Return True
    End Function
    Public Overloads Sub CloseWatch_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "报警状态"
    Public Overloads Function SendFireAlarm() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSendFireAlarm
        ' Alarm commands use index 12. Parameters 0, 1 and 2 start, stop and read the fire alarm,
        ' and 16, 17 and 18 do the same for the smog alarm.
        CreateFrame(1, 12, 0)
        Return True
    End Function
    Public Overloads Sub SendFireAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function CloseFireAlarm() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseFireAlarm
        CreateFrame(1, 12, 1)
        Return True
    End Function
    Public Overloads Sub CloseFireAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadFireAlarmState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadFireAlarmState
        CreateFrame(1, 12, 2)
        Return True
    End Function
    Public Overloads Sub ReadFireAlarmState_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The fire-alarm state reply is a single byte.
        oRtn.Over = CheckDataType(oData, 1, 12, 2, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    '-----------------------------------------------------------------------------
    Public Overloads Function SendSmogAlarm() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSendSmogAlarm
        CreateFrame(1, 12, 16)
        Return True
    End Function
    Public Overloads Sub SendSmogAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function CloseSmogAlarm() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseSmogAlarm
        CreateFrame(1, 12, 17)
        Return True
    End Function
    Public Overloads Sub CloseSmogAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadSmogAlarmState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadSmogAlarmState
        CreateFrame(1, 12, 18)
        Return True
    End Function
    Public Overloads Sub ReadSmogAlarmState_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The smog-alarm state reply is a single byte.
        oRtn.Over = CheckDataType(oData, 1, 12, 18, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
    '-----------------------------------------------------------------------------

    Public Overloads Function CloseAlarm(ByVal iDoor As Byte, ByVal bAlarmFlg As BitArray) As Boolean
        ' The payload is the door byte followed by the alarm flags packed into 2 bytes.
        ' BitArray.CopyTo puts flag 0 into the lowest bit of byte 0, and the reverse then puts
        ' flags 8–15 first. With flags 0 and 9 set, CopyTo gives {&H01, &H02}, which is sent as
        ' {&H02, &H01}. A BitArray longer than 16 bits does not fit the 2-byte buffer and makes
        ' CopyTo throw.
        mCommandCode = ConnectMain.eCommandCode.cmdCloseAlarm
        Dim bData As New List(Of Byte)(3)
        Dim bNewValue As Byte() = New Byte(1) {}
        bData.Add(iDoor)
        bAlarmFlg.CopyTo(bNewValue, 0)
        Array.Reverse(bNewValue)
        bData.AddRange(bNewValue)
        ' Sent under index 13 with the 3-byte payload; only an acknowledgement is expected.
        CreateFrame(1, 13, 0, 3, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub CloseAlarm_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "取设备状态"
    ''' <summary>
    ''' Reads the full device state with type 1, index 14, parameter 0.
    ''' </summary>
    Public Overloads Function GetState() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetState
        CreateFrame(1, 14, 0)
        Return True
    End Function
    Public Overloads Sub GetState_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be exactly 52 bytes.
        oRtn.Over = CheckDataType(oData, 1, 14, 0, 52)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        ' Offsets are: relays 0–3, long-open 4–7, door sensors 8–11, door alarms 12–15, alarm byte
        ' 16, locks 17–24, port locks 25–28, watch state 29, entry totals 30–49 (the same 20-byte
        ' layout as in the door-limit block), and theft state 50. Byte 51 has no named field but
        ' remains in Data.
        Dim tState = New With {.Data = bData _
                               , .RelayState = bData.Copy(0, 4) _
                               , .DoorLongOpenState = bData.Copy(4, 4) _
                               , .DoorState = bData.Copy(8, 4) _
                               , .DoorAlarmState = bData.Copy(12, 4) _
                               , .AlarmState = bData(16) _
                               , .LockState = bData.Copy(17, 8) _
                               , .PortLockState = bData.Copy(25, 4) _
                               , .WatchState = bData(29) _
                               , .EnterTotal = EnterTotalDecompile(bData.Copy(30, 20)) _
                               , .TheftAlarmState = bData(50) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, tState)
    End Sub
    ''' <summary>
    ''' 取防盗标志
    ''' </summary>
    Public Overloads Function GetTheftAlarmState() As Boolean
        ' Parameter 1 under index 14 returns a two-byte theft flag, which is raised raw.
        mCommandCode = ConnectMain.eCommandCode.cmdGetTheftAlarmState
        CreateFrame(1, 14, 1)
        Return True
    End Function
    Public Overloads Sub GetTheftAlarmState_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 14, 1, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData)
    End Sub
#End Region

#Region "设备及数据初始化"
    Public Overloads Function IniEqupt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
        ' Device initialisation carries no payload; completion needs only the acknowledgement.
        CreateFrame(1, 15, 0)
        Return True
    End Function
    Public Overloads Sub IniEqupt_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "设备网络编号设置"
    Public Overloads Function SearchEquptOnNetNum(ByVal lNetNum As UInt16, _
                                                  ByVal bBroadcast As Boolean) As Boolean
        ' Index &HFE, parameter 0, with the two-byte network number as payload, asks the devices
        ' using that number to answer.
        Dim bData() As Byte = ModTool.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
        MyBase.CreateFrame(1, &HFE, 0, 2, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub SearchEquptOnNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The command is never finished here. oRtn.Over stays False and mOver is not touched, so
        ' every matching reply from any device raises its own result while the command keeps
        ' waiting.
        oRtn.Over = False
        ' Only type &H31, index &HFE, parameter 0 counts, and other traffic is ignored. The serial
        ' number comes from oRtn rather than from the payload.
        If oData.CmdType = &H31 And oData.CmdIndex = &HFE And oData.CmdPar = 0 Then
            Dim bData() As Byte = oData.CmdData
            Dim oValue = New With {.Data = bData _
                                   , .SNByte = oRtn.SNByte _
                                   , .SN = oRtn.SN _
                                   , .TCP = New TCPInfo_FC8000 _
                                   }
            ' Network settings are parsed only when the payload is exactly the 137-byte block that
            ' GetTCPInfo also reads; any other length reports TCP as Nothing.
            If bData.Length = 137 Then
                oValue.TCP.SetByte(bData)
            Else
                oValue.TCP = Nothing
            End If
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
        End If
    End Sub

    Public Overloads Function SetEquptNetNum(ByVal lNetNum As UInt16, _
                                             ByVal bBroadcast As Boolean) As Boolean
        Dim bData() As Byte = ModTool.Int16ToByte(lNetNum)
        mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
        ' Sets the network number with index &HFE, parameter 1, optionally as a broadcast.
        MyBase.CreateFrame(1, &HFE, 1, 2, bData)
        mBroadcast = bBroadcast
        Return True
    End Function
    Public Overloads Sub SetEquptNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "设备存储区"
    Public Overloads Function WriteMemory(ByVal sHex As String) As Boolean
        ' Writes a fixed 30-byte memory area. The hex text is decoded and copied into a zeroed
        ' buffer, so "0A0B" fills bytes 0 and 1 and leaves 28 zeros. More than 30 decoded bytes
        ' are cut to the first 30.
        Dim bData(29) As Byte
        Dim b() As Byte = ModTool.HexToByte(sHex)
        Dim i As Integer
        If 30 > b.Length Then
            i = b.Length
        Else
            i = 30
        End If
        Array.Copy(b, bData, i)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteMemory
        CreateFrame(1, &HF0, 0, 30, bData)
        Return True
    End Function
    Public Overloads Sub WriteMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function ReadMemory() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadMemory
        CreateFrame(1, &HF0, 1)
        Return True
    End Function
    Public Overloads Sub ReadMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be the full 30 bytes, raised raw.
        oRtn.Over = CheckDataType(oData, 1, &HF0, 1, 30)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
    End Sub
#End Region

#Region "设备联机判定和不活动判定参数"
    Public Overloads Function SetKeepAliveInterval(ByVal iOnlineInterval As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetKeepAliveInterval
        ' The keep-alive interval goes out as a two-byte value under index &HF0, parameter 2.
        ' Parameter 3 reads it back as two raw bytes.
        CreateFrame(1, &HF0, 2, 2, ModTool.Int16ToByte(iOnlineInterval))
        Return True
    End Function
    Public Overloads Sub SetKeepAliveInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetKeepAliveInterval() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetKeepAliveInterval
        CreateFrame(1, &HF0, 3)
        Return True
    End Function
    Public Overloads Sub GetKeepAliveInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &HF0, 3, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData)
    End Sub
#End Region

#Region "防盗布防、撤防"
    Public Overloads Function SetTheftFortify() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTheftFortify
        ' SetTheftFortify and SetTheftDisarming use index &H11 with parameters 1 and 2. Neither
        ' has a payload, and each needs only an acknowledgement.
        CreateFrame(1, &H11, 1)
        Return True
    End Function
    Public Overloads Sub SetTheftFortify_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function SetTheftDisarming() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetTheftDisarming
        CreateFrame(1, &H11, 2)
        Return True
    End Function
    Public Overloads Sub SetTheftDisarming_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "黑名单报警光控"
    Public Overloads Function SetBalcklistAlarmOpt(ByVal bOpen As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetBalcklistAlarmOpt
        ' One flag byte from BoolToByte. Index 18 parameters 0 and 1 cover this option, and
        ' parameters 2 and 3 cover the manual lock mode below.
        Dim bData(0) As Byte
        bData(0) = ModTool.BoolToByte(bOpen)
        CreateFrame(1, 18, 0, 1, bData)
        Return True
    End Function
    Public Overloads Sub SetBalcklistAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetBalcklistAlarmOpt() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetBalcklistAlarmOpt
        CreateFrame(1, 18, 1)
        Return True
    End Function
    Public Overloads Sub GetBalcklistAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is one byte, raised raw.
        oRtn.Over = CheckDataType(oData, 1, 18, 1, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
#End Region

#Region "手动锁控模式"
    Public Overloads Function SetExploreLockMode(ByVal bOpen As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetExploreLockMode
        Dim bData(0) As Byte
        bData(0) = ModTool.BoolToByte(bOpen)
        CreateFrame(1, 18, 2, 1, bData)
        Return True
    End Function
    Public Overloads Sub SetExploreLockMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetExploreLockMode() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetExploreLockMode
        CreateFrame(1, 18, 3)
        Return True
    End Function
    Public Overloads Sub GetExploreLockMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, 18, 3, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
#End Region

#Region "485线带打开校对"
    Public Overloads Function SetCheck485Line(ByVal bOpen As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetCheck485Line
        Dim bData(0) As Byte
        bData(0) = ModTool.BoolToByte(bOpen)
        ' One flag byte under index &H13. Parameter 0 writes the flag and 1 reads it.
        CreateFrame(1, &H13, 0, 1, bData)
        Return True
    End Function
    Public Overloads Sub SetCheck485Line_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetCheck485Line() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCheck485Line
        CreateFrame(1, &H13, 1)
        Return True
    End Function
    Public Overloads Sub GetCheck485Line_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H13, 1, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
#End Region

#Region "卡片到期提前提示天数设置"
    Public Overloads Function SetCardDeadlineTipDay(ByVal iDays As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetCardDeadlineTipDay
        Dim bData(0) As Byte
        bData(0) = iDays
        ' The day count goes out as one byte under index &H15, parameter 0, and parameter 1 reads
        ' it back.
        CreateFrame(1, &H15, 0, 1, bData)
        Return True
    End Function
    Public Overloads Sub SetCardDeadlineTipDay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function GetCardDeadlineTipDay() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardDeadlineTipDay
        CreateFrame(1, &H15, 1)
        Return True
    End Function
    Public Overloads Sub GetCardDeadlineTipDay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H15, 1, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
#End Region

#Region "数据加密采用RC4"
    Public Overloads Function SetUseRC4(ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetUseRC4
        Dim bData(0) As Byte
        bData(0) = 0
        ' The flag is 1 to use RC4 and 0 otherwise.
        If bUse Then bData(0) = 1
        CreateFrame(1, &H17, 0, 1, bData)
        Return True
    End Function
    Public Overloads Sub SetUseRC4_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    Public Overloads Function GetUseRC4() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetUseRC4
        CreateFrame(1, &H17, 1)
        Return True
    End Function
    Public Overloads Sub GetUseRC4_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 1, &H17, 1, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
    End Sub
#End Region

#Region "时间修正设置"
    Public Overloads Function ReadTime() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadTime
        ' Clock commands use type 2.
        CreateFrame(2, 1, 0)
        Return True
    End Function
    Public Overloads Sub ReadTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is 7 BCD bytes, decoded by BCDToDate_FC8800.
        oRtn.Over = CheckDataType(oData, 2, 1, 0, 7)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oDate As DateTime = ModTool.BCDToDate_FC8800(bData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDate)
    End Sub

    Public Overloads Function WriteTime(ByVal bBroadcast As Boolean) As Boolean
        ' Encodes the local clock at call time as 7 BCD bytes.
        Dim bData() As Byte = ModTool.DateToBCD(Date.Now)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTime
        CreateFrame(2, 2, 0, 7, bData)
        Return True
    End Function
    Protected Overrides Sub UpdateWriteCmdTimeData()
        ' Replaces the payload of the active packet with the current time. The frame therefore
        ' carries the clock at the moment the base class calls this method, not the moment
        ' WriteTime ran.
        mPacketDataList.Item(mActivityPacketIndex).CmdData = ModTool.DateToBCD(Now())
    End Sub
    Public Overloads Sub WriteTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function WriteTimeDefine(ByVal oDate As DateTime) As Boolean
        ' Same frame as WriteTime (type 2, index 2), but with a time chosen by the caller.
        Dim bData() As Byte = ModTool.DateToBCD(oDate)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeDefine
        CreateFrame(2, 2, 0, 7, bData)
        Return True
    End Function
    Public Overloads Sub WriteTimeDefine_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "自动校正时间"
    Public Overloads Function ReadAutoTimeRepair() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadAutoTimeRepair
        CreateFrame(2, 3, 0)
        Return True
    End Function
    Public Overloads Sub ReadAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is two bytes: the automatic-correction flag and the correction time.
        oRtn.Over = CheckDataType(oData, 2, 3, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, New With {.AutoRepair = bData(0), .RepairTime = bData(1)})
    End Sub

    Public Overloads Function WriteAutoTimeRepair(ByVal iAutoRepair As Byte, ByVal iRepairTime As Byte) As Boolean
        Dim bData(1) As Byte
        bData(0) = iAutoRepair
        bData(1) = iRepairTime
        mCommandCode = ConnectMain.eCommandCode.cmdWriteAutoTimeRepair
        ' Writes the same two bytes, in the same order, with parameter 1.
        CreateFrame(2, 3, 1, 2, bData)
        Return True
    End Function
    Public Overloads Sub WriteAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "读卡器参数设置"
    Public Overloads Function GetReaderInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInfo
        ' Reader and relay settings use type 3. Parameter 0 reads and 1 writes a 4-byte block.
        CreateFrame(3, 1, 0)
        Return True
    End Function
    Public Overloads Sub GetReaderInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 1, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData)
    End Sub

    Public Overloads Function SetReaderInfo(ByVal iReaderByte() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInfo
        ' Only exactly four parameter bytes are accepted; any other length returns False without
        ' building a frame.
        If iReaderByte.Length <> 4 Then Return False
        CreateFrame(3, 1, 1, 4, iReaderByte)
        Return True
    End Function
    Public Overloads Sub SetReaderInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "继电器参数设置"
    Public Overloads Function GetRelayInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayInfo
        CreateFrame(3, 2, 0)
        Return True
    End Function
    Public Overloads Sub GetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 2, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bData)
    End Sub

    Public Overloads Function SetRelayInfo(ByVal bRelayPar() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayInfo
        ' Relay parameters must also be exactly four bytes.
        If bRelayPar.Length <> 4 Then Return False
        CreateFrame(3, 2, 1, 4, bRelayPar)
        Return True
    End Function
    Public Overloads Sub SetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "继电器打开、关闭、定时、定次"
    Public Overloads Function OpenRelay(ByVal bDoors() As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        ' Exactly four door flags are required, and BoolToByte turns them into the 4-byte payload.
        ' Under index 3, parameter 0 opens, 1 closes and 2 holds.
        If bDoors.Length <> 4 Then Return False
        CreateFrame(3, 3, 0, 4, ModTool.BoolToByte(bDoors))
        Return True
    End Function
    Public Overloads Sub OpenRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Form with a repeat count. It uses parameter 128 and 5 bytes, with the count first and the
    ''' four door bytes after it. It shares OpenRelay_Return with the plain form because both set
    ''' cmdOpenRelay.
    ''' </summary>
    Public Overloads Function OpenRelay(ByVal bDoors() As Boolean, ByVal iNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
        If bDoors.Length <> 4 Then Return False
        Dim bDoorsByte() As Byte = ModTool.BoolToByte(bDoors)
        Dim bData As New List(Of Byte)(5)
        bData.Add(iNum)
        bData.AddRange(bDoorsByte)
        CreateFrame(3, 3, 128, 5, bData.ToArray)
        Return True
    End Function

    Public Overloads Function CloseRelay(ByVal bDoors() As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdCloseRelay
        If bDoors.Length <> 4 Then Return False
        CreateFrame(3, 3, 1, 4, ModTool.BoolToByte(bDoors))
        Return True
    End Function
    Public Overloads Sub CloseRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function HoldRelay(ByVal bDoors() As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdHoldRelay
        If bDoors.Length <> 4 Then Return False
        CreateFrame(3, 3, 2, 4, ModTool.BoolToByte(bDoors))
        Return True
    End Function
    Public Overloads Sub HoldRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "继电器锁定"
    Public Overloads Function LockRelay(ByVal bDoors() As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdLockRelay
        If bDoors.Length <> 4 Then Return False
        ' Under index 4, parameter 0 locks and parameter 1 unlocks the chosen relays; four door
        ' flags are required.
        CreateFrame(3, 4, 0, 4, ModTool.BoolToByte(bDoors))
        Return True
    End Function
    Public Overloads Sub LockRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function UnlockRelay(ByVal bDoors() As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdUnlockRelay
        If bDoors.Length <> 4 Then Return False
        CreateFrame(3, 4, 1, 4, ModTool.BoolToByte(bDoors))
        Return True
    End Function
    Public Overloads Sub UnlockRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "获取进出控制方向"
    Public Overloads Function GetReaderWorkType(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderWorkType
        ' Per-door reads from here on send the door number as a one-byte payload.
        CreateFrame(3, 5, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetReaderWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is 281 bytes: the door number, then a 280-byte reader time table.
        oRtn.Over = CheckDataType(oData, 3, 5, 0, 281)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData, .Door = bData(0), .TimeGroup = New ReaderWorkWeekTimeGroup()}
        ' The time table is parsed from offset 1, after the door byte.
        oValue.TimeGroup.SetBytes(bData.Copy(1, 280))
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetReaderWorkType(ByVal iDoor As Byte, ByVal oTimes As ReaderWorkWeekTimeGroup) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderWorkType
        ' Mirrors the read layout: the door byte plus oTimes.GetBytes(), which must return 280
        ' bytes to match the declared 281.
        Dim bData As New List(Of Byte)(281)
        bData.Add(iDoor)
        bData.AddRange(oTimes.GetBytes())
        CreateFrame(3, 5, 1, 281, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetReaderWorkTypeByBuf(ByVal iDoor As Byte, ByVal oTimes() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderWorkType
        Dim bData As New List(Of Byte)(281)
        bData.Add(iDoor)
        ' Raw form: the bytes after the door are taken as they are, and the declared length stays
        ' 281.
        bData.AddRange(oTimes)
        CreateFrame(3, 5, 1, 281, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetReaderWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "获取开门工作方式"
    Public Overloads Function GetDoorWorkType(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetDoorWorkType
        CreateFrame(3, 6, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetDoorWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is 229 bytes: door, use flag, open mode, long-open mode, an unnamed byte at
        ' offset 4, then 224 bytes of week time groups from offset 5.
        oRtn.Over = CheckDataType(oData, 3, 6, 0, 229)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                                , .Door = bData(0) _
                                , .Use = bData(1) _
                                , .OpenMode = bData(2) _
                                , .LongOpenMode = bData(3) _
                                , .TimeGroup = New WeekTimeGroup(QuabeRix.Connect.ConnectInfo.e_EquptType.FC8900) _
                              }
        oValue.TimeGroup.SetBytes(bData.Copy(5, 224))
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetDoorWorkType(ByVal iDoor As Byte, ByVal bUse As Boolean, _
                                              ByVal lOpenMode As Byte, ByVal lLongOpenMode As Byte, _
                                              ByVal oTimes As WeekTimeGroup) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetDoorWorkType
        Dim bData As New List(Of Byte)(229)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.Add(lOpenMode)
        bData.Add(lLongOpenMode)
        ' Offset 4, which the read side skips, is filled with zero so that the time groups start
        ' at offset 5.
        bData.Add(0)
        bData.AddRange(oTimes.GetBytes())
        CreateFrame(3, 6, 1, 229, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetDoorWorkTypeByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetDoorWorkType
        Dim bData As New List(Of Byte)(229)
        bData.Add(iDoor)
        bData.AddRange(bBuf)
        ' bBuf must hold the 228 bytes that follow the door in the read layout, including the
        ' filler at offset 4.
        CreateFrame(3, 6, 1, 229, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetDoorWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "自动锁定开门时自动锁定离开"
    Public Overloads Function GetAutoLockedPar(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetAutoLockedPar
        ' For this setting the parameters are swapped compared with most per-door pairs: 1 reads
        ' and 0 writes.
        CreateFrame(3, 7, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetAutoLockedPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is 226 bytes: door, use flag, and 224 bytes of week time groups from offset 2.
        oRtn.Over = CheckDataType(oData, 3, 7, 1, 226)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                                , .Door = bData(0) _
                                , .Use = bData(1) _
                                , .TimeGroup = New WeekTimeGroup(QuabeRix.Connect.ConnectInfo.e_EquptType.FC8900) _
                                }
        oValue.TimeGroup.SetBytes(bData.Copy(2, 224))
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetAutoLockedPar(ByVal iDoor As Byte, ByVal bUse As Boolean, ByVal oTimes As WeekTimeGroup) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetAutoLockedPar
        Dim bData As New List(Of Byte)(226)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.AddRange(oTimes.GetBytes())
        ' Writes the same 226-byte layout with parameter 0.
        CreateFrame(3, 7, 0, 226, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetAutoLockedParByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetAutoLockedPar
        Dim bData As New List(Of Byte)(226)
        bData.Add(iDoor)
        bData.AddRange(bBuf)
        CreateFrame(3, 7, 0, 226, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetAutoLockedPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "继电器吸合时间"
    Public Overloads Function GetRelayHoldTime(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRelayHoldTime
        CreateFrame(3, 8, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetRelayHoldTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is three bytes: the door, then a two-byte hold time.
        oRtn.Over = CheckDataType(oData, 3, 8, 0, 3)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Times = bData.ToInt16(1)
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetRelayHoldTime(ByVal iDoor As Byte, ByVal iTimes As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRelayHoldTime
        Dim bData As New List(Of Byte)(3)
        bData.Add(iDoor)
        bData.AddRange(ModTool.Int16ToByte(iTimes))
        ' Door byte plus the two-byte time, sent with parameter 1.
        CreateFrame(3, 8, 1, 3, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetRelayHoldTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "读卡间隔"
    Public Overloads Function GetReaderInterval(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInterval
        CreateFrame(3, 9, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetReaderInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is three bytes: door, use flag, record mode.
        oRtn.Over = CheckDataType(oData, 3, 9, 0, 3)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .RecordMode = bData(2) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetReaderInterval(ByVal iDoor As Byte, ByVal bUse As Boolean, _
                                                ByVal iRecordMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInterval
        Dim bData(2) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bUse)
        bData(2) = iRecordMode
        CreateFrame(3, 9, 1, 3, bData)
        Return True
    End Function
    Public Overloads Function SetReaderIntervalByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInterval
        Dim bData(2) As Byte
        bData(0) = iDoor
        ' Only bBuf(0) and bBuf(1) are used, so a shorter array throws.
        bData(1) = bBuf(0)
        bData(2) = bBuf(1)
        CreateFrame(3, 9, 1, 3, bData)
        Return True
    End Function
    Public Overloads Sub SetReaderInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "非法卡请求报警时继电器不动作"
    Public Overloads Function GetInvalidCardAlarmOpt(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetInvalidCardAlarmOpt
        ' Parameter 1 reads and 0 writes. The reply is two bytes: door and use flag.
        CreateFrame(3, 10, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetInvalidCardAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 10, 1, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetInvalidCardAlarmOpt(ByVal iDoor As Byte, ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetInvalidCardAlarmOpt
        Dim bData(1) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bUse)
        CreateFrame(3, 10, 0, 2, bData)
        Return True
    End Function
    Public Overloads Sub SetInvalidCardAlarmOpt_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "报警密码"
    Public Overloads Function GetAlarmPassword(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetAlarmPassword
        CreateFrame(3, 11, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetAlarmPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is seven bytes: door, use flag, a 4-byte password shown as hex text, and the
        ' alarm mode.
        oRtn.Over = CheckDataType(oData, 3, 11, 1, 7)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .Password = ModTool.ByteToHex(bData.Copy(2, 4)) _
                               , .AlarmMode = bData(6) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetAlarmPassword(ByVal iDoor As Byte, ByVal bUse As Boolean, ByVal Password As String, ByVal iAlarmMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetAlarmPassword
        ' Non-numeric passwords are refused. Numeric text is brought to 8 hex characters, which
        ' give the 4 password bytes.
        If ModTool.IsNum(Password) = False Then Return False
        Password = ModTool.CheckHexLen(Password, 8)

        Dim bData As List(Of Byte) = New List(Of Byte)(7)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.AddRange(ModTool.HexToByte(Password))
        bData.Add(iAlarmMode)
        CreateFrame(3, 11, 0, 7, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetAlarmPasswordByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetAlarmPassword
        Dim bData As List(Of Byte) = New List(Of Byte)(7)
        bData.Add(iDoor)
        ' bBuf is everything after the door: use flag, 4 password bytes, alarm mode.
        bData.AddRange(bBuf)
        CreateFrame(3, 11, 0, 7, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetAlarmPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "刷卡进出控制方向获取及设置"
    Public Overloads Function ReadDoorCheckInOutPar(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadDoorCheckInOutPar
        CreateFrame(3, 12, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub ReadDoorCheckInOutPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is two bytes: door and flag.
        oRtn.Over = CheckDataType(oData, 3, 12, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function WriteDoorCheckInOutPar(ByVal iDoor As Byte, ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteDoorCheckInOutPar
        Dim bData(1) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bUse)
        CreateFrame(3, 12, 1, 2, bData)
        Return True
    End Function
    Public Overloads Sub WriteDoorCheckInOutPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "长开报警时间参数"
    Public Overloads Function GetLongOpenAlarmPar(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetLongOpenAlarmPar
        CreateFrame(3, 14, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetLongOpenAlarmPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is five bytes: door, use flag, two-byte open time, and the alarm-output flag.
        oRtn.Over = CheckDataType(oData, 3, 14, 0, 5)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub

        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .OpenTime = bData.ToInt16(2) _
                               , .AlarmOutput = bData(4) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetLongOpenAlarmPar(ByVal iDoor As Byte, ByVal bUse As Boolean,
                                                  ByVal iOpenTime As UInt16, ByVal bAlarmOutput As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetLongOpenAlarmPar
        Dim bData As List(Of Byte) = New List(Of Byte)(5)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        ' The open time goes out in ModTool's two-byte order, matching the ToInt16 at offset 2 on
        ' the read side.
        bData.AddRange(ModTool.Int16ToByte(iOpenTime))
        bData.Add(ModTool.BoolToByte(bAlarmOutput))
        CreateFrame(3, 14, 1, 5, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetLongOpenAlarmParByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetLongOpenAlarmPar
        Dim bData As List(Of Byte) = New List(Of Byte)(5)
        bData.Add(iDoor)
        bData.AddRange(bBuf)
        CreateFrame(3, 14, 1, 5, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetLongOpenAlarmPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "开关按钮操作方式"
    Public Overloads Function GetButtonPar(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetButtonPar
        CreateFrame(3, 15, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetButtonPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is 227 bytes: door, use flag, long-open flag, and 224 bytes of week time
        ' groups from offset 3.
        oRtn.Over = CheckDataType(oData, 3, 15, 0, 227)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .LongOpen = bData(2) _
                               , .TimeGroup = New WeekTimeGroup(QuabeRix.Connect.ConnectInfo.e_EquptType.FC8900) _
                              }
        oValue.TimeGroup.SetBytes(bData.Copy(3, 224))
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetButtonPar(ByVal iDoor As Byte, ByVal bUse As Boolean, ByVal bLongOpen As Boolean, ByVal oTimes As WeekTimeGroup) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetButtonPar
        Dim bData As New List(Of Byte)(227)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.Add(ModTool.BoolToByte(bLongOpen))
        bData.AddRange(oTimes.GetBytes())
        ' Writes the same 227-byte layout; oTimes.GetBytes() must return 224 bytes.
        CreateFrame(3, 15, 1, 227, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetButtonParByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetButtonPar
        Dim bData As New List(Of Byte)(227)
        bData.Add(iDoor)
        bData.AddRange(bBuf)
        CreateFrame(3, 15, 1, 227, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetButtonPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "开门状态监视"
    Public Overloads Function GetDoorStateAlarmPar(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetDoorStateAlarmPar
        CreateFrame(3, 16, 0, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetDoorStateAlarmPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Same shape as the auto-lock block: door, use flag, and 224 bytes from offset 2.
        oRtn.Over = CheckDataType(oData, 3, 16, 0, 226)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .TimeGroup = New WeekTimeGroup(QuabeRix.Connect.ConnectInfo.e_EquptType.FC8900) _
                              }
        oValue.TimeGroup.SetBytes(bData.Copy(2, 224))
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetDoorStateAlarmPar(ByVal iDoor As Byte, ByVal bUse As Boolean, ByVal oTimes As WeekTimeGroup) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetDoorStateAlarmPar
        Dim bData As New List(Of Byte)(226)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.AddRange(oTimes.GetBytes())
        CreateFrame(3, 16, 1, 226, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetDoorStateAlarmParByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetDoorStateAlarmPar
        Dim bData As New List(Of Byte)(226)
        bData.Add(iDoor)
        bData.AddRange(bBuf)
        CreateFrame(3, 16, 1, 226, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetDoorStateAlarmPar_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "注册免按钮"
    Public Overloads Function GetRegFree(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRegFree
        CreateFrame(3, 17, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetRegFree_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is four bytes: door, use flag, auto-register flag, and the register time-group
        ' number.
        oRtn.Over = CheckDataType(oData, 3, 17, 1, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .AutoReg = bData(2) _
                               , .RegTimeGroup = bData(3) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetRegFree(ByVal iDoor As Byte, _
                                         ByVal bUse As Boolean, _
                                         ByVal bAutoReg As Boolean, _
                                         ByVal iRegTimeGroup As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRegFree
        Dim bData As New List(Of Byte)(4)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.Add(ModTool.BoolToByte(bAutoReg))
        bData.Add(iRegTimeGroup)
        CreateFrame(3, 17, 0, 4, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetRegFreeByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetRegFree
        Dim bData As New List(Of Byte)(4)
        bData.Add(iDoor)
        bData.AddRange(bBuf)
        CreateFrame(3, 17, 0, 4, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetRegFree_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "多卡合一参数"
    Public Overloads Function GetMuchCardFixedGroup(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetMuchCardFixedGroup
        CreateFrame(3, 18, 3, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetMuchCardFixedGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is 341 bytes, the door byte plus 10 groups of 34. Each group holds a count, a
        ' work type and room for eight 4-byte card numbers.
        oRtn.Over = CheckDataType(oData, 3, 18, 3, 341)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Groups = New List(Of Object)(10) _
                              }

        Dim bSinglePacket() As Byte
        Dim iIndex As Integer
        iIndex = 1
        ' Groups are read at offsets 1, 35, 69 and onward. Only Count cards are read from each
        ' group; a count above 8 would run past the 34-byte group and throw.
        For n As Integer = 1 To 10
            bSinglePacket = bData.Copy(iIndex, 34)
            iIndex += 34
            Dim oGroup = New With {.Count = bSinglePacket(0) _
                                   , .WorkType = bSinglePacket(1) _
                                   , .CardList = New List(Of UInteger)(10) _
                                  }

            Dim i As Integer = 2
            For n2 As Integer = 1 To oGroup.Count
                oGroup.CardList.Add(ModTool.ByteToInt32(bSinglePacket, i, 4))
                i += 4
            Next
            oValue.Groups.Add(oGroup)
        Next
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetMuchCardFixedGroup(ByVal iDoor As Byte, ByVal iGroupNum As Byte, ByVal iWorkType As Byte, ByVal Cards As List(Of UInteger)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetMuchCardFixedGroup
        ' Assigning Count to a Byte throws for lists longer than 255, and the count is then capped
        ' at 8 so the cards fit one group.
        Dim iCount As Byte = Cards.Count
        If iCount > 8 Then iCount = 8
        Dim bData As New List(Of Byte)(36)
        bData.Add(iDoor)
        bData.Add(iGroupNum)
        bData.Add(iCount)
        bData.Add(iWorkType)
        For i As Integer = 0 To iCount - 1
            bData.AddRange(ModTool.Int32ToByte(Cards(i)))
        Next
        ' Empty card slots are padded with zero numbers so the payload stays 4 + 32 = 36 bytes.
        ' For example, 3 cards give 12 bytes of numbers and 20 bytes of zeros.
        iCount = 8 - iCount
        For i As Integer = 0 To iCount - 1
            bData.AddRange(New Byte(3) {})
        Next
        CreateFrame(3, 18, 2, bData.Count, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetMuchCardFixedGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "语音信息参数"
    Public Overloads Function GetVoiceInfo(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetVoiceInfo
        CreateFrame(3, 19, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetVoiceInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Voice, two-way check and keyboard management share this shape: parameter 1 reads two
        ' bytes (door and flag), and parameter 0 writes them.
        oRtn.Over = CheckDataType(oData, 3, 19, 1, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetVoiceInfo(ByVal iDoor As Byte, ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetVoiceInfo
        Dim bData(1) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bUse)
        CreateFrame(3, 19, 0, 2, bData)
        Return True
    End Function
    Public Overloads Sub SetVoiceInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "双向验证"
    Public Overloads Function GetBothWayCheck(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetBothWayCheck
        CreateFrame(3, 20, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetBothWayCheck_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 20, 1, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetBothWayCheck(ByVal iDoor As Byte, ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetBothWayCheck
        Dim bData(1) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bUse)
        CreateFrame(3, 20, 0, 2, bData)
        Return True
    End Function
    Public Overloads Sub SetBothWayCheck_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "键盘出入管理"
    Public Overloads Function GetKeyboardManage(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetKeyboardManage
        CreateFrame(3, 21, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetKeyboardManage_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 3, 21, 1, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetKeyboardManage(ByVal iDoor As Byte, ByVal bUse As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetKeyboardManage
        Dim bData(1) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bUse)
        CreateFrame(3, 21, 0, 2, bData)
        Return True
    End Function
    Public Overloads Sub SetKeyboardManage_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetKeyboardManagePassword(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetKeyboardManagePassword
        CreateFrame(3, 21, 3, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetKeyboardManagePassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is five bytes: the door and a 4-byte password returned as hex text.
        oRtn.Over = CheckDataType(oData, 3, 21, 3, 5)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Password = bData.Copy(1, 4).ToHex() _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetKeyboardManagePassword(ByVal iDoor As Byte, ByVal Password As String) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetKeyboardManagePassword
        ' Only numeric passwords are accepted. They are normalised to 8 hex characters and 4
        ' bytes, and the payload is the door byte plus the password.
        If ModTool.IsNum(Password) = False Then Return False
        Password = ModTool.CheckHexLen(Password, 8)

        Dim bData As List(Of Byte) = New List(Of Byte)(5)
        bData.Add(iDoor)
        bData.AddRange(ModTool.HexToByte(Password))
        CreateFrame(3, 21, 2, 5, bData.ToArray)
        Return True
    End Function
    Public Overloads Function SetKeyboardManagePasswordByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetKeyboardManagePassword
        Dim bData As List(Of Byte) = New List(Of Byte)(5)
        bData.Add(iDoor)
        bData.AddRange(bBuf)
        CreateFrame(3, 21, 2, 5, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetKeyboardManagePassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "首卡模式"
    Public Overloads Function GetFirstCheckMode(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetFirstCheckMode
        CreateFrame(3, 22, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetFirstCheckMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is three bytes: door, check-user flag, check-PIN flag.
        oRtn.Over = CheckDataType(oData, 3, 22, 1, 3)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .CheckUser = bData(1) _
                               , .CheckPIN = bData(2) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetFirstCheckMode(ByVal iDoor As Byte, ByVal bCheckUser As Boolean, ByVal bCheckPIN As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetFirstCheckMode
        Dim bData(2) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bCheckUser)
        bData(2) = ModTool.BoolToByte(bCheckPIN)
        CreateFrame(3, 22, 0, 3, bData)
        Return True
    End Function
    Public Overloads Function SetFirstCheckModeByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetFirstCheckMode
        Dim bData(2) As Byte
        bData(0) = iDoor
        ' The two flag bytes are taken from bBuf(0) and bBuf(1).
        bData(1) = bBuf(0)
        bData(2) = bBuf(1)
        CreateFrame(3, 22, 0, 3, bData)
        Return True
    End Function
    Public Overloads Sub SetFirstCheckMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "多卡合一验证方式"
    Public Overloads Function GetMuchCardCheckMode(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetMuchCardCheckMode
        CreateFrame(3, 23, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetMuchCardCheckMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is three bytes: door, wrong-card exit flag, close check-in/out flag.
        oRtn.Over = CheckDataType(oData, 3, 23, 1, 3)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .ErrCardExit = bData(1) _
                               , .CloseCheckInOut = bData(2) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetMuchCardCheckMode(ByVal iDoor As Byte, ByVal bErrCardExit As Boolean, ByVal bCloseCheckInOut As Boolean) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetMuchCardCheckMode
        Dim bData(2) As Byte
        bData(0) = iDoor
        bData(1) = ModTool.BoolToByte(bErrCardExit)
        bData(2) = ModTool.BoolToByte(bCloseCheckInOut)
        CreateFrame(3, 23, 0, 3, bData)
        Return True
    End Function
    Public Overloads Function SetMuchCardCheckModeByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetMuchCardCheckMode
        Dim bData(2) As Byte
        bData(0) = iDoor
        bData(1) = bBuf(0)
        bData(2) = bBuf(1)
        CreateFrame(3, 23, 0, 3, bData)
        Return True
    End Function
    Public Overloads Sub SetMuchCardCheckMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "多卡合一工作方式"
    Public Overloads Function GetMuchCardWorkType(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetMuchCardWorkType
        CreateFrame(3, 24, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetMuchCardWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is four bytes: door, work type, group A maximum, group B maximum.
        oRtn.Over = CheckDataType(oData, 3, 24, 1, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .WorkType = bData(1) _
                               , .GroupAMax = bData(2) _
                               , .GroupBMax = bData(3) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetMuchCardWorkType(ByVal iDoor As Byte, ByVal iWorkType As Byte, ByVal iGroupAMax As Byte, ByVal iGroupBMax As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetMuchCardWorkType
        Dim bData(3) As Byte
        bData(0) = iDoor
        bData(1) = iWorkType
        bData(2) = iGroupAMax
        bData(3) = iGroupBMax
        CreateFrame(3, 24, 0, 4, bData)
        Return True
    End Function
    Public Overloads Function SetMuchCardWorkTypeByBuf(ByVal iDoor As Byte, ByVal bBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetMuchCardWorkType
        Dim bData(3) As Byte
        bData(0) = iDoor
        ' Three bytes are taken from bBuf, so a shorter array throws.
        bData(1) = bBuf(0)
        bData(2) = bBuf(1)
        bData(3) = bBuf(2)
        CreateFrame(3, 24, 0, 4, bData)
        Return True
    End Function
    Public Overloads Sub SetMuchCardWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetMuchCardABGroup(ByVal iType As Byte, ByVal iGroupNum As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetMuchCardABGroup
        ' Requests one A/B group, identified by type and number, under index 24, parameter 3.
        CreateFrame(3, 24, 3, 2, New Byte() {iType, iGroupNum})
        Return True
    End Function
    Public Overloads Sub GetMuchCardABGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' No fixed length is checked, because the size depends on the card count: 3 header bytes
        ' plus 4 per card.
        oRtn.Over = CheckDataType(oData, 3, 24, 3)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .GroupType = bData(0) _
                               , .GroupNum = bData(1) _
                               , .CardCount = bData(2) _
                               , .Cards = New List(Of UInteger)(bData(2)) _
                               }

        ' Cards start at offset 3, so a count of 2 reads offsets 3–6 and 7–10.
        If oValue.CardCount > 0 Then
            Dim iIndex As Integer = 3
            For i As Integer = 0 To oValue.CardCount - 1
                oValue.Cards.Add(bData.ToInt32(iIndex, 4))
                iIndex += 4
            Next
        End If
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetMuchCardABGroup(ByVal iGroupType As Byte, ByVal iGroupNum As Byte, ByVal Cards As List(Of UInteger)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetMuchCardABGroup
        ' The Byte count throws for more than 255 cards. There is no cap, so the frame length is 3
        ' + 4 × count; 5 cards give 23 bytes.
        Dim iCount As Byte = Cards.Count
        Dim bData As New List(Of Byte)(3 + iCount * 4)
        bData.Add(iGroupType)
        bData.Add(iGroupNum)
        bData.Add(iCount)
        For i As Integer = 0 To iCount - 1
            bData.AddRange(ModTool.Int32ToByte(Cards(i)))
        Next
        CreateFrame(3, 24, 2, bData.Count, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetMuchCardABGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "分区进出记录"
    Public Overloads Function GetAreaCheckInOut(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetAreaCheckInOut
        CreateFrame(3, 25, 1, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetAreaCheckInOut_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply is 25 bytes: door, use flag, server flag, a 16-byte server serial (raised both
        ' as ASCII text and as raw bytes), a 4-byte IP and a 2-byte port.
        oRtn.Over = CheckDataType(oData, 3, 25, 1, 25)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .IsServer = bData(2) _
                               , .ServerSN = ModTool.gASCII.GetString(bData.Copy(3, 16)) _
                               , .ServerSNBytes = bData.Copy(3, 16) _
                               , .ServerIP = TCPInfo.ByteToIP(bData.Copy(19, 4)) _
                               , .ServerPort = bData.ToInt16(23) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetAreaCheckInOut(ByVal iDoor As Byte, ByVal bUse As Boolean, _
                                                ByVal IsServer As Boolean, ByVal sServerSN As String, ByVal sServerIP As String, ByVal iServerPort As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetAreaCheckInOut
        ' The server serial must encode to exactly 16 bytes, otherwise nothing is sent. The IP
        ' text is converted by TCPInfo.IPToByte.
        Dim bSN As Byte() = ModTool.gASCII.GetBytes(sServerSN)
        If bSN.Length <> 16 Then Return False
        Dim bData As New List(Of Byte)(25)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.Add(ModTool.BoolToByte(IsServer))
        bData.AddRange(bSN)
        bData.AddRange(TCPInfo.IPToByte(sServerIP))
        bData.AddRange(ModTool.Int16ToByte(iServerPort))
        CreateFrame(3, 25, 0, 25, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetAreaCheckInOut_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "分区手动操作"
    Public Overloads Function GetAreaLockInteraction(ByVal iDoor As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetAreaLockInteraction
        CreateFrame(3, 25, 3, 1, New Byte() {iDoor})
        Return True
    End Function
    Public Overloads Sub GetAreaLockInteraction_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Same 25-byte layout as GetAreaCheckInOut, read with parameter 3.
        oRtn.Over = CheckDataType(oData, 3, 25, 3, 25)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bData() As Byte = oData.CmdData
        Dim oValue = New With {.Data = bData _
                               , .Door = bData(0) _
                               , .Use = bData(1) _
                               , .IsServer = bData(2) _
                               , .ServerSN = ModTool.gASCII.GetString(bData.Copy(3, 16)) _
                               , .ServerSNBytes = bData.Copy(3, 16) _
                               , .ServerIP = TCPInfo.ByteToIP(bData.Copy(19, 4)) _
                               , .ServerPort = bData.ToInt16(23) _
                              }
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    Public Overloads Function SetAreaLockInteraction(ByVal iDoor As Byte, ByVal bUse As Boolean, _
                                                     ByVal IsServer As Boolean, ByVal sServerSN As String, ByVal sServerIP As String, ByVal iServerPort As UInt16) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdSetAreaCheckInOut
        Dim bSN As Byte() = ModTool.gASCII.GetBytes(sServerSN)
        If bSN.Length <> 16 Then Return False
        Dim bData As New List(Of Byte)(25)
        bData.Add(iDoor)
        bData.Add(ModTool.BoolToByte(bUse))
        bData.Add(ModTool.BoolToByte(IsServer))
        bData.AddRange(bSN)
        bData.AddRange(TCPInfo.IPToByte(sServerIP))
        bData.AddRange(ModTool.Int16ToByte(iServerPort))
        ' Same payload layout as SetAreaCheckInOut, sent with parameter 2.
        CreateFrame(3, 25, 2, 25, bData.ToArray)
        Return True
    End Function
    Public Overloads Sub SetAreaLockInteraction_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "通行密码信息"
    Public Overloads Function ReadDoorPasswordInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadDoorPasswordInfo
        ' Door-password commands use type 5, and this info reply is 4 bytes.
        CreateFrame(5, 1, 0)
        Return True
    End Function
    Public Overloads Sub ReadDoorPasswordInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 5, 1, 0, 4)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, AnalyzeDoorPasswordInfo(oData))
    End Sub
    Private Function AnalyzeDoorPasswordInfo(ByVal oData As QuabeRix.Packet.IMPacketData) As Object
        Dim bPacketData() As Byte = oData.CmdData
        ' Two 2-byte counts: the capacity at offset 0 and the number of stored entries at offset
        ' 2.
        Dim oValue = New With {.MaxCount = bPacketData.ToInt16(0), .NowCount = bPacketData.ToInt16(2)}
        Return oValue
    End Function
    '-----------------------------------
    Public Overloads Function ClearDoorPassword() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearDoorPassword
        ' Deletes all door passwords under type 5, index 2; only an acknowledgement follows.
        CreateFrame(5, 2, 0)
        Return True
    End Function
    Public Overloads Sub ClearDoorPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    '-----------------------------------------------------------------------
    Public Overloads Function GetDoorPasswordList() As Boolean
        ' Two-phase download. It starts with the same info request as ReadDoorPasswordInfo and a
        ' progress total of 2, and the handler then uses the stored count to request the list.
        mCommandCode = ConnectMain.eCommandCode.cmdGetDoorPasswordList
        mProgressMaxCount = 2
        CreateFrame(5, 1, 0)
        Return True
    End Function
    Public Overloads Sub GetDoorPasswordList_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bPacketData() As Byte
        Dim iCardCount As Integer
        ' mProgressValue equal to 1 marks the first reply, which must be the info block. Later
        ' replies belong to the list transfer.
        If mProgressValue = 1 Then
            If Not CheckDataType(oData, 5, 1, 0, 4) Then Exit Sub
            Dim oInfo As Object = AnalyzeDoorPasswordInfo(oData)
            iCardCount = oInfo.NowCount

            ' With no passwords stored, the command ends at once and raises an empty list.
            If iCardCount = 0 Then
                oRtn.Over = True
                mOver = oRtn.Over
                Dim oResult = New With {.uploadCount = 0, .DoorPasswordList = New List(Of DoorPassword)}
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oResult)
            Else
                ' The progress total becomes the count plus 2. A list request (type 5, index 3) is
                ' queued and made active, SendNew has it sent, and the progress count goes up by
                ' one.
                mProgressMaxCount = iCardCount + 2
                CreateFrame(5, 3, 0)
                CommandNex()
                oRtn.SendNew = True
                ProgressAdd(oEvents)
            End If
        Else
            ' Parameter &HFF with 4 bytes marks the end of the transfer. Its value is reported as
            ' uploadCount, and then the buffered data packets are parsed.
            If CheckDataType(oData, 5, 3, 255, 4) Then
                iCardCount = ModTool.ByteToInt32(oData.CmdData)
                Dim oResult = New With {.uploadCount = iCardCount, .DoorPasswordList = New List(Of DoorPassword)()}
                Dim oCardList = oResult.DoorPasswordList
                Dim oNewCards As DoorPassword()
                Dim i As Integer = 5
                Dim iNewCount As Integer = 0
                For Each bPacketData In mDatabuf
                    iCardCount = ModTool.ByteToInt32(bPacketData, 0, 4)
                    ' Each packet is a 4-byte count followed by 5-byte entries, and the count is
                    ' clipped to what the packet can hold. A 304-byte packet holds (304 - 4) \ 5 =
                    ' 60, so a header claiming 70 yields 60 entries; negative counts become 0.
                    Dim iPacketCapacity As Integer = (bPacketData.Length - 4) \ 5
                    If iPacketCapacity < 0 Then iPacketCapacity = 0
                    If iCardCount < 0 Then iCardCount = 0
                    If iCardCount > iPacketCapacity Then iCardCount = iPacketCapacity
                    i = 4
                    oNewCards = New DoorPassword(iCardCount - 1) {}
                    iNewCount = 0
                    For j As Integer = 0 To iCardCount - 1
                        ' An entry is created only when all 5 of its bytes are present, and the
                        ' loop stops at the first short one.
                        If bPacketData.Length >= i + 5 Then
                            oNewCards(j) = New DoorPassword
                            oNewCards(j).SetBytes(bPacketData.Copy(i, 5))
                            iNewCount += 1
                            i += 5
                        Else
                            Exit For
                        End If
                    Next
                    ' Shrinks the array to the entries actually built, so no Nothing slots reach
                    ' the list. With none built, ReDim to -1 leaves an empty array.
                    If oNewCards.Length > iNewCount Then ReDim Preserve oNewCards(iNewCount - 1)
                    oCardList.AddRange(oNewCards)
                Next
                oRtn.Over = True
                mOver = oRtn.Over
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oResult)
            ElseIf oData.CmdType = &H35 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                ' A data packet (&H35, index 3, parameter 0) is stored for parsing at the end, the
                ' progress count goes up by its entry count, and mSendTime records its arrival
                ' time.
                bPacketData = oData.CmdData
                iCardCount = ModTool.ByteToInt32(bPacketData, 0, 4)
                mDatabuf.Add(oData.CmdData)
                ProgressAdd(oEvents, iCardCount)
                mSendTime = Date.Now
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits the list into frames of up to 60 entries, each frame a 4-byte count followed by
    ''' 5-byte entries, so a full frame is 304 bytes. 130 entries give frames of 60, 60 and 10, and
    ''' the last is trimmed to 4 + 50 = 54 bytes. An empty list builds no frame.
    ''' </summary>
    Public Overloads Function WriteDoorPasswordList(ByVal oDoorPasswordList As List(Of DoorPassword)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdWriteDoorPasswordList
        mParValue = oDoorPasswordList
        Dim iPacketMaxLen As Integer = 60
        Dim iSingleLen As Integer = 5
        Dim iCount As Integer = 0
        Dim iPacketIndex As Integer = 0
        Dim bPacket As Byte() = New Byte(4 + (iSingleLen * iPacketMaxLen) - 1) {}
        Dim bSinglePacket() As Byte

        Array.Clear(bPacket, 0, bPacket.Length)
        iPacketIndex = 4
        For i As Integer = 0 To oDoorPasswordList.Count - 1
            Dim oCard As DoorPassword = oDoorPasswordList.Item(i)
            bSinglePacket = oCard.GetBytes()
            ' Each DoorPassword.GetBytes result must hold at least 5 bytes, and only the first 5
            ' are copied.
            Array.Copy(bSinglePacket, 0, bPacket, iPacketIndex, iSingleLen)
            iPacketIndex += iSingleLen
            iCount += 1

            If iCount = iPacketMaxLen Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                CreateFrame(5, 4, 0, bPacket.Length, bPacket)
                ' After each full frame the buffer is zeroed and the write position goes back to
                ' 4, just past the count header.
                Array.Clear(bPacket, 0, bPacket.Length)
                iCount = 0
                iPacketIndex = 4
            ElseIf i + 1 = oDoorPasswordList.Count Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                iPacketIndex = 4 + (iCount * iSingleLen)
                CreateFrame(5, 4, 0, iPacketIndex, bPacket.Copy(0, iPacketIndex))
            End If
        Next
        ' Progress runs from 0 up to the entry count, and the handler adds each frame's count as
        ' that frame is answered.
        mProgressValue = 0
        mProgressMaxCount = oDoorPasswordList.Count
        mDatabuf.Clear()
        Return True
    End Function
    Public Overloads Sub WriteDoorPasswordList_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bIsRight As Boolean
        Dim iCount As Integer = 0

        ' Both a plain acknowledgement (&H21/1/0) and a type &H35, index 4, parameter &HFF reply
        ' count as success. The payload of the latter is kept for the result list.
        If oData.CmdType = &H21 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bIsRight = True
        ElseIf oData.CmdType = &H35 And oData.CmdIndex = 4 And oData.CmdPar = &HFF Then
            mDatabuf.Add(oData.CmdData)
            bIsRight = True
        End If

        ' While the active frame is a write frame (index 4), progress grows by the entry count in
        ' that frame's header, so it reaches the total once the last frame has been answered.
        If mActivityPacket.Data.CmdIndex = 4 Then
            iCount = ModTool.ByteToInt32(mActivityPacket.Data.CmdData, 0, 4)
            ProgressAdd(oEvents, iCount)
        End If
        If bIsRight Then
            ' The transfer is finished when progress equals the entry total. The queued frames and
            ' mParValue are then cleared, and the buffered &H35 payloads are parsed into
            ' DoorPassword entries.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                '-------------------结果处理-------------------
                mPacketDataList.Clear()
                mParValue = Nothing
                Dim oCardList As New List(Of DoorPassword)

                Dim oNewCard As DoorPassword()
                Dim i As Integer = 4
                Dim iCardCount As Integer = 5

                Dim bSinglePacket() As Byte
                Dim iMsgCount As Integer

                For Each bSinglePacket In mDatabuf
                    iMsgCount = ModTool.ByteToInt32(bSinglePacket, 0, 4)
                    If iMsgCount < 0 Then iMsgCount = 0
                    ' A header count larger than the payload allows is cut to (length - 4) \ 5,
                    ' and a negative count becomes 0.
                    If iMsgCount > (bSinglePacket.Length - 4) \ iCardCount Then iMsgCount = Math.Max(0, (bSinglePacket.Length - 4) \ iCardCount)
                    oNewCard = New DoorPassword(iMsgCount - 1) {}
                    i = 4
                    For j As Integer = 0 To iMsgCount - 1
                        oNewCard(j) = New DoorPassword
                        oNewCard(j).SetBytes(bSinglePacket.Copy(i, iCardCount))
                        i += iCardCount
                    Next
                    oCardList.AddRange(oNewCard)
                Next
                mDatabuf.Clear()
                '-------------------结果处理-------------------
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCardList)
            Else
                ' Not finished yet, so the next queued frame becomes active and is sent.
                oRtn.SendNew = True
                CommandNex()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same batching as WriteDoorPasswordList (60 entries of 5 bytes per frame), but under index 5.
    ''' Completion reports Nothing.
    ''' </summary>
    Public Overloads Function DeleteDoorPasswordList(ByVal oDoorPasswordList As List(Of DoorPassword)) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteDoorPasswordList
        mParValue = oDoorPasswordList
        Dim iPacketMaxLen As Integer = 60
        Dim iSingleLen As Integer = 5
        Dim iCount As Integer = 0
        Dim iPacketIndex As Integer = 0
        Dim bPacket As Byte() = New Byte(4 + (iSingleLen * iPacketMaxLen) - 1) {}
        Dim bSinglePacket() As Byte

        Array.Clear(bPacket, 0, bPacket.Length)
        iPacketIndex = 4
        For i As Integer = 0 To oDoorPasswordList.Count - 1
            Dim oCard As DoorPassword = oDoorPasswordList.Item(i)
            bSinglePacket = oCard.GetBytes()
            Array.Copy(bSinglePacket, 0, bPacket, iPacketIndex, iSingleLen)
            iPacketIndex += iSingleLen
            iCount += 1

            If iCount = iPacketMaxLen Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                CreateFrame(5, 5, 0, bPacket.Length, bPacket)
                Array.Clear(bPacket, 0, bPacket.Length)
                iCount = 0
                iPacketIndex = 4
            ElseIf i + 1 = oDoorPasswordList.Count Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                iPacketIndex = 4 + (iCount * iSingleLen)
                CreateFrame(5, 5, 0, iPacketIndex, bPacket.Copy(0, iPacketIndex))
            End If
        Next
        mProgressValue = 0
        mProgressMaxCount = oDoorPasswordList.Count
        mDatabuf.Clear()
        Return True
    End Function
    Public Overloads Sub DeleteDoorPasswordList_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bIsRight As Boolean

        If oData.CmdType = &H21 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bIsRight = True
        End If

        ' Progress grows by the entry count of the acknowledged delete frame, read from its 4-byte
        ' header.
        If mActivityPacket.Data.CmdIndex = 5 Then
            Dim iCount As Integer = mActivityPacket.Data.CmdData.ToInt32(0, 4)
            ProgressAdd(oEvents, iCount)
        End If
        If bIsRight Then
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                '-------------------结果处理-------------------
                mPacketDataList.Clear()
                mParValue = Nothing
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
            Else
                oRtn.SendNew = True
                CommandNex()
            End If
        End If
    End Sub
#End Region

#Region "时间组织方式获取及设置"
    Public Overloads Function ClearTimeGroup() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearTimeGroup
        ' Time-group commands use type 6; parameter 0 under index 1 clears every group.
        CreateFrame(6, 1, 0)
        Return True
    End Function
    Public Overloads Sub ClearTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub

    Public Overloads Function GetTimeGroup() As Boolean
        ' The device answers the read with one packet per time group. 64 is both the progress
        ' total and the number of groups checked for completeness.
        mProgressMaxCount = 64
        mDatabuf.Clear()
        mCommandCode = ConnectMain.eCommandCode.cmdGetTimeGroup
        CreateFrame(6, 2, 0)
        Return True
    End Function
    Public Overloads Sub GetTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Parameter &HFF with 4 bytes ends the stream, and parameter 0 with 226 bytes is one time
        ' group.
        If CheckDataType(oData, 6, 2, 255, 4) Then
            ReadTimeGroupOver(oEvents, oData, oRtn)
        ElseIf CheckDataType(oData, 6, 2, 0, 226) Then
            ReadTimeGroupStep(oEvents, oData, oRtn)
        End If
    End Sub

    ''' <summary>
    ''' Runs at the end of the stream. Byte 1 of every buffered packet (its group number) is marked
    ''' in a 256-slot table, which covers any byte value. If any of groups 1 to 64 is missing, the
    ''' read request is queued again and sent; otherwise all groups are built and the command ends.
    ''' </summary>
    Private Sub ReadTimeGroupOver(ByVal oEvents As INConnectEvent, _
                                  ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim i As Integer
        Dim bPacketData() As Byte
        Dim oWeekTimeGroup As WeekTimeGroup
        Dim bTime(255) As Boolean
        For i = 0 To mDatabuf.Count - 1
            bTime(mDatabuf.Item(i)(1)) = True
        Next
        Dim iExitNum As Boolean = False
        For i = 1 To 64
            If bTime(i) = False Then
                CreateFrame(6, 2, 0)
                iExitNum = True
            End If
        Next
        If iExitNum = True Then
            oRtn.SendNew = True
            CommandNex()
        Else
            Dim oNewTimeGroupList As New TimeGroupList(QuabeRix.Connect.ConnectInfo.e_EquptType.FC8900)
            For i = 0 To mDatabuf.Count - 1
                bPacketData = mDatabuf.Item(i)
                ' Group number n fills list item n - 1, taking the 224 bytes that start at offset
                ' 2 of its packet.
                oWeekTimeGroup = oNewTimeGroupList.Item(bPacketData(1) - 1)
                bPacketData = bPacketData.Copy(2, 224)
                oWeekTimeGroup.SetBytes(bPacketData)
            Next
            mDatabuf.Clear()
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oNewTimeGroupList)
            oRtn.Over = True
            mOver = oRtn.Over
        End If
    End Sub

    Private Sub ReadTimeGroupStep(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bPacketData() As Byte = oData.CmdData
        Dim i As Integer
        Dim bIsSave As Boolean
        Dim b() As Byte

        Dim bTimeGroupIndex As Byte = bPacketData(1)
        ' Group numbers above 64 are ignored. Otherwise progress is set to the group number and
        ' mSendTime to the arrival time.
        If bTimeGroupIndex > 64 Then Exit Sub
        mProgressValue = bTimeGroupIndex
        mSendTime = Date.Now
        '------------------------------------------------
        bIsSave = True
        ' Only the first packet for each group number is kept, so a repeated read after a gap adds
        ' no duplicates.
        For i = 0 To mDatabuf.Count - 1
            b = mDatabuf.Item(i)
            If b(1) = bTimeGroupIndex Then
                bIsSave = False
                Exit For
            End If
        Next
        If bIsSave = True Then
            mDatabuf.Add(oData.CmdData)
        End If
        ProgressAdd(oEvents)
    End Sub

    Public Overloads Function WriteTimeGroup(ByVal iGroupIndex As Integer, ByVal oWeekTimeGroup As WeekTimeGroup) As Boolean
        ' Byte 0 is the group number and bytes 1–224 are the week time groups; the frame declares
        ' 225 bytes. A group index above 255 or below 0 throws when stored in the byte.
        Dim bData() As Byte = New Byte(225) {}
        bData(0) = iGroupIndex
        Array.Copy(oWeekTimeGroup.GetBytes(), 0, bData, 1, 224)
        mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeGroup
        CreateFrame(6, 3, 0, 225, bData)
        Return True
    End Function
    Public Overloads Sub WriteTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "卡信息处理及设置"
    Public Overloads Function ReadCardInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadCardInfo
        ' Card commands use type 7, and this info reply is 16 bytes.
        CreateFrame(7, 1, 0)
        Return True
    End Function
    Public Overloads Sub ReadCardInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 7, 1, 0, 16)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim oCardInfo As Object = AnalyzeCardInfo(oData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCardInfo)
    End Sub
    Private Function AnalyzeCardInfo(ByVal oData As QuabeRix.Packet.IMPacketData) As Object
        Dim bPacketData() As Byte = oData.CmdData
        ' Four 4-byte counts: the capacity and stored count of the sorted area, then the capacity
        ' and stored count of the other area.
        Dim oValue = New With {.SortMaxCount = bPacketData.ToInt32(0, 4), .SortNowCount = bPacketData.ToInt32(4, 4), .MaxCount = bPacketData.ToInt32(8, 4), .NowCount = bPacketData.ToInt32(12, 4)}
        Return oValue
    End Function
    '-----------------------------------
    Public Overloads Function ClearCard(ByVal iMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearCard
        ' The mode is kept in mParValue so that the handler can raise it as the result once the
        ' clear is acknowledged.
        mParValue = iMode
        CreateFrame(7, 2, 0, 1, New Byte() {iMode})
        Return True
    End Function
    Public Overloads Sub ClearCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Any type &H21, index 1 reply is accepted here, without a check of its parameter.
        oRtn.Over = oData.CmdType = &H21 And oData.CmdIndex = 1
        mOver = oRtn.Over
        If oRtn.Over Then
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mParValue)
        End If
    End Sub

    '-----------------------------------------------------------------------
    Public Overloads Function GetCardList(ByVal iMode As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCardList
        ' Only modes 0 to 3 are accepted. The mode is kept in mParValue for the list request and
        ' for the result.
        If iMode < 0 Or iMode > 3 Then
            Return False
        End If
        mParValue = iMode
        mProgressMaxCount = 2
        CreateFrame(7, 1, 0)
        Return True
    End Function

    Public Overloads Sub GetCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bPacketData() As Byte
        Dim iCardCount As UInteger
        If mProgressValue = 1 Then
            If Not CheckDataType(oData, 7, 1, 0, 16) Then Exit Sub
            Dim oInfo As Object = AnalyzeCardInfo(oData)
            ' The total to fetch is the sorted count plus the other count.
            iCardCount = oInfo.SortNowCount
            iCardCount += oInfo.NowCount
            If iCardCount = 0 Then
                oRtn.Over = True
                mOver = oRtn.Over
                Dim oNewValue = New With {.uploadCount = 0, .Mode = mParValue, .CardList = New List(Of Card)}
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oNewValue)
            Else
                ' The progress total becomes the card count plus 2, and the list request carries
                ' the mode as its single payload byte.
                mProgressMaxCount = iCardCount + 2
                CreateFrame(7, 3, 0, 1, New Byte() {mParValue})
                CommandNex()
                oRtn.SendNew = True
                ProgressAdd(oEvents)
            End If
        Else
            If CheckDataType(oData, 7, 3, 255, 4) Then
                ' The end marker's 4-byte value is reported as uploadCount, next to the mode and
                ' the parsed cards.
                iCardCount = ModTool.ByteToInt32(oData.CmdData)
                Dim oNewValue = New With {.uploadCount = iCardCount, .Mode = mParValue, .CardList = New List(Of Card)()}
                Dim oCardList = oNewValue.CardList
                Dim oNewCards As FC8900Card()
                Dim i As Integer = 33

                Dim iNewCount As Integer = 0
                For Each bPacketData In mDatabuf
                    iCardCount = ModTool.ByteToInt32(bPacketData, 0, 4)
                    ' Card entries are 33 bytes after a 4-byte count. A packet of 4 + 10 × 33 =
                    ' 334 bytes holds 10, and a larger header count is clipped to that.
                    Dim iPacketCapacity As Integer = (bPacketData.Length - 4) \ 33
                    If iPacketCapacity < 0 Then iPacketCapacity = 0
                    If iCardCount > iPacketCapacity Then iCardCount = iPacketCapacity
                    i = 4
                    oNewCards = New FC8900Card(iCardCount - 1) {}
                    iNewCount = 0
                    For j As Integer = 0 To iCardCount - 1
                        If bPacketData.Length >= i + 33 Then
                            oNewCards(j) = New FC8900Card
                            oNewCards(j).SetBytes(bPacketData.Copy(i, 33))
                            iNewCount += 1
                            i += 33
                        Else
                            Exit For
                        End If
                    Next
                    ' Trims the array to the cards actually built, so that short packets leave no
                    ' Nothing entries.
                    If oNewCards.Length > iNewCount Then ReDim Preserve oNewCards(iNewCount - 1)
                    oCardList.AddRange(oNewCards)
                Next
                oRtn.Over = True
                mOver = oRtn.Over
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oNewValue)
            ElseIf oData.CmdType = &H37 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                bPacketData = oData.CmdData
                iCardCount = ModTool.ByteToInt32(bPacketData, 0, 4)
                mDatabuf.Add(oData.CmdData)
                ProgressAdd(oEvents, iCardCount)
                mSendTime = Date.Now
            End If
        End If
    End Sub

    Public Overloads Function GetCard(ByVal iCard As UInteger) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetCard
        Dim bData() As Byte = New Byte(4) {}
        ' Five bytes: byte 0 stays zero and the card number fills bytes 1–4, sent under index 3,
        ' parameter 1.
        Array.Copy(ModTool.Int32ToByte(iCard), 0, bData, 1, 4)
        CreateFrame(7, 3, 1, 5, bData)
        mParValue = iCard
        Return True
    End Function
    Public Overloads Sub GetCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 7, 3, 1, 33)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        Dim bPacketData() As Byte = oData.CmdData
        Dim IsValue As Boolean = False
        ' A reply whose first six bytes are all 255 means no such card and is reported as Nothing.
        ' Any other value there yields a parsed FC8900Card.
        For i As Integer = 0 To 5
            If bPacketData(i) <> 255 Then
                IsValue = True
                Exit For
            End If
        Next
        If IsValue Then
            Dim oValue As New FC8900Card
            oValue.SetBytes(bPacketData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
        Else
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
        End If
    End Sub

    '-----------------------------------------------------------------------
    Public Overloads Function WriteCardList(ByVal oCardList As List(Of Card)) As Boolean
        ' Same batching scheme as WriteDoorPasswordList, with 10 cards of 33 bytes per frame, so a
        ' full frame is 334 bytes. 25 cards give frames of 10, 10 and 5, the last trimmed to 4 +
        ' 165 = 169 bytes. List items must be FC8900Card because of the narrowing assignment.
        mCommandCode = ConnectMain.eCommandCode.cmdWriteCardList
        mParValue = oCardList
        Dim iPacketMaxLen As Integer = 10
        Dim iSingleLen As Integer = 33
        Dim iCount As Integer = 0
        Dim iPacketIndex As Integer = 0
        Dim bPacket As Byte() = New Byte(4 + (iSingleLen * iPacketMaxLen) - 1) {}
        Dim bSinglePacket() As Byte

        Array.Clear(bPacket, 0, bPacket.Length)
        iPacketIndex = 4
        For i As Integer = 0 To oCardList.Count - 1
            Dim oCard As FC8900Card = oCardList.Item(i)
            bSinglePacket = oCard.GetBytes()
            Array.Copy(bSinglePacket, 0, bPacket, iPacketIndex, iSingleLen)
            iPacketIndex += iSingleLen
            iCount += 1

            If iCount = iPacketMaxLen Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                CreateFrame(7, 4, 0, bPacket.Length, bPacket)
                Array.Clear(bPacket, 0, bPacket.Length)
                iCount = 0
                iPacketIndex = 4
            ElseIf i + 1 = oCardList.Count Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                iPacketIndex = 4 + (iCount * iSingleLen)
                CreateFrame(7, 4, 0, iPacketIndex, bPacket.Copy(0, iPacketIndex))
            End If
        Next
        mProgressValue = 0
        mProgressMaxCount = oCardList.Count
        mDatabuf.Clear()
        Return True
    End Function

    Public Overloads Sub WriteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bIsRight As Boolean
        Dim iCount As Long = 0

        If oData.CmdType = &H21 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bIsRight = True
        ElseIf oData.CmdType = &H37 And oData.CmdIndex = 4 And oData.CmdPar = &HFF Then
            mDatabuf.Add(oData.CmdData)
            bIsRight = True
        End If

        ' Progress grows by the card count of the acknowledged write frame, so it meets the list
        ' size after the last frame.
        If mActivityPacket.Data.CmdIndex = 4 Then
            iCount = ModTool.ByteToInt32(mActivityPacket.Data.CmdData, 0, 4)
            ProgressAdd(oEvents, iCount)
        End If
        If bIsRight Then
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                '-------------------结果处理-------------------
                mPacketDataList.Clear()
                mParValue = Nothing
                Dim oCardList As New List(Of Card)

                Dim oNewCard As FC8900Card()
                Dim i As Integer = 1
                Dim iCardCount As Integer = 33

                Dim bSinglePacket() As Byte
                Dim iMsgCount As Integer

                For Each bSinglePacket In mDatabuf
                    iMsgCount = ModTool.ByteToInt32(bSinglePacket, 0, 4)
                    If iMsgCount < 0 Then iMsgCount = 0
                    ' Counts are clipped to the whole 33-byte entries that the payload holds, and
                    ' negative counts become 0.
                    If iMsgCount > (bSinglePacket.Length - 4) \ iCardCount Then iMsgCount = Math.Max(0, (bSinglePacket.Length - 4) \ iCardCount)
                    oNewCard = New FC8900Card(iMsgCount - 1) {}
                    i = 4
                    For j As Integer = 0 To iMsgCount - 1
                        oNewCard(j) = New FC8900Card
                        oNewCard(j).SetBytes(bSinglePacket.Copy(i, iCardCount))
                        i += iCardCount
                    Next
                    oCardList.AddRange(oNewCard)
                Next
                mDatabuf.Clear()
                '-------------------结果处理-------------------
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCardList)
            Else
                oRtn.SendNew = True
                CommandNex()
            End If
        End If
    End Sub
    '----------------------------------
    Public Overloads Function WriteSortCardList(ByVal oCardList As List(Of Card)) As Boolean
        ' Sorts the caller's list in place. It then queues a start frame (parameter 0), data
        ' frames (parameter 1) and an end frame (parameter 2).
        mCommandCode = ConnectMain.eCommandCode.cmdWriteSortCardList
        mParValue = oCardList
        oCardList.Sort()
        CreateFrame(7, 7, 0)

        Dim iPacketMaxLen As Integer = 10
        Dim iSingleLen As Integer = 33
        Dim iCount As Integer = 0
        Dim iPacketIndex As Integer = 0
        Dim i As Long = 1
        ' Data frames have an 8-byte header: bytes 0–3 give the position of the frame's first
        ' card, counted from 1, and bytes 4–7 give the card count. Up to 10 cards of 33 bytes
        ' follow.
        Dim bPacket As Byte() = New Byte(8 + (iSingleLen * iPacketMaxLen) - 1) {}
        Array.Clear(bPacket, 0, bPacket.Length)

        Dim bSinglePacket() As Byte
        iPacketIndex = 8

        ' Byte 3 set to 1 is the start position of the first frame. Later frames take their
        ' position from Int32ToByte(i), where i has counted cards from 1, so 25 cards give frames
        ' starting at 1, 11 and 21 with counts 10, 10 and 5.
        bPacket(3) = 1
        For j As Integer = 0 To oCardList.Count - 1
            Dim oCard As FC8900Card = oCardList.Item(j)
            bSinglePacket = oCard.GetBytes()
            Array.Copy(bSinglePacket, 0, bPacket, iPacketIndex, iSingleLen)
            iPacketIndex += iSingleLen
            i += 1
            iCount += 1

            Dim bData() As Byte
            If iCount = iPacketMaxLen Then
                bData = ModTool.Int32ToByte(iCount)
                Array.Copy(bData, 0, bPacket, 4, 4)
                CreateFrame(7, 7, 1, bPacket.Length, bPacket)
                Array.Clear(bPacket, 0, bPacket.Length)
                bData = ModTool.Int32ToByte(i)
                Array.Copy(bData, bPacket, 4)
                iCount = 0
                iPacketIndex = 8
            ElseIf j + 1 = oCardList.Count Then
                bData = ModTool.Int32ToByte(iCount)
                Array.Copy(bData, 0, bPacket, 4, 4)
                iPacketIndex = 8 + (iCount * iSingleLen)
                CreateFrame(7, 7, 1, iPacketIndex, bPacket.Copy(0, iPacketIndex))
            End If
        Next
        CreateFrame(7, 7, 2)
        ' The progress total is the card count plus the start and end frames.
        mProgressMaxCount = oCardList.Count + 2
        mDatabuf.Clear()
        Return True
    End Function
    Public Overloads Sub WriteSortCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bIsRight As Boolean
        If oData.CmdType = &H21 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bIsRight = True
        End If
        If bIsRight Then
            ' The acknowledgement of the end frame (parameter 2) finishes the command and reports
            ' Nothing, because mParValue is cleared first.
            If mActivityPacket.Data.CmdPar = 2 Then
                oRtn.Over = True
                mOver = True
                '-------------------结果处理-------------------
                mPacketDataList.Clear()
                mParValue = Nothing
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mParValue)
            End If


            ' For data frames, progress grows by the count in header bytes 4–7; the start and end
            ' frames add one each.
            If mActivityPacket.Data.CmdPar = 1 Then
                Dim iValue As Integer = ModTool.ByteToInt32(mActivityPacket.Data.CmdData, 4, 4)
                ProgressAdd(oEvents, iValue)
            Else
                ProgressAdd(oEvents)
            End If

            oRtn.SendNew = True
            CommandNex()
            ' Progress beyond the total also closes the command and clears the queue and
            ' mParValue.
            If mProgressValue > mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                '-------------------结果处理-------------------
                mPacketDataList.Clear()
                mParValue = Nothing
            End If
        End If
    End Sub
    '-----------------------------------------------------------------------

    Public Overloads Function DeleteCardList(ByVal oCardList As List(Of Card)) As Boolean
        ' Entries are 5 bytes, with byte 0 zero and the card number from ma in bytes 1–4. Ten go
        ' in each frame behind a 4-byte count, so a full frame is 54 bytes, and 23 cards give
        ' frames of 10, 10 and 3.
        mCommandCode = ConnectMain.eCommandCode.cmdDeleteCardList
        mParValue = oCardList
        Dim iPacketMaxLen As Integer = 10
        Dim iSingleLen As Integer = 5
        Dim iCount As Integer = 0
        Dim iPacketIndex As Integer = 0
        Dim bPacket As Byte() = New Byte(4 + (iSingleLen * iPacketMaxLen) - 1) {}

        Array.Clear(bPacket, 0, bPacket.Length)
        iPacketIndex = 4
        For i As Integer = 0 To oCardList.Count - 1
            Dim oCard As Card = oCardList.Item(i)
            Array.Copy(ModTool.Int32ToByte(oCard.ma), 0, bPacket, iPacketIndex + 1, 4)
            iPacketIndex += iSingleLen
            iCount += 1

            If iCount = iPacketMaxLen Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                CreateFrame(7, 5, 0, bPacket.Length, bPacket)
                Array.Clear(bPacket, 0, bPacket.Length)
                iCount = 0
                iPacketIndex = 4
            ElseIf i + 1 = oCardList.Count Then
                Array.Copy(ModTool.Int32ToByte(iCount), 0, bPacket, 0, 4)
                iPacketIndex = 4 + (iCount * iSingleLen)
                CreateFrame(7, 5, 0, iPacketIndex, bPacket.Copy(0, iPacketIndex))
            End If
        Next
        ' Unlike WriteCardList, the limit comes from mPacketDataList.Count, and DeleteCardList_Return
        ' adds one per acknowledgement instead of a card count.
        mProgressMaxCount = mPacketDataList.Count
        mDatabuf.Clear()
        Return True
    End Function
    Public Overloads Sub DeleteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bIsRight As Boolean

        If oData.CmdType = &H21 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
            bIsRight = True
        End If
        If bIsRight Then
            ' The command finishes when progress equals the number of frames. Otherwise the next
            ' frame is sent and progress goes up by one.
            If mProgressValue = mProgressMaxCount Then
                oRtn.Over = True
                mOver = True
                '-------------------结果处理-------------------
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

#Region "获取记录信息"
    ''' <summary>
    ''' Turns a record pushed during monitoring into a Record. Codes 1–6 map to a record type, and
    ''' any other code, or a type without a length, returns False and leaves oRecord as it was.
    ''' Activator creates the class that GetRecordLen selects, and that instance fills itself from
    ''' bData.
    ''' </summary>
    Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
        Dim iRecordMode As Record.eRecordType = Me.GetRecordTypeOnNum(iRecordCode)
        If iRecordMode = -1 Then Return False

        Dim tType As Type = GetType(Record)
        Dim iLen As Integer = Me.GetRecordLen(iRecordMode, tType)

        If iLen = 0 Then Return False

        oRecord = Activator.CreateInstance(tType)
        oRecord.SetBytes(iRecordMode, bData)
        Return True
    End Function

#Region "获取记录处理信息"
    Public Overloads Function GetRecordInfo() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetRecordInfo
        ' Record commands use type 8. The info reply is 78 bytes, six blocks of 13.
        CreateFrame(8, 1, 0)
        Return True
    End Function
    Public Overloads Sub GetRecordInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 8, 1, 0, 78)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub


        Dim oValue As Collection = AnalyzeRecordInfo(oData)
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oValue)
    End Sub

    ''' <summary>
    ''' Parses six 13-byte blocks in record-number order (card, button, door state, software, alarm,
    ''' system), each keyed by ConnectMain.GetRecordModeKey for its type. A block holds the
    ''' capacity, the write address, the upload address and a circular flag.
    ''' </summary>
    Private Function AnalyzeRecordInfo(ByVal oData As QuabeRix.Packet.IMPacketData) As Collection
        Dim oReturnValue As New Collection
        Dim bPacketData() As Byte = oData.CmdData
        Dim iSingleLen As Integer = 13
        Dim bTmp As Byte() = New Byte(13) {}
        Dim iIndex As Integer = 0
        Dim sName As String = String.Empty

        For j As Integer = 0 To 5
            Dim oValue As New RecordInfo
            Array.Copy(bPacketData, iIndex, bTmp, 0, iSingleLen)
            iIndex += iSingleLen

            sName = ConnectMain.GetRecordModeKey(GetRecordTypeOnNum(j + 1))

            oValue.MaxCount = ModTool.ByteToInt32(bTmp, 0, 4)
            oValue.RecordAddr = ModTool.ByteToInt32(bTmp, 4, 4)
            oValue.UploadAddr = ModTool.ByteToInt32(bTmp, 8, 4)
            oValue.Circle = bTmp(12)

            ' Addresses above the capacity are treated as 0, and a flag of 255 as 1.
            If oValue.RecordAddr > oValue.MaxCount Then oValue.RecordAddr = 0
            If oValue.UploadAddr > oValue.MaxCount Then oValue.UploadAddr = 0
            If oValue.Circle = 255 Then oValue.Circle = 1
            ' New-record count: the full capacity once the buffer has wrapped, otherwise the
            ' distance from the upload address to the write address, wrapping when needed.
            ' Capacity 1000, write 300, upload 250 gives 50; write 100, upload 900 gives 100 +
            ' (1000 - 900) = 200.
            If oValue.Circle <> 0 Then oValue.NewRecord = oValue.MaxCount
            If oValue.Circle = 0 Then
                If oValue.RecordAddr = oValue.UploadAddr Then oValue.NewRecord = 0
                If oValue.RecordAddr > oValue.UploadAddr Then oValue.NewRecord = oValue.RecordAddr - oValue.UploadAddr
                If oValue.RecordAddr < oValue.UploadAddr Then oValue.NewRecord = oValue.RecordAddr + (oValue.MaxCount - oValue.UploadAddr)
            End If

            oReturnValue.Add(oValue, sName)
        Next
        Return oReturnValue
    End Function
    ''' <summary>
    ''' Record numbers 1–6 map to the six types. Anything else returns -1 converted to the enum,
    ''' which callers test for.
    ''' </summary>
    Private Function GetRecordTypeOnNum(ByVal i As Short) As Record.eRecordType
        Dim eType(6) As Record.eRecordType
        If i >= 1 And i <= 6 Then
            eType(1) = Record.eRecordType.eCardRecord
            eType(2) = Record.eRecordType.eButtonRecord
            eType(3) = Record.eRecordType.eDoorStateRecord
            eType(4) = Record.eRecordType.eSoftwareRecord
            eType(5) = Record.eRecordType.eAlarmRecord
            eType(6) = Record.eRecordType.eSystemRecord
            Return eType(i)
        Else
            Return -1
        End If
    End Function
    Private Function GetRecordNumOnType(ByVal iType As Record.eRecordType) As Byte
        ' Reverse mapping through an 11-slot table indexed by the enum value. Unlisted types give
        ' 0, and an enum value above 10 would index outside the table.
        Dim bNum(10) As Byte
        bNum(Record.eRecordType.eCardRecord) = 1
        bNum(Record.eRecordType.eButtonRecord) = 2
        bNum(Record.eRecordType.eDoorStateRecord) = 3
        bNum(Record.eRecordType.eSoftwareRecord) = 4
        bNum(Record.eRecordType.eAlarmRecord) = 5
        bNum(Record.eRecordType.eSystemRecord) = 6
        Return bNum(iType)
    End Function
#End Region

#Region "清空所有记录"
    Public Overloads Function ClearAllRecord() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearAllRecord
        ' Index 2, parameter 0 clears every record type; ClearRecordOnly uses parameter 1 with a
        ' one-byte record number.
        CreateFrame(8, 2, 0)
        Return True
    End Function
    Public Overloads Sub ClearAllRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "清除记录数据"
    Public Overloads Function ClearRecordOnly(ByVal iRecordMode As Record.eRecordType) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdClearRecordOnly
        mRecordMode = iRecordMode
        Dim bNum As Byte = GetRecordNumOnType(iRecordMode)
        CreateFrame(8, 2, 1, 1, New Byte() {bNum})
        Return True
    End Function
    Public Overloads Sub ClearRecordOnly_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' For these record-pointer commands, IsOKData also receives mRecordMode.
        oRtn.Over = IsOKData(oEvents, oData, mRecordMode)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "更新最后所访问的位置及循环记录标志"
    Public Overloads Function UpdateReocrdFlag(ByVal iRecordMode As Record.eRecordType, ByVal lUpdateAddr As UInteger, ByVal bCircle As Boolean) As Boolean
        ' Six bytes: the record number, the 4-byte upload address, and the circular flag (1 when
        ' bCircle is set, else 0).
        Dim bData(5) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(ModTool.Int32ToByte(lUpdateAddr), 0, bData, 1, 4)
        If bCircle Then
            bData(5) = 1
        End If
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdFlag
        mRecordMode = iRecordMode
        CreateFrame(8, 3, 0, 6, bData)
        Return True
    End Function
    Public Overloads Sub UpdateReocrdFlag_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mRecordMode)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "更新记录结束位置"
    Public Overloads Function UpdateReocrdEndFlag(ByVal iRecordMode As Record.eRecordType, ByVal lRecordAddr As Long) As Boolean
        ' Five bytes: the record number and the 4-byte end address. CUInt throws for negative
        ' values or values beyond UInteger's range.
        Dim bData(4) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(ModTool.Int32ToByte(CUInt(lRecordAddr)), 0, bData, 1, 4)
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdEndFlag
        mRecordMode = iRecordMode
        CreateFrame(8, 3, 1, 5, bData)
        Return True
    End Function
    Public Overloads Sub UpdateReocrdEndFlag_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = IsOKData(oEvents, oData, mRecordMode)
        mOver = oRtn.Over
    End Sub
#End Region

#Region "根据参数读取指定段记录数"
    Public Overloads Function ReadRecordOnFlay(ByVal iRecordMode As Record.eRecordType, _
                    ByVal lBeginAddr As UInteger, ByVal lCount As UInt16) As Boolean

        ' Nine bytes: the record number, the 4-byte start address, and the count widened to 4
        ' bytes. The progress total is the requested count.
        Dim bData(8) As Byte
        bData(0) = GetRecordNumOnType(iRecordMode)
        Array.Copy(ModTool.Int32ToByte(lBeginAddr), 0, bData, 1, 4)
        Array.Copy(ModTool.Int32ToByte(lCount), 0, bData, 5, 4)
        mProgressMaxCount = lCount
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecordOnFlay
        mRecordMode = iRecordMode
        CreateFrame(8, 4, 0, 9, bData)

        Return True
    End Function

    Public Overloads Sub ReadRecordOnFlay_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim iCount As Long

        ' A data packet is buffered, progress goes up by its count, and the time is refreshed.
        If oData.CmdType = &H38 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
            Dim bPacketData() As Byte = oData.CmdData
            mSendTime = Now()
            mDatabuf.Add(bPacketData)
            iCount = ModTool.ByteToInt32(bPacketData, 0, 4)
            ProgressAdd(oEvents, iCount)

        ElseIf oData.CmdType = &H38 And oData.CmdIndex = 4 And oData.CmdPar = &HFF And oData.DataLen = 4 Then
            iCount = ModTool.ByteToInt32(oData.CmdData)

            Dim oNewValue = GetRecordList()
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, New With {.RecordType = mRecordMode, .Record = oNewValue})

            oRtn.Over = True
            mOver = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the Record class for a type and returns its data length: 13 bytes for card records
    ''' and 8 for the other five types. An unknown type returns 0 and leaves oType unchanged.
    ''' </summary>
    Private Function GetRecordLen(ByVal iRecordMode As Record.eRecordType, ByRef oType As Type) As Short
        Dim iLen As Integer = 8
        Select Case iRecordMode
            Case Record.eRecordType.eCardRecord
                oType = GetType(FC8900Record_CardRecord)
                iLen = 13
            Case Record.eRecordType.eButtonRecord
                oType = GetType(FC8900Record_ButtonRecord)
            Case Record.eRecordType.eDoorStateRecord
                oType = GetType(FC8900Record_DoorStateRecord)
            Case Record.eRecordType.eSoftwareRecord
                oType = GetType(FC8900Record_SoftwareRecord)
            Case Record.eRecordType.eAlarmRecord
                oType = GetType(FC8900Record_AlarmRecord)
            Case Record.eRecordType.eSystemRecord
                oType = GetType(FC8900Record_SystemRecord)
            Case Else
                Return 0
        End Select
        Return iLen
    End Function

    ''' <summary>
    ''' Parses every buffered record packet for mRecordMode. A packet is a 4-byte count followed by
    ''' entries of a 4-byte event number plus the record bytes, so card entries are 17 bytes and the
    ''' others 12. It returns Nothing for an unknown type and clears mDatabuf after parsing.
    ''' </summary>
    Private Function GetRecordList() As List(Of Record)
        Dim oReturnValue As New List(Of Record)()
        Dim bData() As Byte
        Dim iListCount As Integer
        Dim i As Integer

        Dim iSingleLen As Integer
        Dim oType As Type = GetType(Record)
        iSingleLen = GetRecordLen(mRecordMode, oType)
        If iSingleLen = 0 Then Return Nothing

        Dim bPacket() As Byte
        Dim oNewValue() As Record
        Dim lNum As UInteger = 0
        For Each bData In mDatabuf
            iListCount = ModTool.ByteToInt32(bData, 0, 4)
            ' Counts are clipped to whole entries, so a card packet of 4 + 20 × 17 = 344 bytes
            ' holds 20.
            Dim iPacketCapacity As Integer = (bData.Length - 4) \ (iSingleLen + 4)
            If iPacketCapacity < 0 Then iPacketCapacity = 0
            If iListCount < 0 Then iListCount = 0
            If iListCount > iPacketCapacity Then iListCount = iPacketCapacity
            i = 4

            ReDim bPacket(iSingleLen - 1)
            ReDim oNewValue(iListCount - 1)

            For j As Integer = 0 To iListCount - 1
                lNum = ModTool.ByteToInt32(bData, i, 4)
                Array.Copy(bData, i + 4, bPacket, 0, iSingleLen)
                oNewValue(j) = Activator.CreateInstance(oType)
                ' The event number comes from the 4 bytes in front of each record's data.
                oNewValue(j).EventNum = lNum
                oNewValue(j).SetBytes(mRecordMode, bPacket)

                i += (iSingleLen + 4)
                If i + iSingleLen > bData.Length Then Exit For
            Next
            oReturnValue.AddRange(oNewValue)
        Next
        mDatabuf.Clear()
        Return oReturnValue
    End Function
#End Region

#Region "从记录指针开始，向前读取多个记录"
    '获取记录，从记录指针开始，向前读取相应数量的记录
    Public Overloads Function ReadRecord(ByVal iRecordMode As Record.eRecordType, _
                                         ByVal lCount As Integer) As Boolean
        ' Two-argument form, which requests 20 records per frame.
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
        mRecordMode = iRecordMode
        mReadRecordMaxCount = lCount
        ' Starts at step 1 by requesting the record info, from which the read range is worked out.
        mReadRecordStep = 1
        mProgressMaxCount = 1 + lCount
        mReadRecordSinglePacketMax = 20
        mDatabuf.Clear()

        CreateFrame(8, 1, 0)
        Return True
    End Function
    Public Overloads Function ReadRecord(ByVal iRecordMode As Record.eRecordType, _
                                         ByVal lCount As Integer, ByVal iSinglePacketMax As Integer) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
        mRecordMode = iRecordMode
        mReadRecordMaxCount = lCount
        mReadRecordStep = 1
        mProgressMaxCount = 1 + lCount
        ' Records per frame are kept between 20 and 400, so 10 becomes 20 and 1000 becomes 400.
        If iSinglePacketMax < 20 Then iSinglePacketMax = 20
        If iSinglePacketMax > 400 Then iSinglePacketMax = 400
        mReadRecordSinglePacketMax = iSinglePacketMax
        mDatabuf.Clear()

        CreateFrame(8, 1, 0)
        Return True
    End Function
    Public Overloads Sub ReadRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' Each reply is routed by mReadRecordStep.
        Select Case mReadRecordStep
            Case 1
                ' Step 1 waits for the 78-byte record info and then plans the read.
                If Not CheckDataType(oData, 8, 1, 0, 78) Then Exit Sub
                ReadRecordStep1(oEvents, oData, oRtn)
            Case 2
                ' Step 2, data packet: the count sits at offset 0 and the first entry's address at
                ' offset 4. The packet is kept only if CheckRecordBeginNum accepts that address,
                ' and SetRecordNum and ProgressAdd then register its records. The arrival time is
                ' recorded for every such packet.
                If oData.CmdType = &H38 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
                    Dim bDataBuf As Byte() = oData.CmdData
                    Dim iListCount As Integer
                    iListCount = ModTool.ByteToInt32(bDataBuf, 0, 4)
                    Dim lAddr As UInteger = ModTool.ByteToInt32(bDataBuf, 4, 4)
                    If CheckRecordBeginNum(lAddr) Then
                        mDatabuf.Add(oData.CmdData)
                        SetRecordNum(lAddr, iListCount)
                        ProgressAdd(oEvents, iListCount)
                    End If
                    mSendTime = Date.Now
                ElseIf CheckDataType(oData, 8, 4, 255, 4) Then
                    If IsEndPacket() Then '已获取所有记录编号
                        If CheckRecordNum(mReadRecordModeByte, 300) Then
                            '不执行获取记录信息流程
                            CommandNex()
                            oRtn.SendNew = True
                        Else
                            ReadRecordStep3(oRtn)
                        End If
                    Else
                        CommandNex()
                        oRtn.SendNew = True
                    End If
                End If
            Case 3
                ' Step 3: an acknowledgement of the pointer update lets GetRecordList build the
                ' result from everything buffered. The start-address table is then released.
                If oData.CmdType = &H21 And oData.CmdIndex = 1 Then
                    Dim oNewValue As List(Of Record) = GetRecordList()
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, New With {.RecordType = mRecordMode, .Record = oNewValue})
                    mRecordBeginNumList = Nothing
                    oRtn.Over = True
                    mOver = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Plans the read from the record info for mRecordMode.
    ''' </summary>
    Private Sub ReadRecordStep1(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim oInfo As Collection = AnalyzeRecordInfo(oData)
        Dim sName As String = ConnectMain.GetRecordModeKey(mRecordMode)
        Dim oValue As RecordInfo = TryCast(oInfo(sName), RecordInfo)

        Dim lBeginAddr As UInteger = oValue.RecordAddr
        Dim lNewCount As UInteger = oValue.NewRecord
        Dim lUploadAddr As UInteger = oValue.UploadAddr
        Dim iCircle As Integer = oValue.Circle
        Dim iMaxCount As UInteger = oValue.MaxCount

        Dim bPacketData() As Byte
        Dim bTmp() As Byte

        ' With no new records, an empty list is reported and the command stops.
        If lNewCount = 0 Then
            oRtn.Over = True
            mOver = True
            Dim oResultValue As New List(Of Record)()
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, New With {.RecordType = mRecordMode, .Record = oResultValue})
        Else
            ' A zero request, or one above the new-record count, becomes the new-record count, and
            ' nothing above the capacity is read.
            If lNewCount < mReadRecordMaxCount Or mReadRecordMaxCount = 0 Then mReadRecordMaxCount = lNewCount
            If mReadRecordMaxCount > iMaxCount Then mReadRecordMaxCount = iMaxCount
            Dim iSinglePacketMax As Integer = mReadRecordSinglePacketMax  '单次获取上限

            '根据单次获取上限拆分读取
            '用maxCount - 上传指针 计算下次获取记录起始地址
            If iCircle > 0 Then lUploadAddr = lBeginAddr '循环记录时，从当前记录地址开始
            ' Reading starts one past the upload address, or one past the write address when the
            ' buffer has wrapped.
            lUploadAddr += 1
            Dim iReadCount As Integer = mReadRecordMaxCount

            mRecordBeginNumList = New Dictionary(Of UInteger, Byte)(mReadRecordMaxCount)
            mReadRecordModeByte = GetRecordNumOnType(mRecordMode)
            While True
                ' Each pass covers the stretch up to the end of the buffer, split into frames of
                ' at most iSinglePacketMax records. With capacity 1000, upload 950, 200 requested
                ' and 20 per frame, the first pass reads 50 records from 951 (20, 20, 10). The
                ' address then wraps to 1, and the second pass reads 150 (seven frames of 20 and
                ' one of 10), leaving the end address at 150.
                Dim iNewCount As Integer = iMaxCount - (lUploadAddr - 1) '剩余最大数
                If iNewCount > mReadRecordMaxCount Then iNewCount = mReadRecordMaxCount
                Dim iPacketCount As Integer = iNewCount \ iSinglePacketMax '需获取包数
                Dim lPacketReadCount As UShort
                If (iNewCount Mod iSinglePacketMax) > 0 Then '有零头则总包数+1
                    iPacketCount += 1
                End If

                lPacketReadCount = 0

                ' AddRecordNum registers the start and length of this stretch before its frames
                ' are built.
                AddRecordNum(lUploadAddr, iNewCount)

                For n As Integer = 1 To iPacketCount '依次获取指定包数记录编号

                    '生成一包数据-------------------------------------------
                    lPacketReadCount = iSinglePacketMax
                    ' The last frame of a stretch takes only the remainder.
                    If lPacketReadCount > iNewCount Then lPacketReadCount = iNewCount
                    bPacketData = New Byte(8) {}
                    bPacketData(0) = mReadRecordModeByte
                    '起始地址
                    bTmp = ModTool.Int32ToByte(lUploadAddr)
                    ' Each frame is a record number, a 4-byte start address and a 4-byte count,
                    ' sent under index 4, parameter 0.
                    Array.Copy(bTmp, 0, bPacketData, 1, 4)
                    '获取数量
                    bTmp = ModTool.Int32ToByte(lPacketReadCount)
                    Array.Copy(bTmp, 0, bPacketData, 5, 4)

                    CreateFrame(8, 4, 0, 9, bPacketData)
                    lUploadAddr += lPacketReadCount '调整下次提取起始地址
                    mReadRecordMaxCount -= lPacketReadCount  '调整待读取数量
                    iNewCount -= lPacketReadCount  '调整待读取数量

                    If mReadRecordMaxCount <= 0 Then Exit For
                    If iNewCount <= 0 Then Exit For
                Next
                ' If records remain, the stretch ended at the buffer end, so the address wraps to
                ' 1.
                If mReadRecordMaxCount > 0 Then
                    If lUploadAddr >= iMaxCount Then lUploadAddr = 1
                Else
                    Exit While
                End If
            End While '总需要拆分小包次数完成

            ' Address of the last record requested; ReadRecordStep3 later writes it back as the
            ' new upload address.
            mRecordEndUploadAddr = lUploadAddr - 1

            ' The requested count is restored so the progress total becomes that count plus one,
            ' with progress starting at 2.
            mReadRecordMaxCount = iReadCount '还原最大值（用作计算进度信息）
            mReadRecordStep = 2 '更改获取记录流程步骤
            mProgressMaxCount = 1 + mReadRecordMaxCount '更新进度信息
            mProgressValue = 2
            ' ReadRecord cleared mDatabuf, so setting its Capacity here cannot fall below its
            ' Count.
            mDatabuf.Capacity = mReadRecordMaxCount \ 10
            oRtn.SendNew = True '发送新信息
            ' The first queued read frame becomes active and is sent.
            CommandNex()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds one read-request frame for the base class, using the same 9-byte layout as
    ''' ReadRecordStep1. The ByRef arguments are not changed here.
    ''' </summary>
    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInteger, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
        '生成一包数据-------------------------------------------
        Dim bPacketData() As Byte = New Byte(8) {}
        bPacketData(0) = iReocrdMode
        '起始地址
        Dim bTmp() As Byte = ModTool.Int32ToByte(iBeginNum)
        Array.Copy(bTmp, 0, bPacketData, 1, 4)
        '获取数量
        bTmp = ModTool.Int32ToByte(iReadCount)
        Array.Copy(bTmp, 0, bPacketData, 5, 4)
        CreateFrame(8, 4, 0, 9, bPacketData)
        '-------------------------------------------------------
    End Sub

    Private Sub ReadRecordStep3(ByVal oRtn As QuabeRix.Command.CommandReturn)
        Dim bPacketData() As Byte
        Dim bTmp() As Byte

        ' Writes the end address as the upload pointer with circular flag 0, the same 6-byte frame
        ' as UpdateReocrdFlag. It then moves to step 3, where the acknowledgement completes the
        ' read.
        bPacketData = New Byte(5) {}
        bPacketData(0) = mReadRecordModeByte
        '上传地址
        bTmp = ModTool.Int32ToByte(mRecordEndUploadAddr)
        Array.Copy(bTmp, 0, bPacketData, 1, 4)
        bPacketData(5) = 0
        CreateFrame(8, 3, 0, 6, bPacketData)
        oRtn.SendNew = True
        CommandNex()
        mReadRecordStep = 3
    End Sub

#End Region
#End Region

#Region "软件文件上传"
    ''' <summary>
    ''' File-upload state: the whole file, the next offset, the file length, the current step, the
    ''' reused send buffer and the chunk size.
    ''' </summary>
    Private mFileBuf As Byte()
    Private mFileIndex As Integer
    Private mFileLen As Integer
    Private mFileStep As Integer
    Private mFileSendBuf As List(Of Byte)
    Private mFilePacketMax As Integer
    Public Overloads Function UploadSoftwareFile(ByVal bFileBuf() As Byte) As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdUploadFile
        mFileBuf = bFileBuf
        mFileIndex = 0
        mFileLen = bFileBuf.Length
        mFilePacketMax = 512
        ' The progress total is 3 plus the number of whole chunks, so 1300 bytes give 3 + 2 = 5.
        mProgressMaxCount = 3 + mFileLen \ mFilePacketMax
        mFileStep = 1
        ' The opening frame (type 10, index 1) carries no data; its reply starts the chunk
        ' sequence.
        CreateFrame(10, 1, 0)
        Return True
    End Function
    ''' <summary>
    ''' Step 1 turns the active packet into the first data packet. Step 2 sends further data packets
    ''' until mFileIndex reaches the length, then the CRC packet. Step 3 ends the command with the
    ''' first byte of the final reply. Steps 1 and 2 advance on any reply without checking its type.
    ''' </summary>
    Public Overloads Sub UploadSoftwareFile_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = False
        Select Case mFileStep
            Case 1
                ' Later packets reuse the active packet instead of queueing new frames.
                mFileSendBuf = New List(Of Byte)(264)
                CreateFilePacket()
                mFileStep = 2
                oRtn.SendNew = True
                ProgressAdd(oEvents)
            Case 2
                If mFileIndex >= mFileLen Then
                    CreateFileOverPacket()
                    ' Before the CRC packet, the connection's timeout becomes 60000 ms and its
                    ' RestartCount 0. Both are set on the shared ConnectInfo, and this command
                    ' does not restore them.
                    mInfo.TimeOutMSEL = 60000
                    mInfo.RestartCount = 0
                    mFileStep = 3
                Else
                    CreateFilePacket()
                End If
                oRtn.SendNew = True
                ProgressAdd(oEvents)
            Case 3
                oRtn.Over = True
                ' The result is the first byte of the reply.
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.Item(0))
        End Select
        mOver = oRtn.Over
    End Sub
    ''' <summary>
    ''' Chunk payload: a 4-byte offset, a 4-byte length, then the data. A 1300-byte file goes out as
    ''' chunks at 0, 512 and 1024, the last holding 276 bytes.
    ''' </summary>
    Private Sub CreateFilePacket()
        Dim iPacketLen As Integer = mFilePacketMax
        If mFileIndex + iPacketLen > mFileLen Then iPacketLen = mFileLen - mFileIndex
        mFileSendBuf.Clear()
        mFileSendBuf.AddRange(ModTool.Int32ToByte(mFileIndex))
        mFileSendBuf.AddRange(ModTool.Int32ToByte(iPacketLen))
        mFileSendBuf.AddRange(mFileBuf.Copy(mFileIndex, iPacketLen))
        ' The index advances by the full 512 even after a short last chunk. That pushes mFileIndex
        ' to or past the length and moves step 2 on to the CRC packet.
        mFileIndex += mFilePacketMax
        ' Rewrites the active packet in place and re-encodes it with CreatePacket. The active
        ' packet must be an FC8800Packet carrying FC8800PacketData, otherwise the With block
        ' dereferences Nothing.
        With TryCast(mActivityPacket, FC8800Packet)
            With TryCast(.Data, FC8800PacketData)
                .CmdType = 2
                .CmdPar = 0
                .DataLen = mFileSendBuf.Count
                .CmdData = mFileSendBuf.ToArray
            End With
            .CreatePacket()
        End With
    End Sub
    ''' <summary>
    ''' The final packet carries the 2-byte CRC16 of the whole file, computed with CRC16_C.
    ''' </summary>
    Private Sub CreateFileOverPacket()
        With TryCast(mActivityPacket, FC8800Packet)
            With TryCast(.Data, FC8800PacketData)
                .CmdType = 3
                .CmdPar = 0
                .DataLen = 2
                .CmdData = ModTool.Int16ToByte(CRC16_C.CreateCRC16(mFileBuf))
            End With
            .CreatePacket()
        End With
    End Sub
#End Region

#Region "软件升级"
    Public Overloads Function UpdateSoftWare() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdUpdateSoftWare
        ' Starts the upgrade under type 10, index 4.
        CreateFrame(10, 4, 0)
        Return True
    End Function
    Public Overloads Sub UpdateSoftWare_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        ' The reply must be one byte, which is raised as the result.
        oRtn.Over = CheckDataType(oData, 10, 4, 0, 1)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.Item(0))
    End Sub
#End Region

#Region "获取软件通讯文件CRC16"
    Public Overloads Function GetSoftWareFileCRC16() As Boolean
        mCommandCode = ConnectMain.eCommandCode.cmdGetSoftWareFileCRC16
        CreateFrame(10, 5, 0)
        Return True
    End Function
    Public Overloads Sub GetSoftWareFileCRC16_Return(ByVal oEvents As INConnectEvent, ByVal oData As QuabeRix.Packet.IMPacketData, ByVal oRtn As QuabeRix.Command.CommandReturn)
        oRtn.Over = CheckDataType(oData, 10, 5, 0, 2)
        mOver = oRtn.Over
        If oRtn.Over = False Then Exit Sub
        ' The reply's two bytes are decoded with ToInt16 and raised as the device's stored CRC16.
        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData.ToInt16())
    End Sub
#End Region

End Class
End Namespace
#End Region
