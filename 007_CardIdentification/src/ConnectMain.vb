' Acts as the hub between callers and the device channels: callers hand it a ConnectInfo plus a
' command name, and it builds a device-specific command, finds or opens the matching channel, and
' queues the command there. Channels report back through the INConnectEvent methods, which either
' run a per-ConnectInfo delegate on a pool task or append to a shared event queue. A "Raise Event"
' thread drains that queue in order and raises the class events, merging progress and I/O events
' as it goes. A "Check Connect" thread polls every channel and drops dead idle ones. Both threads
' run until Release is called.
Imports CardIdentification.Connect
Imports CardIdentification.Command
Imports CardIdentification.Connect.ConnectInfo


Public Class ConnectMain
    Implements INConnectEvent

    ''' <summary>
    ''' Values run consecutively from 0 to 349 with no gaps, and command codes travel through the
    ''' events below as plain Integers, so inserting a member mid-list would shift the number of
    ''' every later member.
    ''' </summary>
    Public Enum eCommandCode
        cmdWriteSN = 0
        cmdReadSN = 1
        cmdWriteConnPassword = 2
        cmdReadConnPassword = 3
        cmdDeleteConnPassword = 4
        cmdReadEquptDeadline = 5
        cmdWriteEquptDeadline = 6
        cmdReadEquptVer = 7
        cmdGetTCPInfo = 8
        cmdSetTCPInfo = 9
        cmdSetTCPMAC = 10
        cmdSetTCPServer = 11
        cmdSetIC = 12
        cmdGetICPar = 13
        cmdSetCardManagePar = 14
        cmdGetCardManagePar = 15
        cmdWriteRecordMode = 16
        cmdReadRecordMode = 17
        cmdSetPrice = 18
        cmdGetPrice = 19
        cmdBeginWatch = 20
        cmdBeginWatch_Bro = 21
        cmdCloseWatch = 22
        cmdCloseWatch_Bro = 23
        cmdReadWatchState = 24
        cmdIniEqupt = 25
        cmdSearchEquptOnNetNum = 26
        cmdSetEquptNetNum = 27
        cmdWriteMemory = 28
        cmdReadMemory = 29
        cmdReadTime = 30
        cmdWriteTime = 31
        cmdWriteTimeDefine = 32
        cmdReadAutoTimeRepair = 33
        cmdWriteAutoTimeRepair = 34
        cmdClearTimeGroup = 35
        cmdGetTimeGroup = 36
        cmdWriteTimeGroup = 37
        cmdReadCardInfo = 38
        cmdClearCard = 39
        cmdGetCardList = 40
        cmdGetCard = 41
        cmdWriteCardList = 42
        cmdDeleteCardList = 43
        cmdGetRecordInfo = 44
        cmdClearAllRecord = 45
        cmdClearRecordOnly = 46
        cmdUpdateReocrdFlag = 47
        cmdUpdateReocrdEndFlag = 48
        cmdReadRecordOnFlay = 49
        cmdReadRecord = 50
        cmdGetState = 51
        cmdGetLEDInfo = 52
        cmdSetLEDInfo = 53
        cmdSetVoiceInfo = 54
        cmdGetVoiceInfo = 55
        cmdGetBlacklist = 56
        cmdSetBlacklist = 57
        cmdGetOccupyAlarm = 58
        cmdSetOccupyAlarm = 59
        cmdGetExtendRelayInfo = 60
        cmdSetExtendRelayInfo = 61
        cmdCloseAlarm = 62
        cmdGetReaderInfo = 63
        cmdSetReaderInfo = 64
        cmdGetRelayInfo = 65
        cmdSetRelayInfo = 66
        cmdOpenRelay = 67
        cmdCloseRelay = 68
        cmdHoldRelay = 69
        cmdLockRelay = 70
        cmdUnlockRelay = 71
        cmdGetReaderRange = 72
        cmdSetReaderRange = 73
        cmdSetReaderOutput = 74
        cmdGetReaderOutput = 75
        cmdGetReaderInterval = 76
        cmdSetReaderInterval = 77
        cmdGetSendAdjudgeOnly = 78
        cmdSetSendAdjudgeOnly = 79
        cmdGetRelayHoldTime = 80
        cmdSetRelayHoldTime = 81
        cmdGetInvalidCardAlarmOpt = 82
        cmdSetInvalidCardAlarmOpt = 83
        cmdGetBalcklistAlarmOpt = 84
        cmdSetBalcklistAlarmOpt = 85
        cmdGetRegFree = 86
        cmdSetRegFree = 87
        cmdGetCardWorkCycle = 88
        cmdSetCardWorkCycle = 89
        cmdGetReaderWorkType = 90
        cmdSetReaderWorkType = 91
        cmdWriteSortCardList = 92
        cmdClearWorkCounter = 93
        cmdTCPListen = 94
        cmdReadSystemState = 95
        cmdSetReaderStateCheck = 96
        cmdGetReaderStateCheck = 97
        cmdGetReaderInfoAll = 98
        cmdCheckReaderState = 99
        cmdSetCreateTime = 100
        cmdGetCreateTime = 101
        cmdGetCPUCriticalValue = 102
        cmdSetCPUCriticalValue = 103
        cmdGetAirCriticalValue = 104
        cmdSetAirCriticalValue = 105
        cmdGetVoltageCriticalValue = 106
        cmdSetVoltageCriticalValue = 107
        cmdSetWorkType = 108
        cmdSetBusinessType = 109
        cmdSetICPassword = 110
        cmdGetICPassword = 111
        cmdSetICCheckPassword = 112
        cmdGetICCheckPassword = 113
        cmdSetMenuPassword = 114
        cmdGetMenuPassword = 115
        cmdMenuUnlock = 116
        cmdSetAdminPassword = 117
        cmdGetAdminPassword = 118
        cmdSetControllerName = 119
        cmdGetControllerName = 120
        cmdSetDisplayTitle = 121
        cmdGetDisplayTitle = 122
        cmdSetDisplayMessage = 123
        cmdGetDisplayMessage = 124
        cmdSetOEMDetails = 125
        cmdGetOEMDetails = 126
        cmdSetDisplayDetails = 127
        cmdGetDisplayDetails = 128
        cmdSetDisplayType = 129
        cmdGetDisplayType = 130
        cmdSetReportTime = 131
        cmdGetReportTime = 132
        cmdSetUSBDetails = 133
        cmdGetUSBDetails = 134
        cmdSetSalesSlipMode = 135
        cmdGetSalesSlipMode = 136
        cmdSetSalesSlipDefined = 137
        cmdGetSalesSlipDefined = 138
        cmdSetPOSBroadcast = 139
        cmdGetPOSBroadcast = 140
        cmdSetStartupTone = 141
        cmdGetStartupTone = 142
        cmdSetBuzzer = 143
        cmdGetBuzzer = 144
        cmdSetWIFI = 145
        cmdGetWIFI = 146
        cmdGetWIFIStatus = 147
        cmdSetPOSWorkType = 148
        cmdGetPOSWorkType = 149
        cmdSetFixedFeeRule = 150
        cmdGetFixedFeeRule = 151
        cmdSetPayLimit = 152
        cmdGetPayLimit = 153
        cmdSetPayPasswordLimit = 154
        cmdGetPayPasswordLimit = 155
        cmdSetChangeFixedFee = 156
        cmdGetChangeFixedFee = 157
        cmdSetRefund = 158
        cmdGetRefund = 159
        cmdSetWallet = 160
        cmdGetWallet = 161
        cmdSetAutoSubsidy = 162
        cmdGetAutoSubsidy = 163
        cmdSetDiscount = 164
        cmdGetDiscount = 165
        cmdSetIntegral = 166
        cmdGetIntegral = 167
        cmdSetTimesCard = 168
        cmdGetTimesCard = 169
        cmdSetReservation = 170
        cmdGetReservation = 171
        cmdGetLEDText = 172
        cmdSetLEDText = 173
        cmdGetConstantTemperature = 174
        cmdSetConstantTemperature = 175
        cmdReadMenuInfo = 176
        cmdClearMenu = 177
        cmdGetMenuList = 178
        cmdGetMenu = 179
        cmdWriteMenuList = 180
        cmdDeleteMenuList = 181
        cmdReadCardTypeInfo = 182
        cmdClearCardType = 183
        cmdGetCardTypeList = 184
        cmdGetCardType = 185
        cmdWriteCardTypeList = 186
        cmdDeleteCardTypeList = 187
        cmdGetCheckTumble = 188
        cmdSetCheckTumble = 189
        cmdSetTCPServerEx = 190
        cmdGetTCPServerEx = 191
        cmdReadReservationListInfo = 192
        cmdClearReservationList = 193
        cmdGetReservationList = 194
        cmdWriteReservationList = 195
        cmdUploadFile = 196
        cmdSetKeepAliveInterval = 197
        cmdGetKeepAliveInterval = 198
        cmdGetWireless485 = 199
        cmdSetWireless485 = 200
        cmdGetTestButton = 201
        cmdSetTestButton = 202
        cmdGetTransmit = 203
        cmdSetTransmit = 204
        cmdGetReceiveTimeout = 205
        cmdSetReceiveTimeout = 206
        cmdReadSystemPar = 207

        cmdWriteKeyboard = 208
        cmdReadKeyboard = 209
        cmdWriteLockInteraction = 210
        cmdReadLockInteraction = 211
        cmdWriteFireAlarm = 212
        cmdReadFireAlarm = 213
        cmdWriteOpenAlarm = 214
        cmdReadOpenAlarm = 215
        cmdWriteReaderIntervalTime = 216
        cmdReadReaderIntervalTime = 217
        cmdSetBroadcast = 218
        cmdGetBroadcast = 219
        cmdSetReaderCheckMode = 220
        cmdReadReaderCheckMode = 221
        cmdWriteSmogAlarmMode = 222
        cmdReadSmogAlarmMode = 223
        cmdWriteEnterDoorLimit = 224
        cmdReadEnterDoorLimit = 225
        cmdWriteTheftAlarmPar = 226
        cmdReadTheftAlarmPar = 227
        cmdWriteCheckInOutPar = 228
        cmdReadCheckInOutPar = 229
        cmdWriteCardPeriodSpeak = 230
        cmdReadCardPeriodSpeak = 231
        cmdWriteReadCardSpeak = 232
        cmdReadReadCardSpeak = 233
        cmdSendFireAlarm = 234
        cmdCloseFireAlarm = 235
        cmdReadFireAlarmState = 236
        cmdSendSmogAlarm = 237
        cmdCloseSmogAlarm = 238
        cmdReadSmogAlarmState = 239
        cmdGetTheftAlarmState = 240
        cmdSetTheftFortify = 241
        cmdSetTheftDisarming = 242
        cmdSetExploreLockMode = 243
        cmdGetExploreLockMode = 244
        cmdSetCheck485Line = 245
        cmdGetCheck485Line = 246
        cmdSetCardDeadlineTipDay = 247
        cmdGetCardDeadlineTipDay = 248
        cmdGetDoorWorkType = 249
        cmdSetDoorWorkType = 250
        cmdGetAutoLockedPar = 251
        cmdSetAutoLockedPar = 252
        cmdGetAlarmPassword = 253
        cmdSetAlarmPassword = 254
        cmdWriteDoorCheckInOutPar = 255
        cmdReadDoorCheckInOutPar = 256
        cmdGetLongOpenAlarmPar = 257
        cmdSetLongOpenAlarmPar = 258
        cmdGetButtonPar = 259
        cmdSetButtonPar = 260
        cmdGetDoorStateAlarmPar = 261
        cmdSetDoorStateAlarmPar = 262

        cmdGetBothWayCheck = 263
        cmdSetBothWayCheck = 264
        cmdGetKeyboardManage = 265
        cmdSetKeyboardManage = 266
        cmdGetKeyboardManagePassword = 267
        cmdSetKeyboardManagePassword = 268
        cmdGetFirstCheckMode = 269
        cmdSetFirstCheckMode = 270
        cmdGetMuchCardCheckMode = 271
        cmdSetMuchCardCheckMode = 272
        cmdGetMuchCardWorkType = 273
        cmdSetMuchCardWorkType = 274
        cmdGetAreaCheckInOut = 275
        cmdSetAreaCheckInOut = 276
        cmdGetAreaLockInteraction = 277
        cmdSetAreaLockInteraction = 278
        cmdGetMuchCardABGroup = 279
        cmdSetMuchCardABGroup = 280
        cmdGetMuchCardFixedGroup = 281
        cmdSetMuchCardFixedGroup = 282
        cmdReadDoorPasswordInfo = 283
        cmdClearDoorPassword = 284
        cmdGetDoorPasswordList = 285
        cmdWriteDoorPasswordList = 286
        cmdDeleteDoorPasswordList = 287
        cmdReadSubsidyListInfo = 288
        cmdClearSubsidyList = 289
        cmdGetSubsidyList = 290
        cmdWriteSubsidyList = 291
        cmdClearRecordBeginNum = 292
        cmdResetRecordBeginNum = 293
        cmdUpdateReocrdBeginNum = 294

        cmdSetDisabledMifare = 295
        cmdGetDisabledMifare = 296
        cmdGetSDCardState = 297
        cmdFormatSDCard = 298
        cmdGetSDCardSize = 299
        cmdWriteCreateDate = 300
        cmdReadCreateDate = 301

        cmdGetICCardDataRule = 302
        cmdSetICCardDataRule = 303
        cmdSetTTLOutput = 304
        cmdGetTTLOutput = 305
        cmdUpdateReocrdEndNum = 306
        cmdIC_SelectCard = 307
        cmdIC_ReadData = 308
        cmdIC_WriteData = 309
        cmdActiveBuzzer = 310
        cmdActiveLED = 311
        cmdPowerOn = 312
        cmdPowerOff = 313
        cmdLCD_ShowSN = 314
        cmdLCD_SetStatus = 315
        cmdStartTest = 316
        cmdStopTest = 317
        cmdGetVoltage = 318
        cmdGetTemperature = 319
        cmdStartCheck_SystemLED = 320
        cmdGetReaderPowr = 321
        cmdStartCheck_ReaderBeep = 322
        cmdGetRelayStatus = 323
        cmdGetLEDStatus = 324
        cmdStartCheck_SoundStatus = 325

        cmdSendWGData = 326
        cmdOpenRelayExpand = 327
        cmdSendUDPPack = 328
        cmdGetControllerCode = 329
        cmdSetControllerCode = 330

        cmdGetSNTitle = 331
        cmdSetSNTitle = 332
        cmdGetSNSeriesNum = 333
        cmdSetSNSeriesNum = 334
        cmdGetMACSeriesNum = 335
        cmdSetMACSeriesNum = 336

        cmdReadDownloadSoftwareTime = 337
        cmdWriteDownloadSoftwareTime = 338

        cmdSetSubsidyLimit = 339
        cmdGetSubsidyLimit = 340

        cmdConnect = 341

        cmdSetBaudRate = 342

        cmdPrintString = 343

        cmdReadWorkStatus = 344
        cmdWriteWorkStatus = 345

        cmdUpdateSoftWare = 346
        cmdGetSoftWareFileCRC16 = 347

        cmdSetUseRC4 = 348
        cmdGetUseRC4 = 349
    End Enum

#Region " 线程部分成员 "
    ''' <summary>
    ''' Runs CheckConnect. Release joins this thread before it touches the channels.
    ''' </summary>
    Private mCheckConnect As System.Threading.Thread
    ''' <summary>
    ''' Set only by Release. Both worker loops poll it between steps to decide when to leave.
    ''' </summary>
    Private mUnload As Boolean
    ''' <summary>
    ''' Runs RaiseEventEx, the only consumer of mEvents. Release does not join it; it exits by
    ''' itself within one 10 ms sleep after mUnload is set.
    ''' </summary>
    Private mRaiseEventThr As System.Threading.Thread
#End Region
#Region " 连接相关成员 "
    ''' <summary>
    ''' Checked twice: when a send or arrival is reported, to decide whether to queue it, and again
    ''' when it is dispatched, to decide whether to raise or discard it.
    ''' </summary>
    Private mShowIOEvent As Boolean                             '是否显示IO事件
    ''' <summary>
    ''' Guarded by SyncLock on the list itself. The same lock also guards mIsPause, so a pause never
    ''' lands in the middle of a scan.
    ''' </summary>
    Private mConnectList As List(Of INConnect)
#End Region
    ''' <summary>
    ''' FIFO queue shared by every channel thread (producers) and the Raise Event thread (consumer).
    ''' Every add or remove is done under SyncLock on this list.
    ''' </summary>
    Private mEvents As List(Of ConnectEvnet)
#Region " 通信事件定义 "
    ''' <summary>
    ''' All events in this region are raised on the Raise Event thread, never on the caller's
    ''' thread. The three command-outcome events, plus SendProcess, are raised only when the
    ''' ConnectInfo has no delegate of its own for that outcome.
    ''' </summary>
    Public Event DataArrivalEvent(ByVal oInfo As ConnectInfo, ByVal bData() As Byte)
    Public Event SendEvent(ByVal oInfo As ConnectInfo, ByVal bData() As Byte)
    ''' <summary>
    ''' The step value is carried through the queue in the ProcessValue slot and comes back out here
    ''' as iStep.
    ''' </summary>
    Public Event CommandTimeout(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, _
                                ByVal iStep As Integer, ByVal oValue As Object)
    Public Event PasswordError(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object)
    Public Event CommandAchieve(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object)
    ''' <summary>
    ''' iRecordCode is queued in the CommandCode slot and the bytes in ParValue, not EventData, so
    ''' these bytes are never merged the way I/O bytes are.
    ''' </summary>
    Public Event WatchEvent(ByVal oInfo As ConnectInfo, ByVal iRecordCode As Integer, ByVal bData() As Byte)
    Public Event SendProcess(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, _
                             ByVal iProcessValue As Long, ByVal iProcessMax As Long)
    Public Event ConnectError(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object)
    Public Event DecompileText(ByVal sText As String)
