' Builds request frames for an auto-test controller board and parses the board's replies. Nearly
' every command is a pair: a method that sets mCommandCode, queues a frame through the inherited
' CreateFrame, and returns True (False when a check fails), and a matching _Return handler. The
' handler checks the reply packet, copies the result into both oRtn.Over and mOver, and passes a
' parsed value to RaiseCommandAchieve. Record reading runs as a small state machine keyed on
' mReadRecordStep: the record-info query, then chunked reads of up to 500 records into mDatabuf,
' then an upload-address update, and finally GetRecordList turns the buffered packets into sorted
' Record objects.
Imports System.Text
Imports QuabeRix.AutoTestControl
Imports QuabeRix.Connect
Imports QuabeRix.Command
Imports QuabeRix.Packet


Namespace AutoTestControl


    ''' <summary>
    ''' Command set for the test controller, built on ReaderCommand's framing, buffering and
    ''' progress members. Replies to type N are expected back as type N + &amp;H30, so a type-4
    ''' request is answered by type &amp;H34.
    ''' </summary>
    Public Class AutoTestControlCommand
        Inherits ReaderCommand


        ''' <summary>
        ''' Stage of a ReadRecord run. ReadRecord sets it to 1, ReadRecordStep1 to 2, and
        ''' ReadRecordStep3 to 3. ReadRecord_Return ignores any reply while it is still 0.
        ''' </summary>
        Private mReadRecordStep As Integer = 0

        ''' <summary>
        ''' Record count asked for by ReadRecord. ReadRecordStep1 lowers it to the available and
        ''' MaxCount limits, counts it down while queuing chunks, and then restores the limited
        ''' value.
        ''' </summary>
        Private mReadRecordMaxCount As Integer


        Public Sub New(ByVal oInfo As ConnectInfo)
            MyBase.New(oInfo)
        End Sub

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "AutoTestControl"
            End Get
        End Property

        Protected Function CheckDataType(ByVal oData As IMPacketData, ByVal lCmdType As Integer, ByVal lCmdIndex As Integer, ByVal lLen As Integer) As Boolean
            If mOnlyDecompile Then
                If oData.DataLen = lLen Then
                    Return True
                Else
                    Return False
                End If
            Else
                lCmdType += &H30
                If oData.CmdType = lCmdType And _
                    oData.CmdIndex = lCmdIndex And _
                    oData.DataLen = lLen Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function
        Protected Function CheckDataType(ByVal oData As IMPacketData, ByVal lCmdType As Integer, ByVal lCmdIndex As Integer) As Boolean
            lCmdType += &H30
            If oData.CmdType = lCmdType And _
                oData.CmdIndex = lCmdIndex Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Always returns False and leaves oRecord untouched, so this command type produces no
        ''' watch record from raw bytes.
        ''' </summary>
        Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData As Byte(), ByRef oRecord As Record) As Boolean
            Return False
        End Function



        '写地址
        Public Function WriteAddr(ByVal iAddr As Byte) As Boolean
            ' Unlike the other commands, this one uses command code 0 rather than an eCommandCode
            ' member. It also keeps the address in mParValue.
            Me.mCommandCode = 0
            mParValue = iAddr
            Dim bCmdData() As Byte

            ReDim bCmdData(0)
            bCmdData(0) = iAddr
            ' One-byte payload holding the new address, sent as type 1, index &HF1.
            CreateFrame(1, &HF1, 1, bCmdData)

            Return True
        End Function
        Public Sub WriteAddr_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' Write-style replies are judged by the inherited IsOKData. The result is stored in
            ' mOver as well, so the base class and the caller see the same completion flag.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '读地址
        Public Function ReadAddr() As Boolean

            mCommandCode = &H1
            ' Two-argument CreateFrame builds a frame with no payload.
            CreateFrame(&H1, &H1)

            Return True
        End Function
        Public Sub ReadAddr_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' The reply must be type &H31, index 1, with exactly one data byte. Otherwise Over is
            ' False and nothing is raised.
            oRtn.Over = CheckDataType(oData, &H1, &H1, &H1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub


            Dim iValue As Byte
            iValue = oData.CmdData(0)
            ' The command code raised here is 1, as set by ReadAddr.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iValue)

        End Sub

        '读设备版本
        Public Function ReadEquptVer() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
            CreateFrame(&H1, &H3)
            Return True
        End Function
        Public Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' A four-byte reply is required, because the parse below reads two pairs of
            ' characters.
            oRtn.Over = CheckDataType(oData, &H1, &H3, &H4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            Dim sCode As String
            sCode = gASCII.GetString(oData.CmdData)
            Dim dProtVer As Double
            ' The four ASCII characters are split into two pairs and joined with a dot: "0102"
            ' becomes "01.02", which parses as 1.02. InvariantCulture keeps '.' as the decimal
            ' separator under any system locale. Characters that do not form a number make
            ' Double.Parse throw.
            dProtVer = Double.Parse(Mid(sCode, 1, 2) + "." + Mid(sCode, 3 + 0, 2), System.Globalization.CultureInfo.InvariantCulture)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, dProtVer)
        End Sub

        '上电
        Public Function PowerOn() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdPowerOn
            CreateFrame(&H1, &H4)
            Return True
        End Function
        Public Sub PowerOn_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '断电
        Public Function PowerOff() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdPowerOff
            CreateFrame(&H1, &H5)
            Return True
        End Function
        Public Sub PowerOff_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '设置负一屏显示SN
        Public Function LCD_ShowSN(ByVal sSN As String) As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdLCD_ShowSN
            Dim bCmdData() As Byte
            ' A null or empty SN sends the command with no payload. Otherwise the ASCII bytes of
            ' the string are sent with their own length.
            If Not String.IsNullOrEmpty(sSN) Then
                bCmdData = gASCII.GetBytes(sSN)
                CreateFrame(&H1, &H6, bCmdData.Length, bCmdData)
            Else
                CreateFrame(&H1, &H6)
            End If


            Return True
        End Function
        Public Sub LCD_ShowSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '设置负一屏显示状态符号
        Public Function LCD_SetStatus(ByVal iCode As Byte) As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdLCD_SetStatus
            ' The status code is the whole one-byte payload.
            CreateFrame(&H1, &H7, 1, New Byte() {iCode})
            Return True
        End Function
        Public Sub LCD_SetStatus_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '电脑控制开始测试
        Public Function StartTest() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdStartTest
            CreateFrame(&H1, &HB)
            Return True
        End Function
        Public Sub StartTest_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '电脑控制结束测试
        Public Function StopTest() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdStopTest
            CreateFrame(&H1, &HC)
            Return True
        End Function
        Public Sub StopTest_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '获取对下位机的控制码只 允许写一次 掉电不丢失
        Public Function GetControllerCode() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetControllerCode
            CreateFrame(&H1, &HD)
            Return True
        End Function
        Public Sub GetControllerCode_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' One-byte reply. That byte is raised as the value.
            oRtn.Over = CheckDataType(oData, &H1, &HD, &H1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
        End Sub

        '设置对下位机的控制码 
        Public Function SetControllerCode(ByVal iCode As Byte) As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdSetControllerCode
            CreateFrame(&H1, &HE, 1, New Byte() {iCode})
            Return True
        End Function
        Public Sub SetControllerCode_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '获取SN抬头 只允许写一次 掉电不丢失
        Public Function GetSNTitle() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetSNTitle
            CreateFrame(&H1, &HF)
            Return True
        End Function
        Public Sub GetSNTitle_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' The eight-byte reply is raised as the raw byte array, without decoding to a string.
            oRtn.Over = CheckDataType(oData, &H1, &HF, 8)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub

        '设置SN抬头 只允许写一次 掉电不丢失
        Public Function SetSNTitle(ByVal sTitle As String) As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdSetSNTitle
            ' mCommandCode is set before validation. A rejected title therefore changes the code
            ' but queues no frame, and the method returns False.
            If String.IsNullOrEmpty(sTitle) Then Return False
            ' Exactly eight characters are required, matching the fixed eight-byte payload and the
            ' eight-byte reply of GetSNTitle.
            If sTitle.Length <> 8 Then Return False

            Dim bData() As Byte
            ' Encoding.ASCII gives one byte per character and turns any non-ASCII character into
            ' '?', so the byte count stays 8.
            bData = Encoding.ASCII.GetBytes(sTitle)

            CreateFrame(&H1, &H10, 8, bData)

            Return True
        End Function
        Public Sub SetSNTitle_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub


        '获取SN序列号 起始值 结束值  当前值 月份前缀 掉电不丢失
        Public Function GetSNSeriesNum() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetSNSeriesNum
            CreateFrame(&H1, &H11)
            Return True
        End Function
        Public Sub GetSNSeriesNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' A ten-byte reply holds three three-byte values (begin, end, next) at offsets 0, 3
            ' and 6, plus a month byte at offset 9. This is the same layout SetSNSeriesNum sends.
            oRtn.Over = CheckDataType(oData, &H1, &H11, 10)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            Dim bData() As Byte = oData.CmdData
            ' The anonymous object has Begin, End, Next and Month properties, which the event
            ' consumer reads by name.
            Dim oReturn = New With {.Begin = bData.ToInt32(0, 3), .[End] = bData.ToInt32(3, 3), _
                                    .[Next] = bData.ToInt32(6, 3), .Month = bData(9)}
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturn)
        End Sub

        '设置SN序列号 起始值 结束值  当前值 月份前缀 掉电不丢失
        Public Function SetSNSeriesNum(ByVal iBegin As Integer, ByVal iEnd As Integer, _
                                       ByVal iNext As Integer, ByVal iMonth As Byte) As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdSetSNSeriesNum
            ' Each value must fit in three bytes, so 0 to &HFFFFFF (16777215).
            If iBegin < 0 Or iBegin > &HFFFFFF Then Return False
            If iEnd < iBegin Or iEnd > &HFFFFFF Then Return False
            ' Next may equal End + 1, which marks a used-up series. Example: Begin 100, End 199
            ' accepts Next from 100 to 200 and rejects 201.
            If iNext < iBegin Or iNext > iEnd + 1 Then Return False
            ' iMonth is a Byte, so only the upper bound of 12 can reject it. Zero is allowed.
            If iMonth < 0 Or iMonth > 12 Then Return False


            ' Payload is begin, end and next as three bytes each, followed by the month: 3 + 3 + 3
            ' + 1 = 10 bytes.
            Dim oList As New List(Of Byte)(10)
            oList.AddRange(Int32To3Byte(iBegin))
            oList.AddRange(Int32To3Byte(iEnd))
            oList.AddRange(Int32To3Byte(iNext))
            oList.Add(iMonth)

            CreateFrame(&H1, &H12, 10, oList.ToArray)

            Return True
        End Function
        Public Sub SetSNSeriesNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '获取MAC序列号 起始值 结束值  当前值 掉电不丢失
        Public Function GetMACSeriesNum() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetMACSeriesNum
            CreateFrame(&H1, &H13)
            Return True
        End Function
        Public Sub GetMACSeriesNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' Nine-byte reply: begin, end and next at offsets 0, 3 and 6. There is no month byte,
            ' unlike the SN series.
            oRtn.Over = CheckDataType(oData, &H1, &H13, 9)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            Dim bData() As Byte = oData.CmdData
            Dim oReturn = New With {.Begin = bData.ToInt32(0, 3), .[End] = bData.ToInt32(3, 3), _
                                    .[Next] = bData.ToInt32(6, 3)}
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturn)
        End Sub

        '设置MAC序列号 起始值 结束值  当前值 掉电不丢失
        Public Function SetMACSeriesNum(ByVal iBegin As Integer, ByVal iEnd As Integer, _
                                       ByVal iNext As Integer) As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdSetMACSeriesNum
            ' Same range rules as SetSNSeriesNum: three-byte values, Begin <= End, and Begin <=
            ' Next <= End + 1.
            If iBegin < 0 Or iBegin > &HFFFFFF Then Return False
            If iEnd < iBegin Or iEnd > &HFFFFFF Then Return False
            If iNext < iBegin Or iNext > iEnd + 1 Then Return False

            Dim oList As New List(Of Byte)(9)
            oList.AddRange(Int32To3Byte(iBegin))
            oList.AddRange(Int32To3Byte(iEnd))
            oList.AddRange(Int32To3Byte(iNext))

            ' Nine-byte payload of three three-byte values, in the same order the read reply uses.
            CreateFrame(&H1, &H14, 9, oList.ToArray)

            Return True
        End Function
        Public Sub SetMACSeriesNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '查询时间
        Public Function ReadTime() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadTime
            CreateFrame(&H1, &H15)
            Return True
        End Function
        Public Sub ReadTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' The seven-byte time reply is raised as raw bytes, without turning it into a
            ' DateTime.
            oRtn.Over = CheckDataType(oData, &H1, &H15, 7)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub

        '写时间
        Public Function WriteTime() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteTime
            ' The local clock is formatted as the 14-digit string yyyyMMddHHmmss. It is passed
            ' through ModTool.HexToByte and sent as a seven-byte payload.
            CreateFrame(&H1, &H16, 7, ModTool.HexToByte(Now.ToString("yyyyMMddHHmmss")))
            Return True
        End Function
        Protected Overrides Sub UpdateWriteCmdTimeData()
            ' Rewrites the payload of the packet at mActivityPacketIndex with the current clock,
            ' in the same format as WriteTime. The frame then carries the time of this call rather
            ' than the time WriteTime first queued it.
            mPacketDataList(mActivityPacketIndex).CmdData = ModTool.HexToByte(Now.ToString("yyyyMMddHHmmss"))
        End Sub
        Public Sub WriteTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub


        '读取软件最后一次下载时间
        Public Function ReadDownloadSoftwareTime() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadDownloadSoftwareTime
            CreateFrame(&H1, &H17)
            Return True
        End Function
        Public Sub ReadDownloadSoftwareTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = CheckDataType(oData, &H1, &H17, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            ' The two-byte reply is read through the ToInt16 extension into an unsigned 16-bit
            ' value.
            Dim iTime As UInt16 = oData.CmdData.ToInt16
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iTime)

        End Sub

        '写软件最后一次下载时间
        Public Function WriteDownloadSoftwareTime(ByVal iTime As UInt16) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteDownloadSoftwareTime
            ' The value goes out as two bytes through Int16ToByte, the same helper family the
            ' reply is decoded with.
            CreateFrame(&H1, &H18, 2, Int16ToByte(iTime))
            Return True
        End Function
        Public Sub WriteDownloadSoftwareTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '工作状态 掉电保存
        Public Function ReadWorkStatus() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdReadWorkStatus
            CreateFrame(&H1, &H19)
            Return True
        End Function
        Public Sub ReadWorkStatus_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = CheckDataType(oData, &H1, &H19, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
        End Sub

        '工作状态 掉电保存
        Public Function WriteWorkStatus(ByVal iType As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteWorkStatus
            ' Any value other than 1 is sent as 0, so only two states reach the board. Example: 5
            ' is sent as 0.
            If iType <> &H1 Then iType = 0
            CreateFrame(&H1, &H1A, 1, New Byte() {iType})
            Return True
        End Function
        Public Sub WriteWorkStatus_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '获取电压值
        Public Function GetVoltage() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetVoltage
            CreateFrame(&H2, &H1)
            Return True
        End Function
        Public Sub GetVoltage_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' Seven-byte reply. Bytes 0 to 4 are copied out as Voltage, and bytes 5 and 6 are
            ' combined by ByteToInt16 into current. The whole buffer is also passed as Data.
            oRtn.Over = CheckDataType(oData, &H2, &H1, 7)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            Dim bData() As Byte = oData.CmdData
            Dim oReturn = New With {.Data = bData, .Voltage = bData.Copy(0, 5), _
                                    .current = ByteToInt16(bData, 5)}
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturn)
        End Sub

        '获取温度
        Public Function GetTemperature() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetTemperature
            CreateFrame(&H2, &H2)
            Return True
        End Function
        Public Sub GetTemperature_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' Ten-byte reply made of five two-byte readings.
            oRtn.Over = CheckDataType(oData, &H2, &H2, 10)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub


            Dim bData() As Byte = oData.CmdData
            Dim bTempData(0 To 4) As UInt16
            Dim i As Integer = 0
            ' i walks the buffer two bytes at a time, so readings come from offsets 0, 2, 4, 6 and
            ' 8.
            For iAddr As Integer = 0 To 4
                bTempData(iAddr) = ByteToInt16(bData, i)
                i += 2
            Next
            Dim oReturn = New With {.Data = bData, .Temperatures = bTempData}
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturn)
        End Sub

        '测试系统LED指示灯
        Public Function StartCheck_SystemLED() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdStartCheck_SystemLED
            CreateFrame(&H2, &H3)
            Return True
        End Function
        Public Sub StartCheck_SystemLED_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '读卡器电源状态
        Public Function GetReaderPowr() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetReaderPowr
            CreateFrame(&H2, &H4)
            Return True
        End Function
        Public Sub GetReaderPowr_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' The eight-byte power-state reply is passed on raw.
            oRtn.Over = CheckDataType(oData, &H2, &H4, 8)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub


            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub

        '测试读卡器蜂鸣
        Public Function StartCheck_ReaderBeep() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdStartCheck_ReaderBeep
            CreateFrame(&H2, &H5)
            Return True
        End Function
        Public Sub StartCheck_ReaderBeep_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '读继电器状态  范围 0 - 72
        Public Function GetRelayStatus(ByVal iBegin As Byte, ByVal iCount As Byte) As Boolean
            Dim bData(0 To 1) As Byte
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetRelayStatus
            ' mCommandCode is set before these checks, so a rejected range still changes it.
            ' iBegin is a Byte and can never be below 0. Example: begin 70 with count 3 ends at 72
            ' and is accepted, while count 4 ends at 73 and is rejected.
            If iBegin < 0 Or iBegin > 72 Then Return False
            If iBegin + iCount - 1 > 72 Then Return False

            bData(0) = iBegin
            bData(1) = iCount
            ' Two-byte payload: first channel, then channel count.
            CreateFrame(&H2, &H6, 2, bData)

            Return True
        End Function
        Public Sub GetRelayStatus_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' The reply length depends on how many channels were asked for, so only type and index
            ' are checked.
            oRtn.Over = CheckDataType(oData, &H2, &H6)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            Dim bData() As Byte = oData.CmdData
            ' The first reply byte echoes the begin number. Every following byte is one status
            ' entry, copied into StatusList.
            Dim oReturn = New With {.Data = bData, .BeginNum = bData(0), _
                                    .StatusList = bData.Copy(1, bData.Length - 1)}
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturn)
        End Sub

        '读指示灯状态
        Public Function GetLEDStatus(ByVal iBegin As Byte, ByVal iCount As Byte) As Boolean
            Dim bData(0 To 1) As Byte
            Me.mCommandCode = ConnectMain.eCommandCode.cmdGetLEDStatus
            ' Same 0 to 72 range rule as GetRelayStatus, e.g. begin 72 with count 1 is accepted
            ' but count 2 is not.
            If iBegin < 0 Or iBegin > 72 Then Return False
            If iBegin + iCount - 1 > 72 Then Return False

            bData(0) = iBegin
            bData(1) = iCount
            CreateFrame(&H2, &H7, 2, bData)

            Return True
        End Function
        Public Sub GetLEDStatus_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' Variable-length reply, laid out like the relay status reply: begin number, then one
            ' byte per LED.
            oRtn.Over = CheckDataType(oData, &H2, &H7)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            Dim bData() As Byte = oData.CmdData
            Dim oReturn = New With {.Data = bData, .BeginNum = bData(0), _
                                    .StatusList = bData.Copy(1, bData.Length - 1)}
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturn)
        End Sub

        '测试蜂鸣器(警报器)
        Public Function StartCheck_SoundStatus() As Boolean
            Me.mCommandCode = ConnectMain.eCommandCode.cmdStartCheck_SoundStatus
            CreateFrame(&H2, &H8)
            Return True
        End Function
        Public Sub StartCheck_SoundStatus_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '发送韦根数据
        Public Function SendWGData(ByVal iCard As UInt32, ByVal oPorts As BitArray) As Boolean
            '01–清空(同时设置为读卡器开放)
            '02–读卡器A开放
            '03–读卡器B开放
            '04–读卡器C开放
            '08–读卡器D开放
            Dim bPortValue(0 To 1) As Byte
            ' BitArray.CopyTo packs bit k into byte k \ 8, at bit k Mod 8. Example: ports 1 and 3
            ' set gives &H0A in the first byte. A BitArray longer than 16 bits does not fit the
            ' two-byte buffer, and CopyTo throws.
            oPorts.CopyTo(bPortValue, 0)
            ' Only the first eight ports are sent. If none of them is set, the method returns
            ' False before mCommandCode is touched.
            If bPortValue(0) = 0 Then Return False

            Dim oList As New List(Of Byte)(5)
            ' Payload is the card number as four bytes from Int32ToByte, followed by the port
            ' byte: 5 bytes in total.
            oList.AddRange(Int32ToByte(iCard))
            oList.Add(bPortValue(0))
            Me.mCommandCode = ConnectMain.eCommandCode.cmdSendWGData
            CreateFrame(&H3, &H1, 5, oList.ToArray)

            Return True
        End Function
        Public Sub SendWGData_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '开继电器 设置继电器状态
        '起始地址(1BYTE 0—16 ) 个数(1BYTE)  开多少秒(1BYTE)
        Public Function OpenRelay(ByVal iBegin As Byte, ByVal iCount As Byte, ByVal iTime As Byte) As Boolean
            Dim bData(0 To 2) As Byte
            ' Relays are addressed 0 to 16. Example: begin 15 with count 2 ends at 16 and is
            ' accepted, while count 3 ends at 17 and is rejected.
            If iBegin < 0 Or iBegin > 16 Then Return False
            If iBegin + iCount - 1 > 16 Then Return False
            bData(0) = iBegin
            bData(1) = iCount
            bData(2) = iTime
            Me.mCommandCode = ConnectMain.eCommandCode.cmdOpenRelay
            CreateFrame(&H3, &H2, 3, bData)

            Return True
        End Function
        Public Sub OpenRelay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '读卡器控制扩展板
        Public Function OpenRelayExpand(ByVal iNum As Byte, ByVal iTime As UInt16) As Boolean
            Dim bData(0 To 2) As Byte
            ' Only board numbers 0, 1 and 2 pass. The time is split into its two bytes by
            ' Int16ToByte and follows the board number.
            If iNum < 0 Or iNum > 2 Then Return False

            Dim bTemp() As Byte = Int16ToByte(iTime)
            bData(0) = iNum
            bData(1) = bTemp(0)
            bData(2) = bTemp(1)
            Me.mCommandCode = ConnectMain.eCommandCode.cmdOpenRelayExpand
            CreateFrame(&H3, &H3, 3, bData)

            Return True
        End Function
        Public Sub OpenRelayExpand_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub


        '发通讯包
        Public Function SendUDPPack(ByVal iUDPPort As UInt16, ByVal iTimeout As Byte, ByVal bSendData() As Byte) As Boolean

            ' The embedded data may be at most 255 bytes.
            If bSendData.Length > 255 Then Return False

            ' Payload layout: two-byte UDP port, one-byte timeout, two-byte data length, then the
            ' data. Example: 10 data bytes give a 15-byte payload.
            Dim oList As New List(Of Byte)(4 + bSendData.Length)
            oList.AddRange(Int16ToByte(iUDPPort))
            oList.Add(iTimeout)
            oList.AddRange(Int16ToByte(CType(bSendData.Length, UInt16)))
            oList.AddRange(bSendData)

            Me.mCommandCode = ConnectMain.eCommandCode.cmdSendUDPPack
            CreateFrame(&H3, &H4, oList.Count, oList.ToArray)

            Return True
        End Function
        Public Sub SendUDPPack_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' The reply length varies, so only type &H34 and index 4 are checked.
            oRtn.Over = CheckDataType(oData, &H3, &H4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub

            ' A reply shorter than the three-byte header still leaves Over True, but nothing is
            ' raised.
            If oData.DataLen < 3 Then Exit Sub
            Dim bData() As Byte = oData.CmdData
            ' Byte 0 is the status and bytes 1 to 2 are the returned length. ReturnData starts as
            ' the whole reply, so consumers always get something.
            Dim oReturn = New With {.Data = bData, .Status = bData(0), _
                                    .ReturnLen = ByteToInt16(bData, 1), .ReturnData = bData}


            ' ReturnData is narrowed to the bytes after the header only when status is 1, the
            ' length is non-zero, and that length matches the bytes actually left. Example: a
            ' 13-byte reply with length 10 yields bytes 3 to 12. A mismatched length keeps the
            ' whole reply. VB anonymous-type properties without Key are writable, which allows
            ' this assignment.
            If (oReturn.Status = 1) And (oReturn.ReturnLen > 0) Then
                If oReturn.ReturnLen = bData.Length - 3 Then
                    oReturn.ReturnData = bData.Copy(3, oReturn.ReturnLen)
                End If
            End If
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oReturn)

        End Sub

        '查询记录信息
        Public Function GetRecordInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetRecordInfo
            CreateFrame(&H4, &H1)
            Return True
        End Function
        Public Sub GetRecordInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' The 16-byte record-info reply is shared with ReadRecord's first step. Both decode it
            ' through AnalyzeRecordInfo.
            oRtn.Over = CheckDataType(oData, &H4, &H1, 16)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub


            Dim oCollection As Microsoft.VisualBasic.Collection = AnalyzeRecordInfo(oData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCollection)


        End Sub


        ''' <summary>
        ''' Decodes four four-byte values at offsets 0, 4, 8 and 12: MaxCount, BeginAddr, RecordAddr
        ''' and UploadAddr. It stores them in a keyed Collection together with the derived NewRecord
        ''' count.
        ''' </summary>
        Private Function AnalyzeRecordInfo(ByVal oData As IMPacketData) As Microsoft.VisualBasic.Collection
            Dim oCollection As New Microsoft.VisualBasic.Collection
            Dim bData() As Byte = oData.CmdData
            Dim lMaxCount As UInt32, lBeginAddr As UInt32, lUploadAddr As UInt32, lRecordAddr As UInt32
            lMaxCount = ByteToInt32(bData, 0, 4)
            lBeginAddr = ByteToInt32(bData, 4, 4)
            lRecordAddr = ByteToInt32(bData, 8, 4)
            lUploadAddr = ByteToInt32(bData, 12, 4)

            ' An upload address below the start of the record area is raised to BeginAddr, so
            ' records before that area are never counted.
            If lUploadAddr < lBeginAddr Then lUploadAddr = lBeginAddr

            Dim lNewRecord As UInt32
            ' NewRecord is RecordAddr minus UploadAddr, forced to 0 when the upload address is
            ' already past the record address, because UInt32 subtraction cannot go negative.
            ' Example: BeginAddr 100, UploadAddr 50, RecordAddr 130 gives UploadAddr 100 and
            ' NewRecord 30.
            If lUploadAddr > lRecordAddr Then
                lNewRecord = 0
            Else
                lNewRecord = lRecordAddr - lUploadAddr
            End If

            ' Readers such as ReadRecordStep1 fetch these entries by key, so the key strings must
            ' stay as they are.
            oCollection.Add(lMaxCount, "MaxCount")
            oCollection.Add(lRecordAddr, "RecordAddr")
            oCollection.Add(lUploadAddr, "UploadAddr")
            oCollection.Add(lBeginAddr, "BeginAddr")
            oCollection.Add(lNewRecord, "NewRecord")

            Return oCollection
        End Function
        '清除记录
        Public Function ClearAllRecord() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearAllRecord
            CreateFrame(&H4, &H2)
            Return True
        End Function
        Public Sub ClearAllRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        '近期记录起始序号归零 
        Public Function ClearRecordBeginNum() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearRecordBeginNum
            CreateFrame(&H4, &H3)
            Return True
        End Function
        Public Sub ClearRecordBeginNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '近期记录起始地址归零
        Public Function ResetRecordBeginNum() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdResetRecordBeginNum
            CreateFrame(&H4, &H4)
            Return True
        End Function
        Public Sub ResetRecordBeginNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        '更新记录标记
        Public Function UpdateReocrdFlag(ByVal lUpdateAddr As UInt32) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdFlag
            ' The address goes out as a four-byte payload from ModTool.Int32ToByte.
            ' ReadRecordStep3 builds the same type 4, index 5 frame.
            CreateFrame(&H4, &H5, 4, ModTool.Int32ToByte(lUpdateAddr))
            Return True
        End Function
        Public Sub UpdateReocrdFlag_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over

        End Sub

        '更新记录起始序号
        Public Function UpdateReocrdBeginNum(ByVal lBeginNum As UInt32) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdBeginNum
            ' Four-byte sequence number payload, index 6.
            CreateFrame(&H4, &H6, 4, ModTool.Int32ToByte(lBeginNum))
            Return True
        End Function
        Public Sub UpdateReocrdBeginNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over

        End Sub

        '更新记录结尾序号 
        Public Function UpdateReocrdEndNum(ByVal lBeginNum As UInt32) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdEndNum
            ' Despite the parameter name, this value is sent with index 7, the end-number command.
            CreateFrame(&H4, &H7, 4, ModTool.Int32ToByte(lBeginNum))
            Return True
        End Function
        Public Sub UpdateReocrdEndNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over

        End Sub

        '读存在flash中的值
        Public Function ReadRecordOnFlay(ByVal lBeginAddr As UInt32, ByVal lCount As UInt16) As Boolean
            ' Payload: four-byte start address, then two-byte record count.
            Dim bData(0 To 5) As Byte
            Array.Copy(Int32ToByte(lBeginAddr), 0, bData, 0, 4)
            Array.Copy(Int16ToByte(lCount), 0, bData, 4, 2)


            ' Progress is measured in records, because the data handler advances it by each
            ' packet's record count.
            mProgressMaxCount = lCount
            mCommandCode = ConnectMain.eCommandCode.cmdReadRecordOnFlay
            CreateFrame(&H4, &H8, 6, bData)

            Return True
        End Function
        Public Sub ReadRecordOnFlay_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' Data packets (type &H34, index 8) are buffered without setting Over, so more replies
            ' keep coming. Each one refreshes mSendTime and advances progress by its leading
            ' record-count byte. Replies of any other shape are ignored and leave Over unchanged.
            If (oData.CmdType = &H34) And (oData.CmdIndex = &H8) Then
                Dim bDataInfo() As Byte = oData.CmdData
                Dim iCount As UInt32 = bDataInfo(0)
                mSendTime = Now
                mDatabuf.Add(bDataInfo)
                '处理进度
                ProgressAdd(oEvents, CInt(iCount))
            ElseIf (oData.CmdType = &H34) And (oData.CmdIndex = &H88) And (oData.DataLen = 2) Then
                ' A two-byte reply with index &H88 ends the transfer. The buffered packets become
                ' records, and mParValue is reported as RecordType. Unlike ReadRecord step 3, the
                ' list is not sorted here.
                Dim iCount As UInt32 = ByteToInt16(oData.CmdData)
                Dim oCollection As New Microsoft.VisualBasic.Collection

                Dim lstRecords As List(Of Record) = GetRecordList()

                oCollection.Add(Me.mParValue, "RecordType")
                oCollection.Add(lstRecords, "Record")
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCollection)

                oRtn.Over = True
                Me.mOver = True

            End If

        End Sub



        ''' <summary>
        ''' Each buffered packet holds byte 0 as the record count, bytes 1 to 4 as the number of its
        ''' first record, and 16-byte records from offset 5 onward. Records get consecutive EventNum
        ''' values starting at that number. Example: count 3 and start 1000 reads offsets 5, 21 and
        ''' 37 as records 1000 to 1002.
        ''' </summary>
        Private Function GetRecordList() As List(Of Record)
            Dim lstRecord As New List(Of Record)(mDatabuf.Count * 25)
            Dim oSubData() As Byte
            Dim oSubBuff() As Byte
            Dim iCount As Integer = 0
            Dim lBeginAddr As Integer = 0
            Dim iSum As Integer, iIndex As Integer
            Dim oRecord() As Record

            iSum = 16 '单个记录长度
            '遍历所有包
            For iNex As Integer = 0 To mDatabuf.Count - 1
                oSubData = mDatabuf(iNex)
                '包含记录数量
                iCount = oSubData(0)
                lBeginAddr = CInt(ByteToInt32(oSubData, 1, 4))

                '记录开始地址
                iIndex = 5

                oSubBuff = New Byte(0 To iSum - 1) {} '单个记录长度
                ' A packet reporting zero records makes an empty array, and the inner loop does
                ' not run.
                ReDim oRecord(0 To iCount - 1)

                '截取记录内容
                For iMin As Integer = 0 To iCount - 1
                    Array.Copy(oSubData, iIndex, oSubBuff, 0, iSum)
                    oRecord(iMin) = New AutoTestRecord
                    oRecord(iMin).EventNum = CType(lBeginAddr, UInt32)
                    ' Each record is decoded as an AutoTestRecord, with mParValue supplying the
                    ' record type.
                    oRecord(iMin).SetBytes(CType(mParValue, Record.eRecordType), oSubBuff)

                    iIndex += iSum
                    lBeginAddr += 1
                    ' Stops before a copy would run past the packet's end, even if the count byte
                    ' claims more records.
                    If iIndex + iSum > oSubData.Length Then Exit For
                Next
                lstRecord.AddRange(oRecord)
            Next

            ' The buffer is emptied after conversion, so a second call returns an empty list.
            mDatabuf.Clear()
            Return lstRecord
        End Function

        '读内存中的值 
        Public Function ReadRecord(ByVal lCount As Integer) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
            mReadRecordMaxCount = lCount
            mReadRecordStep = 1
            ' Progress starts at one unit for the info reply plus one per requested record.
            ' ReadRecordStep1 resets it once the real count is known.
            mProgressMaxCount = 1 + lCount
            Me.mDatabuf.Clear()
            ' The same frame as GetRecordInfo is sent, and its 16-byte reply is handled by
            ' ReadRecordStep1.
            CreateFrame(&H4, &H1)

            Return True
        End Function
        Public Sub ReadRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            ' Each reply is routed by the current stage. Replies that do not match what that stage
            ' expects are dropped without touching Over.
            Select Case mReadRecordStep
                Case 1
                    If CheckDataType(oData, &H4, &H1, 16) Then ReadRecordStep1(oEvents, oData, oRtn)
                Case 2
                    ' For a data packet, byte 0 is its record count and bytes 1 to 4 are its first
                    ' record number. Only packets that CheckRecordBeginNum accepts are kept and
                    ' counted, but mSendTime is refreshed for every data packet, accepted or not.
                    If (oData.CmdType = &H34) And (oData.CmdIndex = &H8) Then
                        Dim oDataByte As Byte() = oData.CmdData
                        Dim iRecordNum As Int32 = oDataByte(0)
                        Dim lCurrNum As UInt32 = ByteToInt32(oDataByte, 1, 4)

                        Dim bOK As Boolean = CheckRecordBeginNum(lCurrNum)
                        If bOK Then
                            mDatabuf.Add(oData.CmdData)
                            SetRecordNum(lCurrNum, iRecordNum)
                            ProgressAdd(oEvents, iRecordNum)

                        End If

                        mSendTime = Now()
                    ElseIf CheckDataType(oData, &H4, &H88, 2) Then

                        ' On an end packet, the run moves to step 3 only when IsEndPacket is True
                        ' and CheckRecordNum, called with mReadRecordModeByte and the chunk size
                        ' 500, returns False. Otherwise the next queued frame is sent through
                        ' CommandNex.
                        If IsEndPacket() Then
                            If Not CheckRecordNum(mReadRecordModeByte, 500) Then
                                ReadRecordStep3(oRtn)
                                Exit Sub
                            End If
                        End If
                        CommandNex()
                        oRtn.SendNew = True
                    Else
                    End If
                Case 3
                    ' Step 3 waits for a reply of type &H21, index 1, which is not a type-4 reply.
                    Dim bOK As Boolean = (oData.CmdType = &H21) And (oData.CmdIndex = &H1)
                    If bOK Then

                        Dim oCollection As New Microsoft.VisualBasic.Collection
                        Dim lstRecords As List(Of Record) = GetRecordList()

                        ' Packets can be buffered in any order, so the final list is sorted by
                        ' EventNum.
                        lstRecords.Sort(Function(x, y) x.EventNum.CompareTo(y.EventNum))

                        oCollection.Add(lstRecords, "Record")
                        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCollection)

                        oRtn.Over = True
                        Me.mOver = True

                        ' The begin-number tracking built in ReadRecordStep1 is dropped once the
                        ' run completes.
                        mRecordBeginNumList = Nothing
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Turns the record-info reply into read frames. It works out how many records to fetch and
        ''' queues one type 4, index 8 frame per chunk of up to 500 records. It then switches to
        ''' step 2 and sends the first frame.
        ''' </summary>
        Private Sub ReadRecordStep1(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)
            Dim oCollection As Microsoft.VisualBasic.Collection = AnalyzeRecordInfo(oData)
            Dim lReadUploadAddr As UInt32 = oCollection("UploadAddr")
            Dim lReadRecord As UInt32 = CType(oCollection("NewRecord"), UInt32)
            Dim lReadBeginAddr As UInt32 = CType(oCollection("BeginAddr"), UInt32)
            Dim mReoucrdMaxCount As UInt32 = CType(oCollection("MaxCount"), UInt32)

            ' With no new records, the command finishes at once and raises an empty Record list,
            ' so no read frames are built.
            If lReadRecord = 0 Then
                oRtn.Over = True
                Me.mOver = True
                Dim oCollection2 As New Microsoft.VisualBasic.Collection
                Dim lstRecords As List(Of Record) = New List(Of Record)
                oCollection2.Add(lstRecords, "Record")
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCollection2)
                Exit Sub
            End If

            If lReadUploadAddr < lReadBeginAddr Then lReadUploadAddr = lReadBeginAddr

            ' A requested count of 0, or one above the new records, means every new record. The
            ' count is then capped at the board's MaxCount.
            If mReadRecordMaxCount = 0 Or mReadRecordMaxCount > lReadRecord Then mReadRecordMaxCount = CType(lReadRecord, Integer)
            If mReadRecordMaxCount > mReoucrdMaxCount Then mReadRecordMaxCount = CType(mReoucrdMaxCount, Integer)

            Dim oData2() As Byte
            Dim oData4(3) As Byte
            Dim oData2_2(1) As Byte
            Dim iCount As Integer

            Dim iSendCount As Integer = 500
            ' Reading starts at the record after UploadAddr.
            lReadUploadAddr += 1
            Dim iTmpMaxVlaue As Integer = mReadRecordMaxCount
            Dim iReadMaxCount As Integer = mReadRecordMaxCount
            ' Chunk count is the ceiling of count / 500. Example: 1234 records give 2 full chunks
            ' plus a remainder of 234, so 3 chunks of 500, 500 and 234, starting at UploadAddr+1,
            ' +501 and +1001.
            iCount = iReadMaxCount \ iSendCount
            If iReadMaxCount Mod iSendCount > 0 Then iCount += 1

            Dim iBuffCount As Integer = 0
            mRecordBeginNumList = New Dictionary(Of UInt32, Byte)(mReadRecordMaxCount)
            ' The whole range, from its first address and total count, is registered with the
            ' tracking dictionary before any chunk frame is built.
            AddRecordNum(lReadUploadAddr, CType(mReadRecordMaxCount, UInt32))
            For i1 As Integer = 1 To iCount
                iBuffCount = iSendCount
                If iBuffCount > iReadMaxCount Then iBuffCount = iReadMaxCount
                oData2 = New Byte(5) {}

                oData4 = Int32ToByte(lReadUploadAddr)
                Array.Copy(oData4, 0, oData2, 0, 4)
                oData2_2 = Int16ToByte(CType(iBuffCount, UInt16))
                Array.Copy(oData2_2, 0, oData2, 4, 2)


                CreateFrame(4, 8, 6, oData2)
                lReadUploadAddr += iBuffCount
                mReadRecordMaxCount -= iBuffCount
                iReadMaxCount -= iBuffCount
                If mReadRecordMaxCount <= 0 Then Exit For
                If iReadMaxCount <= 0 Then Exit For
            Next
            oData2 = Nothing

            ' This is the last address requested. In the 1234-record example it is UploadAddr +
            ' 1234, and step 3 sends it.
            mRecordEndUploadAddr = lReadUploadAddr - 1

            ' The loop counted mReadRecordMaxCount down to zero, so it is restored before progress
            ' is sized from it.
            mReadRecordMaxCount = iTmpMaxVlaue
            mReadRecordStep = 2
            mProgressMaxCount = 1 + mReadRecordMaxCount
            mProgressValue = 2
            Me.mDatabuf = New List(Of Byte())(mReadRecordMaxCount \ 2)
            ' Step 2 begins by sending the first queued chunk. Later chunks go out through
            ' CommandNex as end packets arrive.
            oRtn.SendNew = True
            CommandNex()

        End Sub


        ''' <summary>
        ''' Rebuilds the same six-byte read frame as ReadRecordStep1: four-byte begin number, then
        ''' two-byte count.
        ''' </summary>
        Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
            Dim bData(5) As Byte
            Dim bTemp() As Byte = Int32ToByte(iBeginNum)
            Array.Copy(bTemp, 0, bData, 0, 4)
            bTemp = Int16ToByte(iReadCount)
            Array.Copy(bTemp, 0, bData, 4, 2)
            CreateFrame(4, 8, 6, bData)
        End Sub
        ''' <summary>
        ''' Queues the same frame UpdateReocrdFlag builds, carrying the last address asked for in
        ''' step 1, and sends it. The stage becomes 3 only after CommandNex returns.
        ''' </summary>
        Private Sub ReadRecordStep3(ByVal oRtn As CommandReturn)
            CreateFrame(4, 5, 4, Int32ToByte(mRecordEndUploadAddr))
            oRtn.SendNew = True
            CommandNex()
            mReadRecordStep = 3
        End Sub
    End Class

End Namespace