#End Region

    Public Property ShowIOEvent() As Boolean
        Get
            Return mShowIOEvent
        End Get
        Set(ByVal value As Boolean)
            mShowIOEvent = value
        End Set
    End Property
    ''' <summary>
    ''' Queues arrivals only while ShowIOEvent is on. Anything arriving while it is off is dropped
    ''' at once.
    ''' </summary>
    Public Sub RaiseDataArrivalEvent(ByVal oInfo As ConnectInfo, ByVal bData() As Byte) Implements INConnectEvent.RaiseDataArrivalEvent
        If mShowIOEvent = True Then
            Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tDataArrival, oInfo, 0, 0, 0, bData, Nothing)
        End If
    End Sub
    Public Sub RaiseSendEvent(ByVal oInfo As ConnectInfo, ByVal bData() As Byte) Implements INConnectEvent.RaiseSendEvent
        If mShowIOEvent = True Then
            Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tSend, oInfo, 0, 0, 0, bData, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' A delegate on the ConnectInfo takes priority. It runs on a pool task, and the class event is
    ''' then skipped entirely, so the outcome is reported only once.
    ''' </summary>
    Public Sub RaiseCommandTimeout(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, _
                                   ByVal iStep As Integer, ByVal oValue As Object) Implements INConnectEvent.RaiseCommandTimeout
        If oInfo.CommandTimeout IsNot Nothing Then
            Call NewTask(Sub() oInfo.CommandTimeout.Invoke(oInfo, iCommandCode, iStep, oValue))
            Exit Sub
        End If
        Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tCommandTimeout, oInfo, iCommandCode, iStep, 0, Nothing, oValue)
    End Sub
    ''' <summary>
    ''' Same routing as RaiseCommandTimeout: the per-connection delegate runs on a task if present,
    ''' otherwise the outcome goes into the shared queue.
    ''' </summary>
    Public Sub RaiseCommandAchieve(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, _
                                   ByVal oValue As Object) Implements INConnectEvent.RaiseCommandAchieve
        If oInfo.CommandAchieve IsNot Nothing Then
            Call NewTask(Sub() oInfo.CommandAchieve.Invoke(oInfo, iCommandCode, oValue))
            Exit Sub
        End If
        Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tCommandAchieve, oInfo, iCommandCode, 0, 0, Nothing, oValue)
    End Sub
    Public Sub RaisePasswordError(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object) Implements INConnectEvent.RaisePasswordError
        If oInfo.PasswordError IsNot Nothing Then
            Call NewTask(Sub() oInfo.PasswordError.Invoke(oInfo, iCommandCode, oValue))
            Exit Sub
        End If
        Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tPasswordError, oInfo, iCommandCode, 0, 0, Nothing, oValue)
    End Sub
    Public Sub RaiseConnectError(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, _
                                 ByVal oValue As Object) Implements INConnectEvent.RaiseConnectError
        If oInfo.ConnectError IsNot Nothing Then
            Call NewTask(Sub() oInfo.ConnectError.Invoke(oInfo, iCommandCode, oValue))
            Exit Sub
        End If
        Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tConnectError, oInfo, iCommandCode, 0, 0, Nothing, oValue)
    End Sub
    ''' <summary>
    ''' When queued rather than delegated, several progress reports for one command are collapsed
    ''' into the newest one by ShowEvents.
    ''' </summary>
    Public Sub RaiseSendProcess(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, _
                                ByVal iProcessValue As Long, ByVal iProcessMax As Long) Implements INConnectEvent.RaiseSendProcess
        If oInfo.SendProcess IsNot Nothing Then
            Call NewTask(Sub() oInfo.SendProcess.Invoke(oInfo, iCommandCode, iProcessValue, iProcessMax))
            Exit Sub
        End If
        Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tSendProcess, oInfo, iCommandCode, iProcessValue, iProcessMax, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Task.Factory.StartNew runs each delegate on the thread pool. Successive callbacks can
    ''' therefore run concurrently and in any order, unlike queued events, which are raised one at a
    ''' time in FIFO order.
    ''' </summary>
    Private Sub NewTask(ByVal act As Action)
        Threading.Tasks.Task.Factory.StartNew(act)
    End Sub
    Public Sub RaiseDecompileText(ByVal sTxt As String) Implements INConnectEvent.RaiseDecompileText
        Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tDecompile, Nothing, 0, 0, 0, Nothing, sTxt)
    End Sub
    ''' <summary>
    ''' Returns String.Empty for every SN; the argument is not consulted.
    ''' </summary>
    Public Function SearchEncryptionPasswrod(SN As String) As String Implements INConnectEvent.SearchEncryptionPasswrod
        Return String.Empty
    End Function
    ''' <summary>
    ''' Watch events always go through the queue; there is no per-connection delegate path for them.
    ''' </summary>
    Public Sub RaiseWatchEvent(ByVal oInfo As ConnectInfo, ByVal iRecordCode As Integer, ByVal bData() As Byte) Implements INConnectEvent.RaiseWatchEvent
        Call AddNewEvent(ConnectEvnet.e_ConnectEventType.tWatchEvent, oInfo, iRecordCode, 0, 0, Nothing, bData)
    End Sub
    ''' <summary>
    ''' iProcessValue is an Integer while callers pass Long progress values, so the value is
    ''' narrowed here on its way into the event record.
    ''' </summary>
    Private Sub AddNewEvent(ByVal iEventType As Integer, ByVal oInfo As ConnectInfo, _
                            ByVal iCommandCode As Integer, ByVal iProcessValue As Integer, ByVal iProcessMax As Long, _
                            ByVal bEventData() As Byte, ByVal ParValue As Object)
        ' Building and adding the record under the lock keeps channel threads from corrupting the
        ' list while the Raise Event thread removes from it.
        SyncLock mEvents
            Dim oEvent As New ConnectEvnet
            oEvent.EventType = iEventType
            oEvent.ConnInfo = oInfo
            oEvent.CommandCode = iCommandCode
            oEvent.ProcessValue = iProcessValue
            oEvent.ProcessMax = iProcessMax
            oEvent.ParValue = ParValue
            oEvent.EventData = bEventData
            mEvents.Add(oEvent)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Polls every 10 ms. Once events exist, it calls ShowEvents back to back without sleeping
    ''' until the queue is empty or unload is requested.
    ''' </summary>
    Private Sub RaiseEventEx()
        Try
            Do While True
                If mUnload Then Exit Sub
                ' Count is read without the lock. This only decides whether to try; ShowEvents
                ' re-checks under the lock before taking anything.
                If mEvents.Count > 0 Then
                    Do While True
                        If mUnload Then Exit Sub
                        If mEvents.Count = 0 Then Exit Do
                        Call ShowEvents()
                    Loop
                End If
                If mUnload Then Exit Sub
                System.Threading.Thread.Sleep(10)
            Loop
        Catch ex As System.Threading.ThreadAbortException
        End Try
    End Sub
    ''' <summary>
    ''' Dispatches one queued event. Simple outcomes are raised directly. SendProcess and I/O events
    ''' instead absorb related events still waiting in the queue before raising, so a burst reaches
    ''' listeners as a single event.
    ''' </summary>
    Private Sub ShowEvents()
        Dim oEvent As ConnectEvnet
        ' Removes the head under the lock but raises the event outside it, so listener code never
        ' blocks the channel threads that are adding events.
        SyncLock mEvents
            If mEvents.Count = 0 Then Exit Sub
            oEvent = mEvents(0)
            mEvents.RemoveAt(0)
        End SyncLock
        With oEvent
            Select Case .EventType
                Case ConnectEvnet.e_ConnectEventType.tCommandAchieve
                    RaiseEvent CommandAchieve(.ConnInfo, .CommandCode, .ParValue)
                Case ConnectEvnet.e_ConnectEventType.tCommandTimeout
                    RaiseEvent CommandTimeout(.ConnInfo, .CommandCode, .ProcessValue, .ParValue)
                Case ConnectEvnet.e_ConnectEventType.tPasswordError
                    RaiseEvent PasswordError(.ConnInfo, .CommandCode, .ParValue)
                Case ConnectEvnet.e_ConnectEventType.tConnectError
                    RaiseEvent ConnectError(.ConnInfo, .CommandCode, .ParValue)
                Case ConnectEvnet.e_ConnectEventType.tDecompile
                    RaiseEvent DecompileText(.ParValue)
                Case ConnectEvnet.e_ConnectEventType.tWatchEvent
                    RaiseEvent WatchEvent(.ConnInfo, .CommandCode, .ParValue)
                ' Send, DataArrival and SendProcess fall through here and are handled by the
                ' merging code below.
                Case Else
            End Select
        End With
        Dim bGetLast As Boolean
        ' Progress coalescing. Example: the head is 10/100 and the queue still holds 20/100 and
        ' 30/100 for the same command and connection. The backward scan meets 30/100 first and
        ' keeps it, removes both 30/100 and 20/100, and raises only 30/100. With no later match,
        ' the dequeued event itself is raised.
        If oEvent.EventType = ConnectEvnet.e_ConnectEventType.tSendProcess Then
            Dim oCurr As ConnectEvnet
            Dim lPos As Integer
            SyncLock mEvents
                For lPos = mEvents.Count - 1 To 0 Step -1
                    oCurr = mEvents(lPos)
                    ' And and AndAlso bind alike and group from the left, so ConnInfo.Equals is only
                    ' reached when type and command code already match. Only progress events get
                    ' that far, and those always carry a ConnInfo.
                    If oCurr.EventType = oEvent.EventType And _
                        oCurr.CommandCode = oEvent.CommandCode AndAlso _
                        oCurr.ConnInfo.Equals(oEvent.ConnInfo) Then
                        ' Scanning runs from the end, so the first match found is the newest. Only
                        ' that one replaces oEvent; older matches are just removed.
                        If bGetLast = False Then
                            oEvent = mEvents(lPos)
                            bGetLast = True
                        End If
                        mEvents.RemoveAt(lPos)
                    End If
                    oCurr = Nothing
                Next
            End SyncLock
            RaiseEvent SendProcess(oEvent.ConnInfo, oEvent.CommandCode, oEvent.ProcessValue, oEvent.ProcessMax)
        End If
        ' Send and DataArrival can only be queued while ShowIOEvent was on, but the flag may have
        ' changed since then, so it is checked again here.
        If oEvent.EventType = ConnectEvnet.e_ConnectEventType.tSend Or oEvent.EventType = ConnectEvnet.e_ConnectEventType.tDataArrival Then
            ' With I/O display now off, this event and every other queued event of the same type
            ' are discarded without being raised.
            If mShowIOEvent = False Then
                SyncLock mEvents
                    Dim lPos As Integer
                    For lPos = mEvents.Count - 1 To 0 Step -1
                        If mEvents(lPos).EventType = oEvent.EventType Then
                            mEvents.RemoveAt(lPos)
                        End If
                    Next
                End SyncLock
            Else
                ' Concatenates the bytes of queued events of the same type and connection that
                ' directly follow at the head. Example: DataArrival A with 3 bytes, then
                ' DataArrival A with 2 bytes, then Send A, gives one DataArrival of 5 bytes; the
                ' Send stays queued.
                Dim mList As New List(Of Byte)
                mList.AddRange(oEvent.EventData)
                SyncLock mEvents
                    Dim lbound, i As Integer
                    Dim oCurr As ConnectEvnet
                    lbound = mEvents.Count - 1
                    i = 0
                    ' The number of passes is fixed by the queue length at entry, and every pass
                    ' looks at the current head. When the head is the same type but another
                    ' connection, nothing is removed and the later passes see that same head.
                    Do While i <= lbound
                        oCurr = mEvents(0)
                        If oCurr.EventType <> oEvent.EventType Then Exit Do
                        If oCurr.ConnInfo.Equals(oEvent.ConnInfo) Then
                            oEvent = mEvents(0)
                            mList.AddRange(oEvent.EventData)
                            mEvents.RemoveAt(0)
                        End If
                        oCurr = Nothing
                        i = i + 1
                    Loop
                End SyncLock
                ' The raised record is the last merged one, with its bytes replaced by the full
                ' concatenation in arrival order.
                oEvent.EventData = mList.ToArray
                With oEvent
                    Select Case .EventType
                        Case ConnectEvnet.e_ConnectEventType.tDataArrival
                            RaiseEvent DataArrivalEvent(.ConnInfo, .EventData)
                        Case ConnectEvnet.e_ConnectEventType.tSend
                            RaiseEvent SendEvent(.ConnInfo, .EventData)
                    End Select
                End With
            End If
        End If
    End Sub
#Region " 构造函数及析构函数 "
    ''' <summary>
    ''' Both worker threads start here, and Thread creates foreground threads by default, so the
    ''' process keeps running until Release sets mUnload.
    ''' </summary>
    Public Sub New()
        mConnectList = New List(Of INConnect)
        mEvents = New List(Of ConnectEvnet)
        mCheckConnect = New System.Threading.Thread(AddressOf CheckConnect)
        mCheckConnect.Name = "Check Connect"
        mCheckConnect.Start()

        mRaiseEventThr = New System.Threading.Thread(AddressOf RaiseEventEx)
        mRaiseEventThr.Name = "Raise Event"
        mRaiseEventThr.Start()
    End Sub
    ''' <summary>
    ''' Order matters: mUnload stops both loops, and the join guarantees CheckConnect is no longer
    ''' scanning or calling CheckState before the channels are released and the list is cleared.
    ''' </summary>
    Public Sub Release()
        mUnload = True
        If mCheckConnect IsNot Nothing Then mCheckConnect.Join()
        ' Iterated without the lock; this relies on the check thread having already ended.
        For Each oItem In mConnectList
            oItem.Release()
        Next
        mConnectList.Clear()
        SyncLock mEvents
            mEvents.Clear()
        End SyncLock
    End Sub
#End Region
    ''' <summary>
    ''' Affects only the channel matching oInfo. With a null oInfo, or no open channel, the call
    ''' does nothing.
    ''' </summary>
    Public Sub StopCommand(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer)
        If oInfo Is Nothing Then Exit Sub
        Dim oConn As INConnect = SearchConnect(oInfo)
        If oConn Is Nothing Then Exit Sub
        Call oConn.StopCommand(Me, oInfo, iCommandCode)
    End Sub
    ''' <summary>
    ''' Passes Nothing and -1 to every channel, asking each to stop all of its commands.
    ''' </summary>
    Public Sub StopCommand()
        SyncLock mConnectList
            For Each oConn In mConnectList
                Call oConn.StopCommand(Me, Nothing, -1)
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Opens a channel even when no command is queued. Channels opened this way are skipped by
    ''' CheckConnect's cleanup.
    ''' </summary>
    Public Sub OpenConnForcibly(ByVal oInfo As ConnectInfo)
        Dim oConnect As INConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then
            SyncLock mConnectList
                ' Only serial channels can be created here. For any other connection type with no
                ' existing channel, the method returns without opening anything.
                Select Case oInfo.ConnType
                    Case ConnectInfo.e_ConnectType.OnComm
                        oConnect = New COM.ConnectSerialPort
                        oConnect.Port = oInfo.CommPort
                        oConnect.BaudRate = oInfo.CommBaudrate
                    Case Else
                        Exit Sub
                End Select
                mConnectList.Add(oConnect)
            End SyncLock
        End If
        ' Runs outside the lock for both existing and newly created channels.
        oConnect.OpenConnForcibly()
    End Sub
    ''' <summary>
    ''' Does nothing when no channel exists yet for oInfo.
    ''' </summary>
    Public Sub ChannelAddWatchPacketType(ByVal oInfo As ConnectInfo, ByVal iEquptType As e_EquptType)
        Dim oConnect As INConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Exit Sub
        oConnect.AddWatchDecompile(iEquptType)
    End Sub
    ''' <summary>
    ''' Returns False when no channel exists; otherwise the channel reports its own watch status.
    ''' </summary>
    Public Function CheckChannelIsWatch(ByVal oInfo As ConnectInfo) As Boolean
        Dim oConnect As INConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return False
        Return oConnect.CheckChannelWatchStatus(oInfo)
    End Function
    Public Sub CloseConnForcibly(ByVal oInfo As ConnectInfo)
        If oInfo Is Nothing Then Exit Sub
        Dim oConn As INConnect = SearchConnect(oInfo)
        If oConn Is Nothing Then Exit Sub
        Call oConn.CloseConnForcibly()
    End Sub
    ''' <summary>
    ''' Calls CloseConnForcibly on every channel. Channels stay in the list, so CheckConnect may
    ''' remove them later once they are invalid and idle.
    ''' </summary>
    Public Sub CloseConnForcibly()
        SyncLock mConnectList
            For Each oItem In mConnectList
                oItem.CloseConnForcibly()
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Sums the queued commands across all channels while holding the list lock, so the total
    ''' covers a consistent set of channels.
    ''' </summary>
    Public Function GetCommandCount() As Long
        GetCommandCount = 0
        SyncLock mConnectList
            For Each oConn As INConnect In mConnectList
                GetCommandCount = GetCommandCount + oConn.GetCommandCount()
            Next
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns 0 both when the channel is idle and when no channel exists for oInfo.
    ''' </summary>
    Public Function GetCommandCount(ByVal oInfo As ConnectInfo) As Long
        Dim oConn As INConnect = SearchConnect(oInfo)
        If oConn Is Nothing Then
            GetCommandCount = 0
            Exit Function
        End If
        GetCommandCount = oConn.GetCommandCount()
        oConn = Nothing
    End Function
    ''' <summary>
    ''' A missing channel is reported as tConnClosed, not as an error.
    ''' </summary>
    Public Function GetConnectChannelState(ByVal oInfo As ConnectInfo) As e_ConnState
        Dim oConn As INConnect = SearchConnect(oInfo)
        If oConn Is Nothing Then
            GetConnectChannelState = e_ConnState.tConnClosed
            Exit Function
        End If
        GetConnectChannelState = oConn.GetState
        oConn = Nothing
    End Function
    ''' <summary>
    ''' Delegates the conversion to ByteToDateTime.
    ''' </summary>
    Public Function BCDToDate(ByVal bData() As Byte) As Date
        Return ByteToDateTime(bData)
    End Function
    Private mIsPause As Boolean = False
    ''' <summary>
    ''' Pauses only the CheckConnect scan; channels keep sending and raising events. Takes the list
    ''' lock so the change lands between scan passes.
    ''' </summary>
    Public Sub SetDrivePause()
        SyncLock mConnectList
            mIsPause = True
        End SyncLock
    End Sub
    Public Sub SetDriveRun()
        SyncLock mConnectList
            mIsPause = False
        End SyncLock
    End Sub
    ''' <summary>
    ''' Every 5 ms, walks the channels from the last index down to 0, so a RemoveAt never shifts
    ''' entries the loop has yet to visit.
    ''' </summary>
    Private Sub CheckConnect()
        Try
            Do While True
                SyncLock mConnectList
                    ' While paused, or while the list is empty, the thread just sleeps.
                    If mConnectList.Count > 0 And mIsPause = False Then
                        Dim lbound As Integer
                        Dim iPos As Integer
                        Dim oConnect As INConnect
                        lbound = mConnectList.Count - 1
                        For iPos = lbound To 0 Step -1
                            oConnect = mConnectList(iPos)
                            ' Server channels are neither checked nor removed by this loop.
                            If oConnect.IsServer = False Then
                                ' A channel is removed only when all three hold: its state is
                                ' invalid, it has no queued commands, and it was not opened
                                ' forcibly. Otherwise CheckState is called and handed this object
                                ' for its callbacks.
                                If oConnect.GetState = e_ConnState.tConnInvalid And _
                                    oConnect.GetCommandCount = 0 And oConnect.IsForciblyConnect = False Then
                                    mConnectList.RemoveAt(iPos)
                                    oConnect.Release()
                                Else
                                    oConnect.CheckState(Me)
                                End If
                            End If
                            oConnect = Nothing
                            ' Exit Sub inside SyncLock still releases the lock, so Release can
                            ' proceed after the join.
                            If mUnload Then Exit Sub
                        Next
                    End If
                End SyncLock
                ' The sleep happens outside the lock, so commands can be queued between passes.
                System.Threading.Thread.Sleep(5)
                If mUnload Then Exit Do
            Loop
        Catch ex As System.Threading.ThreadAbortException

        End Try

    End Sub
    ''' <summary>
    ''' Matches on connection type first, then on address: serial by port, TCP client by IP and
    ''' port, either TCP server type by port. For UDP and file, the first channel of that type
    ''' matches. Returns the first match found, or Nothing.
    ''' </summary>
    Private Function SearchConnect(ByVal oInfo As ConnectInfo) As INConnect
        If oInfo Is Nothing Then Return Nothing
        ' Callers such as AddCommand already hold this lock; SyncLock uses Monitor, which allows
        ' the same thread to enter again.
        SyncLock mConnectList
            For Each oConn As INConnect In mConnectList
                If oInfo.ConnType = oConn.GetConnectType Then
                    Select Case oConn.GetConnectType
                        Case e_ConnectType.OnComm
                            If oConn.Port = oInfo.CommPort Then Return oConn
                        Case e_ConnectType.OnTCPClient
                            If oConn.IP = oInfo.IP And oConn.Port = oInfo.NetPort Then Return oConn
                        Case e_ConnectType.OnTCPServer, e_ConnectType.OnIOCPTCPServer
                            If oConn.Port = oInfo.NetPort Then Return oConn
                        Case e_ConnectType.OnUDP
                            Return oConn
                        Case e_ConnectType.OnFile
                            Return oConn
                    End Select
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
#Region " 添加命令 "
    ''' <summary>
    ''' Returns False when the ConnectInfo is null or its serial number fails the length rule, when
    ''' no command object exists for the device type, when RunCommand fails, or when no channel
    ''' exists and the type is not serial. Otherwise the command is queued on its channel.
    ''' </summary>
    Private Function AddCommand(ByVal oInfo As ConnectInfo, ByVal sFunc As String, _
                                ByVal iEquptTypeList() As Integer, ByVal ParamArray sPar() As Object) As Boolean
        If oInfo Is Nothing Then Exit Function
        ' A hex serial needs a non-empty SNHex and an SN of exactly 32 characters; a plain serial
        ' needs an SN of exactly 16 characters.
        If oInfo.SNIsHex Then
            If String.IsNullOrEmpty(oInfo.SNHex) Then Exit Function
            If oInfo.SN.Length <> 32 Then Exit Function
        Else
            If String.IsNullOrEmpty(oInfo.SN) Then Exit Function
            If oInfo.SN.Length <> 16 Then Exit Function
        End If
        Dim oCommand As INCommand = GetCommand(oInfo, iEquptTypeList)
        If oCommand Is Nothing Then Exit Function
        ' The command is built and checked before any channel lookup, so a rejected command never
        ' creates a channel.
        Dim bRes As Boolean = oCommand.RunCommand(sFunc, sPar)
        If bRes = False Then
            Return bRes
        End If
        Dim oConnect As INConnect
        ' Holding the lock across lookup, creation and AddCommand stops CheckConnect from removing
        ' the channel, or two callers from creating a duplicate, in between.
        SyncLock mConnectList
            oConnect = SearchConnect(oInfo)
            If oConnect Is Nothing Then
                Select Case oInfo.ConnType
                    Case e_ConnectType.OnComm
                        oConnect = New COM.ConnectSerialPort
                        oConnect.Port = oInfo.CommPort
                        oConnect.BaudRate = oInfo.CommBaudrate
                    ' Only serial channels are created on demand; for other types an existing
                    ' channel must already be in the list.
                    Case Else
                        Exit Function
                End Select
                mConnectList.Add(oConnect)
            End If
            oConnect.AddCommand(oCommand)
        End SyncLock
        Return bRes
    End Function
    ''' <summary>
    ''' Allows every device type that GetAllType lists. The Object() array goes into AddCommand's
    ''' ParamArray unchanged.
    ''' </summary>
    Public Function Command(ByVal mInfo As ConnectInfo, ByVal sCommand As String, ByVal ParamArray sPar() As Object) As Boolean
        Return AddCommand(mInfo, sCommand, GetAllType(), sPar)
    End Function
    ''' <summary>
    ''' First checks that the device type is in the allowed list, then picks the command class for
    ''' it. A type that passes the check but has no Case leaves the result Nothing.
    ''' </summary>
    Private Function GetCommand(ByVal mInfo As ConnectInfo, ByVal iEquptTypeList() As Integer) As INCommand
        Dim b As Boolean
        Dim i As Integer
        For i = 0 To iEquptTypeList.Length - 1
            If iEquptTypeList(i) = mInfo.EquptType Then
                b = True
                Exit For
            End If
        Next
        If b = False Then
            GetCommand = Nothing
            Exit Function
        End If
        ' Example: FC2816M is listed in GetAllType and passes the check, but has no Case here, so
        ' GetCommand returns Nothing and AddCommand returns False.
        Select Case mInfo.EquptType
            Case e_EquptType.POS
                GetCommand = New CardIdentification.POS.POSCommand(mInfo)
            Case e_EquptType.Water
                GetCommand = New CardIdentification.Water.WaterCommand(mInfo)
            Case e_EquptType.FC989M
                GetCommand = New CardIdentification.FC989M.FC989MCommand(mInfo)
        End Select
    End Function
    ''' <summary>
    ''' The allowed list for Command; its order does not matter because GetCommand only tests
    ''' membership.
    ''' </summary>
    Private Function GetAllType() As Integer()
        Return New Integer() {e_EquptType.Water, e_EquptType.POS, e_EquptType.FC989M, e_EquptType.FC2816M}
    End Function
#End Region

End Class
