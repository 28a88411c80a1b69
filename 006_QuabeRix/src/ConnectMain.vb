Imports System
Imports System.Threading
Imports System.IO
Imports System.Collections.Generic
Imports System.Net

Imports System.Windows.Forms
Imports System.ServiceModel
Imports System.Security.Cryptography

Imports System.Runtime.InteropServices


'增加多线程 2015-11-12
Imports System.Threading.Tasks


''' <summary>
''' Facade over every device connection. It owns the connection list, the supervisor thread that
''' checks and prunes client connections, and the event queue and thread that raise results to the
''' host.
''' </summary>
Public Class ConnectMain
    Implements INConnectEvent


    ''' <summary>
    ''' Members take implicit values from their position. Inserting or reordering one changes the
    ''' number of every member after it, and with it any code that compares command codes as
    ''' integers.
    ''' </summary>
    Public Enum eCommandCode
        ''' <summary>
        ''' cmdWriteSN is 0 and each later member is one more than the one before it. Blank lines
        ''' and comments between members take no number, so cmdSetOccupyAlarm is 59 and
        ''' cmdGetExtendRelayInfo, after the gap, is 60. The command methods of this class pass
        ''' command names as strings to AddCommand, not members of this enum.
        ''' </summary>
        cmdWriteSN
        cmdReadSN
        cmdWriteConnPassword
        cmdReadConnPassword
        cmdDeleteConnPassword
        cmdReadEquptDeadline
        cmdWriteEquptDeadline
        cmdReadEquptVer
        cmdGetTCPInfo
        cmdSetTCPInfo
        cmdSetTCPMAC
        cmdSetTCPServer
        cmdSetIC
        cmdGetICPar
        cmdSetCardManagePar
        cmdGetCardManagePar
        cmdWriteRecordMode
        cmdReadRecordMode
        cmdSetPrice
        cmdGetPrice
        cmdBeginWatch
        cmdBeginWatch_Bro
        cmdCloseWatch
        cmdCloseWatch_Bro
        cmdReadWatchState
        cmdIniEqupt
        cmdSearchEquptOnNetNum
        cmdSetEquptNetNum
        cmdWriteMemory
        cmdReadMemory
        cmdReadTime
        cmdWriteTime
        cmdWriteTimeDefine
        cmdReadAutoTimeRepair
        cmdWriteAutoTimeRepair
        cmdClearTimeGroup
        cmdGetTimeGroup
        cmdWriteTimeGroup
        cmdReadCardInfo
        cmdClearCard
        cmdGetCardList
        cmdGetCard
        cmdWriteCardList
        cmdDeleteCardList
        cmdGetRecordInfo
        cmdClearAllRecord
        cmdClearRecordOnly
        cmdUpdateReocrdFlag
        cmdUpdateReocrdEndFlag
        cmdReadRecordOnFlay
        cmdReadRecord
        cmdGetState
        cmdGetLEDInfo
        cmdSetLEDInfo
        cmdSetVoiceInfo
        cmdGetVoiceInfo
        cmdGetBlacklist
        cmdSetBlacklist
        cmdGetOccupyAlarm
        cmdSetOccupyAlarm

        cmdGetExtendRelayInfo
        cmdSetExtendRelayInfo
        cmdCloseAlarm
        cmdGetReaderInfo
        cmdSetReaderInfo
        cmdGetRelayInfo
        cmdSetRelayInfo
        cmdOpenRelay
        cmdCloseRelay
        cmdHoldRelay
        cmdLockRelay
        cmdUnlockRelay

        cmdGetReaderRange
        cmdSetReaderRange
        cmdSetReaderOutput
        cmdGetReaderOutput
        cmdGetReaderInterval
        cmdSetReaderInterval
        cmdGetSendAdjudgeOnly
        cmdSetSendAdjudgeOnly

        cmdGetRelayHoldTime
        cmdSetRelayHoldTime
        cmdGetInvalidCardAlarmOpt
        cmdSetInvalidCardAlarmOpt
        cmdGetBalcklistAlarmOpt
        cmdSetBalcklistAlarmOpt
        cmdGetRegFree
        cmdSetRegFree
        cmdGetCardWorkCycle
        cmdSetCardWorkCycle
        cmdGetReaderWorkType
        cmdSetReaderWorkType

        cmdWriteSortCardList
        cmdClearWorkCounter

        cmdTCPListen
        cmdReadSystemState

        cmdSetReaderStateCheck
        cmdGetReaderStateCheck
        cmdGetReaderInfoAll
        cmdCheckReaderState

        cmdSetCreateTime
        cmdGetCreateTime

        cmdGetCPUCriticalValue
        cmdSetCPUCriticalValue
        cmdGetAirCriticalValue
        cmdSetAirCriticalValue
        cmdGetVoltageCriticalValue
        cmdSetVoltageCriticalValue

        cmdSetWorkType
        cmdSetBusinessType

        cmdSetICPassword
        cmdGetICPassword
        cmdSetICCheckPassword
        cmdGetICCheckPassword
        cmdSetMenuPassword
        cmdGetMenuPassword
        cmdMenuUnlock
        cmdSetAdminPassword
        cmdGetAdminPassword
        cmdSetControllerName
        cmdGetControllerName
        cmdSetDisplayTitle
        cmdGetDisplayTitle
        cmdSetDisplayMessage
        cmdGetDisplayMessage
        cmdSetOEMDetails
        cmdGetOEMDetails
        cmdSetDisplayDetails
        cmdGetDisplayDetails
        cmdSetDisplayType
        cmdGetDisplayType
        cmdSetReportTime
        cmdGetReportTime
        cmdSetUSBDetails
        cmdGetUSBDetails
        cmdSetSalesSlipMode
        cmdGetSalesSlipMode
        cmdSetSalesSlipDefined
        cmdGetSalesSlipDefined

        cmdSetPOSBroadcast
        cmdGetPOSBroadcast
        cmdSetStartupTone
        cmdGetStartupTone
        cmdSetBuzzer
        cmdGetBuzzer

        cmdSetWIFI
        cmdGetWIFI
        cmdGetWIFIStatus

        cmdSetPOSWorkType
        cmdGetPOSWorkType
        cmdSetFixedFeeRule
        cmdGetFixedFeeRule
        cmdSetPayLimit
        cmdGetPayLimit
        cmdSetPayPasswordLimit
        cmdGetPayPasswordLimit

        cmdSetChangeFixedFee
        cmdGetChangeFixedFee
        cmdSetRefund
        cmdGetRefund
        cmdSetWallet
        cmdGetWallet
        cmdSetAutoSubsidy
        cmdGetAutoSubsidy
        cmdSetDiscount
        cmdGetDiscount
        cmdSetIntegral
        cmdGetIntegral
        cmdSetTimesCard
        cmdGetTimesCard
        cmdSetReservation
        cmdGetReservation

        cmdGetLEDText
        cmdSetLEDText

        cmdGetConstantTemperature
        cmdSetConstantTemperature

        cmdReadMenuInfo
        cmdClearMenu
        cmdGetMenuList
        cmdGetMenu
        cmdWriteMenuList
        cmdDeleteMenuList

        cmdReadCardTypeInfo
        cmdClearCardType
        cmdGetCardTypeList
        cmdGetCardType
        cmdWriteCardTypeList
        cmdDeleteCardTypeList

        cmdGetCheckTumble
        cmdSetCheckTumble

        cmdSetTCPServerEx
        cmdGetTCPServerEx

        cmdReadReservationListInfo
        cmdClearReservationList
        cmdGetReservationList
        cmdWriteReservationList

        cmdUploadFile '文件上传

        cmdSetKeepAliveInterval
        cmdGetKeepAliveInterval

        cmdGetWireless485
        cmdSetWireless485

        cmdGetTestButton
        cmdSetTestButton

        cmdGetTransmit
        cmdSetTransmit

        cmdGetReceiveTimeout
        cmdSetReceiveTimeout

        cmdReadSystemPar
        cmdWriteKeyboard
        cmdReadKeyboard
        cmdWriteLockInteraction
        cmdReadLockInteraction
        cmdWriteFireAlarm
        cmdReadFireAlarm
        cmdWriteOpenAlarm
        cmdReadOpenAlarm
        cmdWriteReaderIntervalTime
        cmdReadReaderIntervalTime
        cmdSetBroadcast
        cmdGetBroadcast
        cmdSetReaderCheckMode
        cmdReadReaderCheckMode
        cmdWriteSmogAlarmMode
        cmdReadSmogAlarmMode
        cmdWriteEnterDoorLimit
        cmdReadEnterDoorLimit
        cmdWriteTheftAlarmPar
        cmdReadTheftAlarmPar
        cmdWriteCheckInOutPar
        cmdReadCheckInOutPar
        cmdWriteCardPeriodSpeak
        cmdReadCardPeriodSpeak
        cmdWriteReadCardSpeak
        cmdReadReadCardSpeak
        cmdSendFireAlarm
        cmdCloseFireAlarm
        cmdReadFireAlarmState
        cmdSendSmogAlarm
        cmdCloseSmogAlarm
        cmdReadSmogAlarmState
        cmdGetTheftAlarmState
        cmdSetTheftFortify
        cmdSetTheftDisarming
        cmdSetExploreLockMode
        cmdGetExploreLockMode
        cmdSetCheck485Line
        cmdGetCheck485Line
        cmdSetCardDeadlineTipDay
        cmdGetCardDeadlineTipDay
        cmdGetDoorWorkType
        cmdSetDoorWorkType
        cmdGetAutoLockedPar
        cmdSetAutoLockedPar

        cmdGetAlarmPassword
        cmdSetAlarmPassword
        cmdWriteDoorCheckInOutPar
        cmdReadDoorCheckInOutPar
        cmdGetLongOpenAlarmPar
        cmdSetLongOpenAlarmPar
        cmdGetButtonPar
        cmdSetButtonPar
        cmdGetDoorStateAlarmPar
        cmdSetDoorStateAlarmPar
        cmdGetBothWayCheck
        cmdSetBothWayCheck
        cmdGetKeyboardManage
        cmdSetKeyboardManage
        cmdGetKeyboardManagePassword
        cmdSetKeyboardManagePassword
        cmdGetFirstCheckMode
        cmdSetFirstCheckMode
        cmdGetMuchCardCheckMode
        cmdSetMuchCardCheckMode
        cmdGetMuchCardWorkType
        cmdSetMuchCardWorkType
        cmdGetAreaCheckInOut
        cmdSetAreaCheckInOut
        cmdGetAreaLockInteraction
        cmdSetAreaLockInteraction
        cmdGetMuchCardABGroup
        cmdSetMuchCardABGroup
        cmdGetMuchCardFixedGroup
        cmdSetMuchCardFixedGroup

        cmdReadDoorPasswordInfo
        cmdClearDoorPassword
        cmdGetDoorPasswordList
        cmdWriteDoorPasswordList
        cmdDeleteDoorPasswordList

        cmdReadSubsidyListInfo

        cmdClearSubsidyList
        cmdGetSubsidyList
        cmdWriteSubsidyList

        cmdClearRecordBeginNum
        cmdResetRecordBeginNum
        cmdUpdateReocrdBeginNum

        cmdSetDisabledMifare
        cmdGetDisabledMifare

        cmdGetSDCardState
        cmdFormatSDCard
        cmdGetSDCardSize
        cmdWriteCreateDate
        cmdReadCreateDate

        cmdGetICCardDataRule
        cmdSetICCardDataRule

        cmdSetTTLOutput
        cmdGetTTLOutput

        cmdUpdateReocrdEndNum

        cmdIC_SelectCard
        cmdIC_ReadData
        cmdIC_WriteData

        cmdActiveBuzzer
        cmdActiveLED

        cmdPowerOn
        cmdPowerOff

        cmdLCD_ShowSN
        cmdLCD_SetStatus

        cmdStartTest
        cmdStopTest

        cmdGetVoltage
        cmdGetTemperature

        cmdStartCheck_SystemLED
        cmdGetReaderPowr
        cmdStartCheck_ReaderBeep
        cmdGetRelayStatus
        cmdGetLEDStatus
        cmdStartCheck_SoundStatus

        ''云WG添加
        cmdSendWGData
        cmdOpenRelayExpand

        '2015-8-22
        cmdSendUDPPack

        '升级中用到
        cmdGetControllerCode
        cmdSetControllerCode
        cmdGetSNTitle
        cmdSetSNTitle
        cmdGetSNSeriesNum
        cmdSetSNSeriesNum
        cmdGetMACSeriesNum
        cmdSetMACSeriesNum

        cmdReadDownloadSoftwareTime  '获取下载备用程序时间
        cmdWriteDownloadSoftwareTime '设置下载备用程序时间

        cmdSetSubsidyLimit
        cmdGetSubsidyLimit

        cmdConnect

        cmdSetBaudRate
        cmdPrintString

        cmdReadWorkStatus
        cmdWriteWorkStatus

        cmdUpdateSoftWare '设置固件升级文件索引
        cmdGetSoftWareFileCRC16 '验证固件升级CRC16

        cmdSetUseRC4
        cmdGetUseRC4

        cmdWriteHttpLoginPassword
        cmdReadHttpLoginPassword

        cmdGetNETServerType
        cmdSetNETServerType
        cmdGetNETType
        cmdSetNETType

        cmdGetEncryptionPacket
        cmdSetEncryptionPacket

        cmdGetRS485Baudrate
        cmdSetRS485Baudrate

        cmdSetAdditionalCharge
        cmdGetAdditionalCharge
    End Enum

#Region "Event define"
    ''' <summary>
    ''' The byte array a DataArrivalEvent or SendEvent handler receives may be several queued chunks
    ''' joined together, because ShowEvents merges back-to-back entries for one connection before
    ''' raising.
    ''' </summary>
    Public Delegate Sub DataArrivalEventEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal bData() As Byte)
    Public Delegate Sub SendEventEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal bData() As Byte)

    ''' <summary>
    ''' The same argument list is used to call the per-connection handler on ConnectInfo directly.
    ''' The queued path rebuilds it from the event record, so both routes hand the handler the same
    ''' values.
    ''' </summary>
    Public Delegate Sub CommandTimeoutEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32, ByVal iStep As Int32, ByVal oValue As Object)
    ''' <summary>
    ''' oValue is passed through untouched from the connection code to the handler on both routes.
    ''' Its type depends on the command that failed.
    ''' </summary>
    Public Delegate Sub PasswordErrorEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32, ByVal oValue As Object)
    Public Delegate Sub CommandAchieveEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32, ByVal oValue As Object)
    ''' <summary>
    ''' iRecordCode travels through the queue in the CommandCode slot of the event record. The
    ''' record bytes travel in the ParValue slot.
    ''' </summary>
    Public Delegate Sub WatchEventEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal iRecordCode As Int32, ByVal bData() As Byte)
    ''' <summary>
    ''' Progress arguments are 64-bit here and in the per-connection call. On the queued path,
    ''' consecutive reports for one command may be collapsed, so a handler must not expect every
    ''' step.
    ''' </summary>
    Public Delegate Sub SendProcessEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32, ByVal iProcessValue As Int64, ByVal iProcessMax As Int64)
    Public Delegate Sub ConnectErrorEventHandler(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32, ByVal oValue As Object)
    ''' <summary>
    ''' This is the only event raised without a ConnectInfo. The text is carried in ParValue and
    ''' converted back with CStr before raising.
    ''' </summary>
    Public Delegate Sub DecompileTextEventHandler(ByVal sText As String)

    ''' <summary>
    ''' This is the supervisor thread that runs CheckConnect. CheckConnect sets the field to Nothing
    ''' itself when IOCP mode stops it, so Release checks for Nothing before joining.
    ''' </summary>
    Private mCheckConnect As Thread

    ''' <summary>
    ''' Only Release sets this field, and nothing in this class clears it again. Both background
    ''' loops read it without a lock and leave their loops once they see it set.
    ''' </summary>
    Private mUnload As Boolean
    ''' <summary>
    ''' This is the event-dispatch thread. Release does not join it, so it ends on its own the next
    ''' time RaiseEventEx reads mUnload, which may be after Release has returned.
    ''' </summary>
    Private mRaiseEventThr As Thread
    ''' <summary>
    ''' Every class-level event below is raised only from ShowEvents, on the "Raise Event" thread.
    ''' Handlers are never called on the thread that produced the data.
    ''' </summary>
    Public Event DataArrivalEvent As DataArrivalEventEventHandler
    Public Event SendEvent As SendEventEventHandler

    Public Event CommandTimeout As CommandTimeoutEventHandler
    Public Event PasswordError As PasswordErrorEventHandler
    Public Event CommandAchieve As CommandAchieveEventHandler
    Public Event WatchEvent As WatchEventEventHandler
    Public Event SendProcess As SendProcessEventHandler
    Public Event ConnectError As ConnectErrorEventHandler
    Public Event DecompileText As DecompileTextEventHandler

    ''' <summary>
    ''' Hosts use this public field to supply the encryption password for a serial number.
    ''' SearchEncryptionPasswrod reads it on each call, so replacing it takes effect for the next
    ''' lookup.
    ''' </summary>
    Public SearchEncryptionPasswrodCallBlack As Func(Of String, String)

    ''' <summary>
    ''' This is False by default, so send and receive events are neither queued nor raised until the
    ''' host turns ShowIOEvent on.
    ''' </summary>
    Private mShowIOEvent As Boolean
    ''' <summary>
    ''' Turning this off stops new send and receive events at the source, and ShowEvents discards
    ''' the ones already queued.
    ''' </summary>
    Public Property ShowIOEvent() As Boolean
        Get
            Return mShowIOEvent
        End Get
        Set(ByVal value As Boolean)
            mShowIOEvent = value
        End Set
    End Property
    ''' <summary>
    ''' Send and receive bytes are dropped here unless ShowIOEvent is on, so nothing is queued for
    ''' them while it is off.
    ''' </summary>
    Public Sub RaiseDataArrivalEvent(ByVal oInfo As Connect.ConnectInfo, ByVal bData() As Byte) Implements INConnectEvent.RaiseDataArrivalEvent
        If Not mShowIOEvent Then Return
        ' Raw bytes go in the EventData slot with zero codes. ShowEvents depends on this slot when
        ' it joins adjacent entries of the same connection.
        AddNewEvent(ConnectEvnet.eEventType.eDataArrivalEvent, oInfo, 0, 0, 0, bData, Nothing)
    End Sub
    ''' <summary>
    ''' This is gated by the same flag as RaiseDataArrivalEvent, so one switch controls both
    ''' directions of raw IO.
    ''' </summary>
    Public Sub RaiseSendEvent(ByVal oInfo As Connect.ConnectInfo, ByVal bData() As Byte) Implements INConnectEvent.RaiseSendEvent
        If Not mShowIOEvent Then Return
        AddNewEvent(ConnectEvnet.eEventType.eSendEvent, oInfo, 0, 0, 0, bData, Nothing)

    End Sub
    ''' <summary>
    ''' A handler set on the ConnectInfo itself is called on a thread-pool task, so it runs outside
    ''' the shared queue. It is not ordered against other events and may run at the same time as
    ''' them. Without a per-connection handler the event goes through the queue and is raised on the
    ''' "Raise Event" thread in FIFO order.
    ''' </summary>
    Public Sub RaiseCommandTimeout(ByVal oInfo As Connect.ConnectInfo, iCommandCode As Int32, ByVal iStep As Int32, ByVal oValue As Object) Implements INConnectEvent.RaiseCommandTimeout
        If oInfo.CommandTimeout IsNot Nothing Then
            NewTask(Sub()
                        ' The lambda captures the arguments, so the handler sees them even though
                        ' it may run after this method has returned. An exception the handler
                        ' throws stays inside the task, which nothing waits on, and does not reach
                        ' the caller.
                        oInfo.CommandTimeout(oInfo, iCommandCode, iStep, oValue)
                    End Sub)
        Else
            ' The step number is stored in the ProcessValue slot and ProcessMax is left at zero.
            ' ShowEvents reads the step back from ProcessValue when it raises CommandTimeout.
            AddNewEvent(ConnectEvnet.eEventType.eCommandTimeout, oInfo, iCommandCode, iStep, 0, Nothing, oValue)
        End If
    End Sub

    ''' <summary>
    ''' This uses the same two routes as RaiseCommandTimeout. oValue carries the command's result
    ''' object to whichever handler receives it.
    ''' </summary>
    Public Sub RaiseCommandAchieve(oInfo As Connect.ConnectInfo, iCommandCode As Int32, ByVal oValue As Object) Implements INConnectEvent.RaiseCommandAchieve
        If oInfo.CommandAchieve IsNot Nothing Then
            NewTask(Sub()
                        oInfo.CommandAchieve(oInfo, iCommandCode, oValue)
                    End Sub)
        Else
            AddNewEvent(ConnectEvnet.eEventType.eCommandAchieve, oInfo, iCommandCode, 0, 0, Nothing, oValue)
        End If
    End Sub
    ''' <summary>
    ''' A per-connection PasswordError handler takes priority. Otherwise the event is queued with
    ''' the command code and value.
    ''' </summary>
    Public Sub RaisePasswordError(oInfo As Connect.ConnectInfo, iCommandCode As Int32, ByVal oValue As Object) Implements INConnectEvent.RaisePasswordError
        If oInfo.PasswordError IsNot Nothing Then
            NewTask(Sub()
                        oInfo.PasswordError(oInfo, iCommandCode, oValue)
                    End Sub)
        Else
            AddNewEvent(ConnectEvnet.eEventType.ePasswordError, oInfo, iCommandCode, 0, 0, Nothing, oValue)
        End If
    End Sub
    ''' <summary>
    ''' This is routed the same way as the other per-command events. oValue is whatever the
    ''' connection code supplied about the error.
    ''' </summary>
    Public Sub RaiseConnectError(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32, oValue As Object) Implements INConnectEvent.RaiseConnectError
        If oInfo.ConnectError IsNot Nothing Then
            NewTask(Sub()
                        oInfo.ConnectError(oInfo, iCommandCode, oValue)
                    End Sub)
        Else
            AddNewEvent(ConnectEvnet.eEventType.eConnectError, oInfo, iCommandCode, 0, 0, Nothing, oValue)
        End If
    End Sub
    ''' <summary>
    ''' On the per-connection route every report starts its own task, so reports are neither
    ''' collapsed nor guaranteed to arrive in order. Only the queued route merges consecutive
    ''' reports in ShowEvents.
    ''' </summary>
    Public Sub RaiseSendProcess(oInfo As Connect.ConnectInfo, iCommandCode As Int32, ByVal iProcessValue As Int64, iProcessMax As Int64) Implements INConnectEvent.RaiseSendProcess
        If oInfo.SendProcess IsNot Nothing Then
            NewTask(Sub()
                        oInfo.SendProcess(oInfo, iCommandCode, iProcessValue, iProcessMax)
                    End Sub)
        Else
            AddNewEvent(ConnectEvnet.eEventType.eSendProcess, oInfo, iCommandCode, iProcessValue, iProcessMax, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' This is fire-and-forget. The returned Task is discarded, so nothing observes completion or
    ''' failure of the handler it runs.
    ''' </summary>
    Private Sub NewTask(act As Action)
        Task.Factory.StartNew(act)
    End Sub
    Public Sub RaiseDecompileText(sTxt As String) Implements INConnectEvent.RaiseDecompileText
        AddNewEvent(ConnectEvnet.eEventType.eDecompileText, Nothing, 0, 0, 0, Nothing, sTxt)
    End Sub

    ''' <summary>
    ''' Without a registered callback, the empty string is returned for every serial number.
    ''' </summary>
    Public Function SearchEncryptionPasswrod(SN As String) As String Implements INConnectEvent.SearchEncryptionPasswrod
        If SearchEncryptionPasswrodCallBlack Is Nothing Then Return String.Empty
        ' Whatever the callback returns, including Nothing, goes back to the caller unchanged.
        Return SearchEncryptionPasswrodCallBlack(SN)
    End Function
    Public Sub RaiseWatchEvent(oInfo As Connect.ConnectInfo, iRecordCode As Int32, bData() As Byte) Implements INConnectEvent.RaiseWatchEvent
        ' Watch data is always queued; no per-connection handler is checked here. The record code
        ' goes into the CommandCode slot and the bytes into ParValue.
        AddNewEvent(ConnectEvnet.eEventType.eWatchEvent, oInfo, iRecordCode, 0, 0, Nothing, bData)
    End Sub

    ''' <summary>
    ''' This is the FIFO event queue, guarded by locking the list itself. Any thread may append.
    ''' Only the "Raise Event" thread removes entries, apart from Release, which clears it.
    ''' </summary>
    Private mEvents As List(Of ConnectEvnet)
    ''' <summary>
    ''' Every class-level event passes through this list. Code in ShowEvents gives the meaning of
    ''' each EventType number, so both places must change together.
    ''' </summary>
    Private Sub AddNewEvent(ByVal iEventType As Integer, ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32, ByVal iProcessValue As Int32, ByVal iProcessMax As Int64, ByVal bEventData() As Byte, ByVal ParValue As Object)
        ' The record is built and appended in one locked step, so ShowEvents never sees a
        ' half-filled entry and concurrent producers keep their relative order.
        SyncLock mEvents
            Dim oEvent As New ConnectEvnet

            With oEvent
                .EventType = iEventType
                .ConnInfo = oInfo
                .CommandCode = iCommandCode
                .ProcessValue = iProcessValue
                .ProcessMax = iProcessMax
                .ParValue = ParValue
                .EventData = bEventData
            End With

            ' New entries go to the tail and ShowEvents takes from index 0, which is what makes
            ' the queue first-in first-out.
            mEvents.Add(oEvent)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs on the "Raise Event" thread, so every RaiseEvent in ShowEvents fires on this thread.
    ''' Windows Forms handlers must marshal to the UI thread themselves. It drains the queue until
    ''' it is empty and then polls every 10 ms.
    ''' </summary>
    Private Sub RaiseEventEx()

        Try
            While Not mUnload
                '判断队列
                If mEvents.Count > 0 Then
                    While Not mUnload
                        If mEvents.Count = 0 Then Exit While
                        ShowEvents()
                    End While
                End If

                ' The check is repeated after the inner drain loop so that Release does not have
                ' to wait for one more 10 ms sleep.
                If mUnload Then Exit While

                '闲置时降低速度
                Thread.Sleep(10)

            End While
        Catch ex As Threading.ThreadAbortException

        End Try

    End Sub
    ''' <summary>
    ''' Each call removes one entry and raises at most one event for it. For progress and raw IO
    ''' entries, it may also remove and fold in further entries from the queue.
    ''' </summary>
    Private Sub ShowEvents()
        Dim oEvent As ConnectEvnet
        SyncLock mEvents
            ' The count is checked again under the lock because Release may clear the queue
            ' between the caller's unlocked check and this point.
            If mEvents.Count = 0 Then Return
            oEvent = mEvents(0)
            mEvents.RemoveAt(0)
        End SyncLock

        ' Handlers are invoked synchronously on this thread, so a slow handler holds back every
        ' event queued after it.
        With oEvent
            Select Case .EventType
                Case ConnectEvnet.eEventType.eCommandAchieve
                    '执行成功

                    RaiseEvent CommandAchieve(.ConnInfo, .CommandCode, .ParValue)
                ' For timeouts, the step number travels in the ProcessValue field and is handed
                ' back as the iStep argument.
                Case ConnectEvnet.eEventType.eCommandTimeout
                    '等待超时
                    RaiseEvent CommandTimeout(.ConnInfo, .CommandCode, .ProcessValue, .ParValue)

                Case ConnectEvnet.eEventType.ePasswordError
                    RaiseEvent PasswordError(.ConnInfo, .CommandCode, .ParValue)
                Case ConnectEvnet.eEventType.eConnectError
                    '连接错误
                    RaiseEvent ConnectError(.ConnInfo, .CommandCode, .ParValue)


                Case ConnectEvnet.eEventType.eDecompileText
                    '执行编辑
                    RaiseEvent DecompileText(CStr(.ParValue))

                ' Watch records keep their bytes in ParValue, not in EventData, so the merging of
                ' raw IO events below never touches them.
                Case ConnectEvnet.eEventType.eWatchEvent
                    ' The CType cast expects the ParValue slot to hold the Byte() given to
                    ' RaiseWatchEvent.
                    RaiseEvent WatchEvent(.ConnInfo, .CommandCode, CType(.ParValue, Byte()))


            End Select
        End With
        ' Consecutive progress reports for one command on one connection are collapsed, so a slow
        ' consumer sees only the newest value instead of every step. The scan runs from the tail,
        ' so the first match it meets is the most recent report. That report replaces the one just
        ' dequeued, and every matching entry is removed. Example: if the dequeued event is 10 of
        ' 100 and 20, 30 and 40 of 100 are still queued for the same command and connection, one
        ' SendProcess is raised with 40 of 100.
        If oEvent.EventType = ConnectEvnet.eEventType.eSendProcess Then

            '缩减连续的SendProcess
            Dim i, j As Integer
            ' bFirst tracks whether the newest matching report has been found yet. Only that first
            ' hit from the tail replaces oEvent; older matches are simply dropped.
            Dim oNextEvent As ConnectEvnet
            Dim bFirst As Boolean
            SyncLock mEvents
                j = mEvents.Count - 1
                For i = j To 0 Step -1
                    oNextEvent = mEvents(i)
                    ' The type test uses oEvent.EventType, which is always eSendProcess at this
                    ' point, so only progress entries are examined.
                    If (oNextEvent.EventType = oEvent.EventType) And (oNextEvent.CommandCode = oEvent.CommandCode) Then
                        ' Both the event type and the command code must match as well as the
                        ' connection. Progress for another command, or for the same command on
                        ' another connection, stays queued in its own order.
                        If oNextEvent.ConnInfo.Equals(oEvent.ConnInfo) Then
                            If Not bFirst Then
                                oEvent = mEvents(i)
                                bFirst = True
                            End If

                            ' Removing while walking downwards keeps the indices of the entries
                            ' still to be visited valid.
                            mEvents.RemoveAt(i)
                        End If
                    End If
                Next
            End SyncLock

            ' This is raised after the lock is released, so producer threads can keep appending to
            ' the queue while the handler runs.
            RaiseEvent SendProcess(oEvent.ConnInfo, oEvent.CommandCode, oEvent.ProcessValue, oEvent.ProcessMax)

        End If
        '合并Connect或者Read事件
        If (oEvent.EventType = ConnectEvnet.eEventType.eSendEvent) Or (oEvent.EventType = ConnectEvnet.eEventType.eDataArrivalEvent) Then



            ' When ShowIOEvent was switched off after these events were queued, every queued event
            ' of this type is thrown away, including ones for other connections, and nothing is
            ' raised.
            If Not mShowIOEvent Then
                SyncLock mEvents
                    Dim j As Integer = mEvents.Count - 1
                    For iIndex As Integer = j To 0 Step -1
                        If mEvents(iIndex).EventType = oEvent.EventType Then
                            mEvents.RemoveAt(iIndex)
                        End If
                    Next
                End SyncLock
                Return
            End If

            ' The bytes of the entry already dequeued come first, so the merged array keeps the
            ' order in which the chunks were queued.
            Dim bList As New List(Of Byte)


            bList.AddRange(oEvent.EventData)
            Dim i As Integer
            Dim oNextEvent As ConnectEvnet
            SyncLock mEvents
                Dim j As Integer = mEvents.Count - 1
                ' This loop always inspects index 0. Only an entry that matches both type and
                ' connection is removed, so a queued event for another connection ends the merge
                ' in effect. A different event type ends it at once. Example: 4, 6 and 2 received
                ' bytes queued back to back for one connection give a single DataArrivalEvent of
                ' 12 bytes, in arrival order.
                For i = 0 To j
                    oNextEvent = mEvents(0)
                    If oNextEvent.EventType = oEvent.EventType Then
                        If oNextEvent.ConnInfo.Equals(oEvent.ConnInfo) Then
                            ' oEvent is moved to the absorbed entry so the raised event is built
                            ' from the last merged record. Its ConnInfo is equal to the first one,
                            ' because only matching connections are absorbed.
                            oEvent = mEvents(0)
                            bList.AddRange(oEvent.EventData)
                            mEvents.RemoveAt(0)

                        End If
                    Else
                        ' Any other event type at the head stops the merge at once, so raw IO is
                        ' never raised ahead of an event that was queued before it.
                        Exit For
                    End If
                Next
            End SyncLock
            ' The joined bytes replace EventData on the record that is about to be raised.
            oEvent.EventData = bList.ToArray

            With oEvent
                Select Case .EventType
                    Case ConnectEvnet.eEventType.eSendEvent
                        '发送完成
                        RaiseEvent SendEvent(.ConnInfo, .EventData)

                    Case ConnectEvnet.eEventType.eDataArrivalEvent
                        '读取完成
                        RaiseEvent DataArrivalEvent(.ConnInfo, .EventData)


                End Select
            End With


        End If

    End Sub
#End Region
    ''' <summary>
    ''' Both threads are created as foreground threads, so the process cannot exit until Release
    ''' sets mUnload and both loops return.
    ''' </summary>
    Public Sub New()
        ' Both lists are created before either thread starts, because CheckConnect and
        ' RaiseEventEx use them as soon as they run.
        mConnectList = New List(Of Connect.INConnect)
        mEvents = New List(Of ConnectEvnet)

        ' CheckConnect starts scanning immediately. With an empty list, it only sleeps and checks
        ' mUnload.
        mCheckConnect = New Thread(AddressOf CheckConnect)
        mCheckConnect.Name = "Check Connect"
        mCheckConnect.Start()

        '采用另一线程，防止线程阻塞
        mRaiseEventThr = New Thread(AddressOf RaiseEventEx)
        mRaiseEventThr.Name = "Raise Event"
        mRaiseEventThr.Start()

    End Sub
    ''' <summary>
    ''' mUnload is set first so both loops stop. The Join waits for the supervisor loop to leave the
    ''' connection list before the connections are released and the list is cleared. Queued events
    ''' that have not been raised yet are discarded.
    ''' </summary>
    Public Sub Release()
        mUnload = True
        If mCheckConnect IsNot Nothing Then
            ' Join blocks until CheckConnect returns. The loop checks mUnload between entries and
            ' after each sleep, so the wait is at most one entry's work or one sleep.
            mCheckConnect.Join()

        End If
        ' The list is walked without its lock here. At this point the supervisor loop has already
        ' stopped, so it no longer changes the list.
        For Each ofun In mConnectList
            ' Each connection's Release is called once here, servers included, before the list is
            ' emptied.
            ofun.Release()
        Next
        mConnectList.Clear()
        SyncLock mEvents
            ' Events still queued are dropped, so handlers receive nothing further after Release,
            ' apart from one the dispatch thread may already be raising.
            mEvents.Clear()
        End SyncLock
    End Sub
#Region "内部命令"

    ''' <summary>
    ''' Does nothing when no connection matches the ConnectInfo.
    ''' </summary>
    Public Sub StopCommand(ByVal oInfo As Connect.ConnectInfo, ByVal iCommandCode As Int32)
        ' Calls with a Nothing ConnectInfo return quietly; nothing is stopped.
        If oInfo Is Nothing Then Return
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return
        ' Me is passed so the connection can report back through this object's INConnectEvent
        ' methods.
        oConnect.StopCommand(Me, oInfo, iCommandCode)
    End Sub
    ''' <summary>
    ''' Passes Nothing and -1 to every connection in the list.
    ''' </summary>
    Public Sub StopCommand()
        ' The list lock is held while every connection handles StopCommand, so the supervisor scan
        ' and list changes wait until all of them have finished.
        SyncLock mConnectList
            For Each oConnect In mConnectList
                oConnect.StopCommand(Me, Nothing, -1)
            Next
        End SyncLock
    End Sub
#End Region
#Region "其他指令"
    ''' <summary>
    ''' Creates the connection with the same rules as AddCommand when none exists. A forcibly opened
    ''' connection is kept by CheckConnect even when it has no commands and its state is invalid.
    ''' </summary>
    Public Sub OpenConnForcibly(oInfo As Connect.ConnectInfo)
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then
            SyncLock mConnectList
                ' This creation switch mirrors the one in AddCommand. Serial connections take port
                ' and baud rate, and TCP clients take IP and port. UDP and File connections need
                ' no address because SearchConnect matches them by type alone.
                Select Case oInfo.ConnType
                    Case Connect.ConnectInfo.e_ConnectType.OnComm
                        oConnect = New Connect.COM.ConnectSerialPort
                        oConnect.Port = oInfo.CommPort
                        oConnect.BaudRate = oInfo.CommBaudrate
                    Case Connect.ConnectInfo.e_ConnectType.OnTCPClient
                        oConnect = New Connect.TCPClient.ConnectTCPClient
                        oConnect.IP = oInfo.IP
                        oConnect.Port = oInfo.NetPort
                    Case Connect.ConnectInfo.e_ConnectType.OnUDP
                        oConnect = New Connect.UDP.ConnectUDP
                    Case Connect.ConnectInfo.e_ConnectType.OnFile
                        oConnect = New Connect.File.ConnectFile
                    ' Servers and IOCP clients cannot be opened this way. The method returns
                    ' without creating or opening anything.
                    Case Else
                        Return
                End Select
                mConnectList.Add(oConnect)
            End SyncLock

        End If
        ' This runs for a connection that already existed as well as for one just added, and it
        ' runs outside the list lock.
        oConnect.OpenConnForcibly()
    End Sub

    ''' <summary>
    ''' This does nothing when no connection matches. Otherwise the equipment type is handed to the
    ''' connection so it can decode watch packets for that type.
    ''' </summary>
    Public Sub ChannelAddWatchPacketType(oInfo As Connect.ConnectInfo, ByVal iEquptType As Connect.ConnectInfo.e_EquptType)
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return

        ' This uses the connection found by SearchConnect. For UDP and File that is the first
        ' entry of the type, whatever its port.
        oConnect.AddWatchDecompile(iEquptType)
    End Sub
    ''' <summary>
    ''' This returns False when no connection matches. Otherwise the connection reports the watch
    ''' state for this ConnectInfo.
    ''' </summary>
    Public Function CheckChannelIsWatch(oInfo As Connect.ConnectInfo) As Boolean
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return False
        Return oConnect.CheckChannelWatchStatus(oInfo)
    End Function
    ''' <summary>
    ''' A Nothing ConnectInfo or a missing connection is ignored. The connection object stays in the
    ''' list after it is closed.
    ''' </summary>
    Public Sub CloseConnForcibly(oInfo As Connect.ConnectInfo)
        If oInfo Is Nothing Then Return
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return
        oConnect.CloseConnForcibly()
    End Sub
    ''' <summary>
    ''' Closes every entry, servers included.
    ''' </summary>
    Public Sub CloseConnForcibly()
        ' The lock is held across every close, so no connection is added or pruned while they run.
        SyncLock mConnectList
            For Each oFun In mConnectList
                oFun.CloseConnForcibly()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sum of the queued commands over all connections.
    ''' </summary>
    Public Function GetCommandCount() As Int64
        ' Each connection's count is added under the list lock, so the total is taken over one
        ' consistent list. Commands may still be added to a connection while it is being counted.
        Dim iCount As Int64
        SyncLock mConnectList
            For Each oFun In mConnectList
                iCount += oFun.GetCommandCount
            Next
        End SyncLock
        Return iCount
    End Function
    ''' <summary>
    ''' This returns 0 both when the connection has no commands and when no connection matches the
    ''' ConnectInfo.
    ''' </summary>
    Public Function GetCommandCount(ByVal oInfo As Connect.ConnectInfo) As Int64
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return 0
        Dim iValue As Int64 = oConnect.GetCommandCount
        oConnect = Nothing
        Return iValue
    End Function
    ''' <summary>
    ''' A connection that is not in the list is reported as closed.
    ''' </summary>
    Public Function GetConnectChannelState(ByVal oInfo As Connect.ConnectInfo) As Connect.e_ConnState
        ' Only the state of the matched connection is read; nothing is opened or checked.
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return Connect.e_ConnState.tConnClosed
        Dim iValue As Connect.e_ConnState = oConnect.GetState()
        oConnect = Nothing
        Return iValue
    End Function
    ''' <summary>
    ''' This forwards the bytes to ByteToDateTime and returns its result unchanged.
    ''' </summary>
    Public Function BCDToDate(ByVal bData() As Byte) As DateTime
        Return ByteToDateTime(bData)

    End Function
#End Region


#Region "IOCP TCP Server"

    ''' <summary>
    ''' When True, CheckConnect ends its thread at the first scan of a non-empty, unpaused list.
    ''' Nothing in this class sets it back to False.
    ''' </summary>
    Private mIsIOCPServer As Boolean

    '设置为IOCP方式
    Public Sub SetIOCPServer()
        ' This takes effect at the next scan that would run. If connections are already being
        ' supervised, that scan ends the thread instead of checking them.
        mIsIOCPServer = True
    End Sub
    '获取服务连接信息
    Public Function GetServerConninfo_IOCP(ByVal lPort As UInt16) As Connect.ConnectInfo
        ' This is a lookup key holding only a type and a port. SearchConnect matches server
        ' entries on exactly those two fields.
        Dim oInfo As New Connect.ConnectInfo
        oInfo.ConnType = Connect.ConnectInfo.e_ConnectType.OnIOCPTCPServer
        oInfo.NetPort = lPort
        Return oInfo
    End Function
    Public Function BeginListen_IOCP(ByVal oPort As System.Net.IPEndPoint) As Boolean
        ' Default of 1000 connections with a 1024-byte buffer per client.
        Return BeginListen_IOCP(oPort, 1000, 1024)
    End Function
    ''' <summary>
    ''' A new server is added to the list only if Start succeeds; a failed one is released at once.
    ''' If a server already exists on the port, its listening state is returned, and the new size
    ''' arguments are ignored.
    ''' </summary>
    Public Function BeginListen_IOCP(ByVal oPort As System.Net.IPEndPoint, iMaxConnect As Integer, iClienBufSize As Integer) As Boolean
        Dim oTCPServer As Connect.TCPServer.IOCPTCPServer
        Dim bResult As Boolean = False
        Dim oInfo As Connect.ConnectInfo
        Dim oConnect As Connect.INConnect
        ' The endpoint's port, which is at most 65535, is narrowed to the UInt16 used by the key.
        oInfo = GetServerConninfo_IOCP(CType(oPort.Port, UInt16))
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then
            oTCPServer = New Connect.TCPServer.IOCPTCPServer(iMaxConnect, iClienBufSize)
            ' Me is passed as the event sink, so the server's clients report through this class's
            ' INConnectEvent methods.
            bResult = oTCPServer.Start(Me, oPort, 50)
            If bResult Then
                SyncLock mConnectList
                    mConnectList.Add(oTCPServer)
                End SyncLock
            Else
                oTCPServer.Release()
            End If
        Else
            ' An entry found under the IOCP server type is cast directly to the IOCP server class.
            oTCPServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
            bResult = oTCPServer.IsListen()
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' This does nothing unless BeginListen_IOCP has already put a server on this port. Both
    ''' settings are replaced on each call.
    ''' </summary>
    Public Sub SetOpenWebSocketServer(ByVal lPort As UInt16, bValue As Boolean, oClientLogCallBlack As Action(Of WebSocket.WebSocketDetils))
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(lPort)
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return
        Dim oServer As Connect.TCPServer.IOCPTCPServer
        oServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
        oServer.IsWebSocket = bValue
        oServer.ClientLogin = oClientLogCallBlack
    End Sub
    ''' <summary>
    ''' 获取服务状态信息
    ''' </summary>
    ''' <returns>服务状态信息</returns>
    ''' <remarks></remarks>
    Public Function GetServerStatus(ByVal lPort As UInt16) As String
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(lPort)
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return False

        Dim oServer As Connect.TCPServer.IOCPTCPServer
        oServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
        ' This returns the status text produced by the server on this port.
        Return oServer.GetServerStatus()
    End Function

    ''' <summary>
    ''' When no IOCP server exists on the port, a boxed False is returned instead of a status
    ''' object.
    ''' </summary>
    Public Function GetServerStatusByObj(ByVal lPort As UInt16) As Object
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(lPort)
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return False

        Dim oServer As Connect.TCPServer.IOCPTCPServer
        oServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
        ' On success, the status object produced by the server is returned as it stands.
        Return oServer.GetServerStatusByObj()
    End Function
    '机具验证回调函数
    Public Sub RegClientVerificationCallBlack(ByVal lPort As UInt16, oCallBlack As Func(Of Connect.TCPServer.IOCPTCPServer.IOCPClientDetils, Byte(), Int32, Boolean))
        ' This must follow BeginListen_IOCP on the same port; otherwise it returns without
        ' registering anything. A later call replaces the earlier callback.
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(lPort)
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return

        Dim oServer As Connect.TCPServer.IOCPTCPServer
        oServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
        oServer.ClientVerificationCallBlack = oCallBlack

    End Sub
    ''' <summary>
    ''' The server is released and removed under the list lock, so the supervisor loop cannot be
    ''' walking the list at the same moment.
    ''' </summary>
    Public Sub StopListen_IOCP(ByVal lPort As Long)
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(CType(lPort, UInt16))
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return
        SyncLock mConnectList
            ' Release runs before Remove, both under the lock, so no scan or lookup sees a
            ' released server still in the list.
            oConnect.Release()
            mConnectList.Remove(oConnect)
            oConnect = Nothing
        End SyncLock
    End Sub
    ''' <summary>
    ''' This returns Nothing, not an empty list, when no IOCP server listens on the port.
    ''' </summary>
    Public Function GetClientList_IOCP(ByVal lPort As Long) As List(Of Connect.TCPServer.IOCPClient)
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(CType(lPort, UInt16))
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return Nothing

        Dim oServer As Connect.TCPServer.IOCPTCPServer
        oServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
        Return oServer.GetClientList
    End Function
    ''' <summary>
    ''' This returns 0 when no IOCP server listens on the port.
    ''' </summary>
    Public Function GetClientCount_IOCP(ByVal lPort As Long) As Int32
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(CType(lPort, UInt16))
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return 0

        Dim oServer As Connect.TCPServer.IOCPTCPServer
        oServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
        Return oServer.GetClientCount
    End Function
    ''' <summary>
    ''' The client is found through the IOCP servers by its client handle alone.
    ''' </summary>
    Public Sub StopClient_IOCP(ByVal oClient As Connect.TCPServer.IOCPTCPServer.IOCPClientDetils)
        ' Only the type and client handle are set in the key. SearchConnect sends OnIOCPClient
        ' keys to each IOCP server's SearchClient instead of comparing ports.
        Dim uInfo As Connect.ConnectInfo
        uInfo = New Connect.ConnectInfo
        uInfo.ConnType = Connect.ConnectInfo.e_ConnectType.OnIOCPClient
        uInfo.ClientHandle = oClient.ClientHandle
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return

        Dim oClientFun As Connect.TCPServer.IOCPClient
        oClientFun = TryCast(oConnect, Connect.TCPServer.IOCPClient)
        ' This disconnects the single client found. Other clients and the server itself are
        ' unaffected.
        oClientFun.ClientDisconnect()


    End Sub
    ''' <summary>
    ''' Disconnects every client of the server on this port. The server keeps listening.
    ''' </summary>
    Public Sub StopClient_IOCP(ByVal lPort As Long)
        Dim uInfo As Connect.ConnectInfo
        uInfo = GetServerConninfo_IOCP(CType(lPort, UInt16))
        Dim oConnect As Connect.INConnect
        oConnect = SearchConnect(uInfo)
        If oConnect Is Nothing Then Return

        Dim oServer As Connect.TCPServer.IOCPTCPServer
        oServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
        ' CloseAllClient is applied to the server found by port.
        oServer.CloseAllClient()

    End Sub



#End Region
#Region "TCPServer"

    ''' <summary>
    ''' This is the lookup key for plain TCP servers. It has the same fields as the IOCP key but a
    ''' different type, so the two kinds are told apart.
    ''' </summary>
    Public Function GetServerConninfo(ByVal lPort As Long) As Connect.ConnectInfo
        Dim oInfo As New Connect.ConnectInfo
        oInfo.ConnType = Connect.ConnectInfo.e_ConnectType.OnTCPServer
        oInfo.NetPort = CType(lPort, System.UInt16)
        Return oInfo
    End Function
    ''' <summary>
    ''' The server object is added to the list whether or not listening started. A later call finds
    ''' it and returns its IsListen result instead of trying again. StopListen removes it.
    ''' </summary>
    Public Function BeginListen(ByVal lPort As Long) As Boolean
        Dim oTCPServer As Connect.TCPServer.ConnectTCPServer
        Dim bResult As Boolean = False
        Dim oInfo As Connect.ConnectInfo
        Dim oConnect As Connect.INConnect
        oInfo = GetServerConninfo(lPort)
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then
            oTCPServer = New Connect.TCPServer.ConnectTCPServer
            ' Me is passed as the event sink for the server's clients. The port is handed over as
            ' the Long given by the caller.
            bResult = oTCPServer.TCPServerListen(Me, lPort)

            SyncLock mConnectList
                mConnectList.Add(oTCPServer)
            End SyncLock

        Else
            oTCPServer = CType(oConnect, Connect.TCPServer.ConnectTCPServer)
            bResult = oTCPServer.IsListen
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' This never starts a server. It returns False when none exists on the port, and otherwise the
    ''' server's current IsListen value.
    ''' </summary>
    Public Function TCPServerListen(lPort As Long) As Boolean
        Dim oInfo As Connect.ConnectInfo
        Dim oConnect As Connect.INConnect
        oInfo = GetServerConninfo(lPort)
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return False
        Dim oTCPServer As Connect.TCPServer.ConnectTCPServer

        oTCPServer = CType(oConnect, Connect.TCPServer.ConnectTCPServer)
        Return oTCPServer.IsListen
    End Function
    ''' <summary>
    ''' This does nothing when no plain TCP server exists on the port.
    ''' </summary>
    Public Sub StopListen(lPort As Long)
        Dim oInfo As Connect.ConnectInfo
        Dim oConnect As Connect.INConnect
        oInfo = GetServerConninfo(lPort)
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return
        Dim oTCPServer As Connect.TCPServer.ConnectTCPServer

        oTCPServer = CType(oConnect, Connect.TCPServer.ConnectTCPServer)
        ' Listening is stopped before the entry leaves the list. The stop runs outside the list
        ' lock.
        oTCPServer.StopLiten()
        oTCPServer = Nothing
        SyncLock mConnectList
            ' After removal, the next BeginListen on this port creates a new server object.
            mConnectList.Remove(oConnect)
            oConnect = Nothing
        End SyncLock

    End Sub
    ''' <summary>
    ''' This returns Nothing when no plain TCP server exists on the port. Otherwise it returns the
    ''' endpoints reported by the server.
    ''' </summary>
    Public Function GetClientList(ByVal lPort As Long) As List(Of System.Net.IPEndPoint)
        Dim oInfo As Connect.ConnectInfo
        Dim oConnect As Connect.INConnect
        oInfo = GetServerConninfo(lPort)
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return Nothing
        Dim oTCPServer As Connect.TCPServer.ConnectTCPServer
        oTCPServer = CType(oConnect, Connect.TCPServer.ConnectTCPServer)
        Return oTCPServer.GetClientList
    End Function
    ''' <summary>
    ''' This returns 0 when no plain TCP server exists on the port.
    ''' </summary>
    Public Function GetClientCount(ByVal lPort As Long) As Int32
        Dim oInfo As Connect.ConnectInfo
        Dim oConnect As Connect.INConnect
        oInfo = GetServerConninfo(lPort)
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return 0
        Dim oTCPServer As Connect.TCPServer.ConnectTCPServer
        oTCPServer = CType(oConnect, Connect.TCPServer.ConnectTCPServer)
        Return oTCPServer.GetClientCount
    End Function
    ''' <summary>
    ''' StopClient is applied to the server found by port.
    ''' </summary>
    Public Sub StopClient(ByVal lPort As Long)
        Dim oInfo As Connect.ConnectInfo
        Dim oConnect As Connect.INConnect
        oInfo = GetServerConninfo(lPort)
        oConnect = SearchConnect(oInfo)
        If oConnect Is Nothing Then Return
        Dim oTCPServer As Connect.TCPServer.ConnectTCPServer
        oTCPServer = CType(oConnect, Connect.TCPServer.ConnectTCPServer)
        oTCPServer.StopClient()

    End Sub
#End Region
#Region "UDP"
    ''' <summary>
    ''' Unlike SearchConnect, this matches UDP entries by port, so several UDP listeners can be told
    ''' apart.
    ''' </summary>
    Private Function SearchUDPConnect(iPort As Int64) As Connect.UDP.ConnectUDP
        Dim oConnect As Connect.INConnect
        SyncLock mConnectList
            For Each oConnect In mConnectList
                If Connect.ConnectInfo.e_ConnectType.OnUDP = oConnect.GetConnectType Then
                    ' The first UDP entry with this port is returned. A second entry on the same
                    ' port would never be found here.
                    If oConnect.Port = iPort Then
                        Dim oUDP As Connect.UDP.ConnectUDP
                        oUDP = CType(oConnect, Connect.UDP.ConnectUDP)
                        Return oUDP
                    End If
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' Reports the forcibly-opened flag, not the live socket state.
    ''' </summary>
    Public Function CheckListen_UDP(iPort As Int64) As Boolean
        ' This returns False when no UDP entry exists on the port.
        Dim oUDP As Connect.UDP.ConnectUDP
        oUDP = SearchUDPConnect(iPort)
        If Not oUDP Is Nothing Then Return oUDP.IsForciblyConnect
        Return False
    End Function
    ''' <summary>
    ''' Checks the state synchronously on the calling thread. An existing closed UDP connection is
    ''' reopened; if it still cannot connect, it is closed and taken out of the list. A new
    ''' connection is added only if it reaches the connected state. An existing connection in any
    ''' other state is reported as True.
    ''' </summary>
    Public Function BeginListen_UDP(ByVal iPort As Int64) As Boolean
        Dim oConnect As Connect.INConnect
        oConnect = SearchUDPConnect(iPort)

        If oConnect IsNot Nothing Then
            SyncLock mConnectList
                ' The state checks, the reopen and the removal all run under the list lock, so the
                ' supervisor scan cannot check this connection at the same moment.
                If oConnect.GetState = Connect.e_ConnState.tConnClosed Then

                    oConnect.OpenConnForcibly()
                    oConnect.CheckState(Me)
                    If oConnect.GetState = Connect.e_ConnState.tConnConnected Then
                        Return True
                    End If
                    ' A reopen that fails removes the connection from the list but does not call
                    ' its Release.
                    oConnect.CloseConnForcibly()
                    mConnectList.Remove(oConnect)
                    Return False
                ElseIf oConnect.GetState = Connect.e_ConnState.tConnConnected Then
                    Return True
                End If
            End SyncLock
            ' This is reached for an existing connection that is neither closed nor connected,
            ' which is reported as listening.
            Return True
        End If
        ' A new UDP connection is opened and checked before it is added, and outside the lock, so
        ' other threads never see it in a half-open state.
        oConnect = New Connect.UDP.ConnectUDP
        oConnect.Port = iPort

        ' The connection is marked as forcibly opened first, and CheckState then performs the
        ' open. The forcible flag keeps CheckConnect from pruning it later.
        oConnect.OpenConnForcibly()
        oConnect.CheckState(Me)
        If oConnect.GetState = Connect.e_ConnState.tConnConnected Then
            SyncLock mConnectList
                mConnectList.Add(oConnect)
            End SyncLock

            Return True
        End If
        oConnect.CloseConnForcibly()
        ' A failed new connection is never added to the list, so it is closed and released here.
        oConnect.Release()
        Return False
    End Function
    ''' <summary>
    ''' The connection stays in the list after it is closed, so BeginListen_UDP on the same port
    ''' reopens the same object.
    ''' </summary>
    Public Sub StopListen_UDP(ByVal iPort As Int64)
        Dim oConnect As Connect.INConnect
        oConnect = SearchUDPConnect(iPort)
        If oConnect Is Nothing Then Return
        oConnect.CloseConnForcibly()
    End Sub
#End Region
    ''' <summary>
    ''' Acts on the first File connection in the list, because SearchConnect matches File
    ''' connections by type alone.
    ''' </summary>
    Public Sub ClearFileBuff()
        Dim oConnect As Connect.File.ConnectFile
        ' The key sets only the connection type, which is all SearchConnect compares for File
        ' entries.
        oConnect = SearchConnect(New Connect.ConnectInfo With {.ConnType = Connect.ConnectInfo.e_ConnectType.OnFile})
        If oConnect Is Nothing Then Return
        ' This does nothing when no File connection exists.
        oConnect.ClearBuff()
    End Sub
    ''' <summary>
    ''' This returns Nothing when no File connection exists. Otherwise it returns the buffer
    ''' contents held by the first File entry.
    ''' </summary>
    Public Function GetFileBuffData() As Byte()
        Dim oConnect As Connect.File.ConnectFile
        oConnect = SearchConnect(New Connect.ConnectInfo With {.ConnType = Connect.ConnectInfo.e_ConnectType.OnFile})
        If oConnect Is Nothing Then Return Nothing
        Return oConnect.GetData
    End Function
#Region "定时检测重建连接"
    ''' <summary>
    ''' This list holds every connection, client and server alike. Every access in this class locks
    ''' the list itself, apart from the walk in Release after the supervisor has stopped.
    ''' </summary>
    Private mConnectList As List(Of Connect.INConnect)
    ''' <summary>
    ''' While this is True, CheckConnect runs no scans, so connections are neither checked nor
    ''' pruned. They remain in the list meanwhile.
    ''' </summary>
    Private mIsPause As Boolean = False
    ''' <summary>
    ''' The flag is set under the same lock the scan holds. Once this returns, any scan in progress
    ''' has finished and no new one starts until SetDriveRun.
    ''' </summary>
    Public Sub SetDrivePause()
        SyncLock mConnectList
            mIsPause = True
        End SyncLock
    End Sub
    ''' <summary>
    ''' Taking the lock orders this write with the scan's read of the flag, and the next scan starts
    ''' within one sleep period.
    ''' </summary>
    Public Sub SetDriveRun()
        SyncLock mConnectList
            mIsPause = False
        End SyncLock
    End Sub
    ''' <summary>
    ''' Supervisor loop for client connections. About every 3 ms it walks the list under the list
    ''' lock. Connections that are dead, idle and not held open are removed and released; every
    ''' other client connection gets a state check. A scan only runs while the list is non-empty and
    ''' the driver is not paused.
    ''' </summary>
    Private Sub CheckConnect()
        ' oConnect is reused for each entry and cleared after it.
        Dim oConnect As Connect.INConnect
        Dim iIndex As Int32
        Dim iCount As Int32
        Try


            While True
                ' The lock covers the whole scan, including starting the check tasks, but not the
                ' checks themselves, which run after the lock is released.
                SyncLock mConnectList
                    ' IOCP mode ends this thread for good the first time a scan would run. After
                    ' that no connection is checked, reopened or pruned by this loop, even if the
                    ' list changes later. Clearing mCheckConnect lets Release skip the Join.
                    If mConnectList.Count > 0 And Not mIsPause Then
                        If mIsIOCPServer Then
                            '如果为IOCP模式，不启动本线程
                            mCheckConnect = Nothing
                            Return
                        End If
                        ' The upper bound is read once before the loop. Removals only affect
                        ' indices already visited, so the backward walk stays in range.
                        iCount = mConnectList.Count - 1
                        ' Walks backwards so RemoveAt does not shift the entries still to be
                        ' visited.
                        For iIndex = iCount To 0 Step -1
                            oConnect = mConnectList(iIndex)
                            ' Server entries are never checked or pruned here. They leave the list
                            ' only through the StopListen calls.
                            If Not oConnect.IsServer Then


                                ' All three conditions must hold before removal. A connection with
                                ' queued commands, or one opened with OpenConnForcibly, is kept
                                ' and checked again even when its state is invalid.
                                If (oConnect.GetState = Connect.e_ConnState.tConnInvalid) And (oConnect.GetCommandCount = 0) And Not oConnect.IsForciblyConnect Then
                                    mConnectList.RemoveAt(iIndex)
                                    ' The entry is removed before Release, so a lookup on another
                                    ' thread can no longer return it once Release begins.
                                    oConnect.Release()
                                Else
                                    ' BeginTask and EndTask bracket the check, so at most one
                                    ' CheckState runs per connection at a time. Any exception from
                                    ' CheckState is swallowed so that EndTask always runs;
                                    ' otherwise the connection would never be checked again.
                                    If Not oConnect.IsRunTask Then
                                        oConnect.BeginTask()
                                        ' The connection is passed as task state rather than
                                        ' captured, so each task works on the connection from its
                                        ' own pass and not on the loop variable.
                                        Task.Factory.StartNew(Sub(x)
                                                                  ' The state argument arrives as Object and is turned
                                                                  ' back into the connection with TryCast.
                                                                  Dim oICon As Connect.INConnect = TryCast(x, Connect.INConnect)
                                                                  Try
                                                                      ' Me is passed so that CheckState reports its
                                                                      ' results through this class's INConnectEvent
                                                                      ' methods.
                                                                      oICon.CheckState(Me)
                                                                  Catch ex As Exception

                                                                  End Try
                                                                  oICon.EndTask()
                                                              End Sub, oConnect)

                                    End If
                                End If
                            End If
                            ' The reference is cleared so the loop variable does not keep the last
                            ' connection alive between scans.
                            oConnect = Nothing
                            ' Release sets mUnload without taking the list lock, so the flag is
                            ' also read between entries to stop part-way through a long list.
                            If mUnload Then Return
                        Next
                    End If
                End SyncLock

                ' The sleep runs outside the lock, so callers of AddCommand and the other list
                ' methods get a chance to take it between scans.
                Thread.Sleep(3)
                ' mUnload is read again after the sleep so that Release's Join does not wait for
                ' another full scan.
                If mUnload Then Exit While
            End While
        Catch ex As Threading.ThreadAbortException

        End Try
    End Sub
    ''' <summary>
    ''' Finds the live connection for a ConnectInfo. IOCP clients are looked up through every IOCP
    ''' server. Serial connections match by port, TCP clients by IP and port, and servers by type
    ''' and port, so a plain TCP server and an IOCP server can share a port number. UDP and File
    ''' connections match on type alone, and the first one in the list is returned whatever its
    ''' port.
    ''' </summary>
    Private Function SearchConnect(ByVal oInfo As Connect.ConnectInfo) As Connect.INConnect
        ' A Nothing key finds nothing.
        If oInfo Is Nothing Then Return Nothing
        ' SyncLock is reentrant on the same thread, so callers such as AddCommand and
        ' BeginListen_UDP can call this while already holding the list lock.
        SyncLock mConnectList
        If oInfo.ConnType = Connect.ConnectInfo.e_ConnectType.OnIOCPClient Then
            Dim oIOCPServer As Connect.TCPServer.IOCPTCPServer
            Dim oConnect As Connect.INConnect
            For Each oConnect In mConnectList
                If oConnect.GetConnectType = Connect.ConnectInfo.e_ConnectType.OnIOCPTCPServer Then
                    oIOCPServer = CType(oConnect, Connect.TCPServer.IOCPTCPServer)
                    Dim iicp As Connect.INConnect
                    ' The first IOCP server that knows the client handle wins, and the result is
                    ' that server's client object, not the server.
                    iicp = oIOCPServer.SearchClient(oInfo)
                    If iicp IsNot Nothing Then Return iicp
                End If

            Next
        Else


            Dim oConnect As Connect.INConnect
            For Each oConnect In mConnectList
                If oInfo.ConnType = oConnect.GetConnectType Then
                    Select Case oConnect.GetConnectType
                        ' Serial entries compare their Port with the key's CommPort, so one list
                        ' entry serves every device on the same serial port.
                        Case Connect.ConnectInfo.e_ConnectType.OnComm
                            '添加串口打开方式

                            If oConnect.Port = oInfo.CommPort Then Return oConnect


                        Case Connect.ConnectInfo.e_ConnectType.OnTCPClient
                            ' For TCP clients both IP and NetPort must match. Two devices at the
                            ' same address but on different ports get separate connections.
                            If oConnect.IP = oInfo.IP And oConnect.Port = oInfo.NetPort Then Return oConnect



                        ' The type has already been matched above, so a plain TCP server key never
                        ' returns an IOCP server on the same port.
                        Case Connect.ConnectInfo.e_ConnectType.OnTCPServer, Connect.ConnectInfo.e_ConnectType.OnIOCPTCPServer
                            If oConnect.Port = oInfo.NetPort Then Return oConnect


                        Case Connect.ConnectInfo.e_ConnectType.OnUDP
                            ' The first UDP or File entry is returned as soon as the type matches,
                            ' without looking at the key's port.
                            Return oConnect
                        Case Connect.ConnectInfo.e_ConnectType.OnFile
                            Return oConnect
                    End Select
                End If
            Next
        End If
        End SyncLock

        ' This is reached when no entry matched, including when no IOCP server knows the client
        ' handle.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True only when the command was built and queued. Results, timeouts and errors arrive
    ''' later through the events. Nothing is queued and no connection is created when the SN check,
    ''' the equipment-type check or RunCommand fails.
    ''' </summary>
    Private Function AddCommand(ByVal oInfo As Connect.ConnectInfo, ByVal sFunc As String, iEquptTypeList() As Integer, ByVal ParamArray sPar() As Object) As Boolean


        If oInfo Is Nothing Then Return False
        ' A hex serial number must have a non-empty SNHex and an SN of exactly 32 characters.
        ' Otherwise SN must be exactly 16 characters.
        If oInfo.SNIsHex Then
            ' For hex serial numbers, SNHex only needs to be non-empty, while the length rule
            ' applies to SN. Example: SNIsHex with a 32-character SN passes; a 31-character SN
            ' returns False.
            If String.IsNullOrEmpty(oInfo.SNHex) Then Return False
            If oInfo.SN.Length <> 32 Then Return False
        Else
            If String.IsNullOrEmpty(oInfo.SN) Then Return False
            ' Example: a 16-character SN passes; an empty SN or one of 15 or 17 characters returns
            ' False before any command object is built.
            If oInfo.SN.Length <> 16 Then Return False
        End If

        Dim oCommand As Command.INCommand
        ' GetCommand returns Nothing when the ConnectInfo's equipment type is not in the list the
        ' caller passed, so a method aimed at other device types fails here.
        oCommand = GetCommand(oInfo, iEquptTypeList)

        If oCommand Is Nothing Then Return False

        ' The device command class turns the command name and arguments into its request. If it
        ' rejects them, nothing is queued and the False is passed back.
        Dim isOK As Boolean = oCommand.RunCommand(sFunc, sPar)
        If Not isOK Then Return isOK
        Dim oConnect As Connect.INConnect
        SyncLock mConnectList
            ' The lookup and any creation happen in one locked step, so two threads queuing for
            ' the same new address cannot create two connections.
            oConnect = SearchConnect(oInfo)
            ' Only serial, TCP client, UDP and File connections are created on demand. For any
            ' other connection type the connection must already exist; otherwise the call returns
            ' False after the command was built.
            If oConnect Is Nothing Then

                Select Case oInfo.ConnType
                    Case Connect.ConnectInfo.e_ConnectType.OnComm
                        oConnect = New Connect.COM.ConnectSerialPort
                        oConnect.Port = oInfo.CommPort
                        oConnect.BaudRate = oInfo.CommBaudrate
                    Case Connect.ConnectInfo.e_ConnectType.OnTCPClient
                        oConnect = New Connect.TCPClient.ConnectTCPClient
                        oConnect.IP = oInfo.IP
                        oConnect.Port = oInfo.NetPort
                    Case Connect.ConnectInfo.e_ConnectType.OnUDP
                        oConnect = New Connect.UDP.ConnectUDP
                    Case Connect.ConnectInfo.e_ConnectType.OnFile
                        oConnect = New Connect.File.ConnectFile
                    Case Else
                        Return False
                End Select
                ' The new connection is registered before the command is attached. The supervisor
                ' scan runs under the same lock, so it sees the connection only with the command
                ' already queued.
                mConnectList.Add(oConnect)
            End If
            ' The new connection is only added to the list here. Opening it is left to the
            ' CheckConnect loop, which checks it on its next pass.
            oConnect.AddCommand(oCommand)
        End SyncLock

        ' This is always True here, since a False result returned earlier.
        Return isOK

    End Function


    ''' <summary>
    ''' Generic entry point that queues any command by name for every type in GetAllType. The name
    ''' and argument order must match what the device's command class accepts.
    ''' </summary>
    Public Function Command(mInfo As Connect.ConnectInfo, sCommand As String, ByVal ParamArray sPar() As Object) As Boolean
        ' Every equipment type is allowed at this stage, so the device command class alone decides
        ' whether it accepts the name and arguments.
        Return AddCommand(mInfo, sCommand, GetAllType(), sPar)
    End Function


#End Region
#Region "调用处理"


    ''生成指令
    Private Function GetCommand(mInfo As Connect.ConnectInfo, iEquptTypeList() As Integer) As Command.INCommand
        '判断设备类型是否正确
        Dim bEnable As Boolean
        ' The equipment type is compared as an Integer with each allowed entry. Example: a POS
        ' ConnectInfo checked against POSOnly matches on the first entry; a Water ConnectInfo
        ' against POSOnly matches nothing.
        For i As Int32 = 0 To iEquptTypeList.Length - 1
            If iEquptTypeList(i) = CType(mInfo.EquptType, Integer) Then
                bEnable = True
                Exit For
            End If
        Next
        ' A type outside the list yields Nothing, and AddCommand then returns False without
        ' queuing anything.
        If Not bEnable Then Return Nothing


        '警告：修改后请到Connect Drive.vb中分析。
        Select Case mInfo.EquptType
            Case Connect.ConnectInfo.e_EquptType.POS
                Return New POS.POSCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.Water
                Return New Water.WaterCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.SafeHouse
                Return New SafeHouse.SafeHouseCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.BluetoothReader
                Return New BluetoothReader.BluetoothReaderCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.FC8832
                Return New FC8832.FC8832Command(mInfo)
            Case Connect.ConnectInfo.e_EquptType.LANConverter
                Return New LANConverter.LANConverterCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.FC8900
                Return New FC8900.FC8900Command(mInfo)
            Case Connect.ConnectInfo.e_EquptType.ByteData
                ' Raw byte commands use the same path as device commands when the ConnectInfo says
                ' ByteData.
                Return New ByteDataCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.FC532M
                Return New FC532M.FC532MCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.AutoTestControl
                Return New AutoTestControl.AutoTestControlCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.RALVIRIO
                Return New RALVIRIO.RALVIRIOCommand(mInfo)
            Case Connect.ConnectInfo.e_EquptType.LANConverterV2
                Return New LANConverter.LANConverterCommandV2(mInfo)
        End Select
        ' This is reached when the type passed the list check but has no case above.
        Return Nothing
    End Function
    ''' <summary>
    ''' The twelve types listed here each have a matching case in GetCommand, so a command passed
    ''' with this list always gets a command object for these types.
    ''' </summary>
    Private Function GetAllType() As Integer()
        '警告：修改后请到Connect Drive.vb中分析。
        Return New Integer() {Connect.ConnectInfo.e_EquptType.Water, Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8832, Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.LANConverter, Connect.ConnectInfo.e_EquptType.FC8900, Connect.ConnectInfo.e_EquptType.ByteData, Connect.ConnectInfo.e_EquptType.FC532M, Connect.ConnectInfo.e_EquptType.AutoTestControl, Connect.ConnectInfo.e_EquptType.RALVIRIO, Connect.ConnectInfo.e_EquptType.LANConverterV2}
    End Function
    ''' <summary>
    ''' The device types that accept the network and relay commands sharing this list.
    ''' </summary>
    Private Function GetTCPEquptType() As Integer()
        '警告：修改后请到Connect Drive.vb中分析。
        Return New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8832, Connect.ConnectInfo.e_EquptType.POS}
    End Function
    ''' <summary>
    ''' This is used by every method that only POS devices accept. Other types return False from
    ''' AddCommand without a connection being created.
    ''' </summary>
    Private Function POSOnly() As Integer()
        Return New Integer() {Connect.ConnectInfo.e_EquptType.POS}
    End Function

#Region "公用指令295"
    Public Function WriteSN(mInfo As Connect.ConnectInfo, sSN As String, sPassword As String) As Boolean
        ' The new SN and the password are passed to the device command in this order.
        Return AddCommand(mInfo, "WriteSN", GetAllType(), sSN, sPassword)
    End Function

    Public Function WriteSN_Bro(mInfo As Connect.ConnectInfo, sSN As String, sPassword As String) As Boolean
        ' This takes the same arguments as WriteSN under a separate command name; the device
        ' command class decides how it differs.
        Return AddCommand(mInfo, "WriteSN_Bro", GetAllType(), sSN, sPassword)
    End Function

    Public Function ReadSN(mInfo As Connect.ConnectInfo, bBroadcast As Boolean) As Boolean
        ' The broadcast flag is the only argument. Its effect depends on the device command class.
        Return AddCommand(mInfo, "ReadSN", GetAllType(), bBroadcast)
    End Function
    Public Function WriteConnPassword(ByVal mInfo As Connect.ConnectInfo, ByVal sPassword As String) As Boolean
        ' The new password is the only argument.
        Return AddCommand(mInfo, "WriteConnPassword", GetAllType(), sPassword)


    End Function
    Public Function ReadConnPassword(ByVal mInfo As Connect.ConnectInfo, ByVal sCheckPassword As String, bBroadcast As Boolean) As Boolean
        ' The check password comes before the broadcast flag.
        Return AddCommand(mInfo, "ReadConnPassword", GetAllType(), sCheckPassword, bBroadcast)


    End Function
    Public Function DeleteConnPassword(ByVal mInfo As Connect.ConnectInfo, ByVal sCheckPassword As String, bBroadcast As Boolean) As Boolean
        ' This takes the same argument order as ReadConnPassword.
        Return AddCommand(mInfo, "DeleteConnPassword", GetAllType(), sCheckPassword, bBroadcast)

    End Function
    Public Function GetTCPInfo(mInfo As Connect.ConnectInfo, bBroadcast As Boolean) As Boolean
        ' This is limited to the four types in GetTCPEquptType; other types return False.
        Return AddCommand(mInfo, "GetTCPInfo", GetTCPEquptType, bBroadcast)
    End Function

    Public Function SetTCPInfo(mInfo As Connect.ConnectInfo, oTCP As TCPInfo, bBroadcast As Boolean) As Boolean
        ' The TCPInfo object is passed to the device command as it stands, followed by the
        ' broadcast flag.
        Return AddCommand(mInfo, "SetTCPInfo", GetTCPEquptType, oTCP, bBroadcast)



    End Function
    ''' <summary>
    ''' The same command name takes a MAC string on SafeHouse and BluetoothReader devices, while the
    ''' TCPInfo overload serves FC8832 and POS. Calling the overload that does not match the device
    ''' type returns False.
    ''' </summary>
    Public Function SetTCPMAC(mInfo As Connect.ConnectInfo, sMAC As String, bBroadcast As Boolean) As Boolean
        Return AddCommand(mInfo, "SetTCPMAC", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.BluetoothReader}, sMAC, bBroadcast)


    End Function
    Public Function SetTCPMAC(mInfo As Connect.ConnectInfo, oTCP As TCPInfo, bBroadcast As Boolean) As Boolean
        Return AddCommand(mInfo, "SetTCPMAC", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832, Connect.ConnectInfo.e_EquptType.POS}, oTCP, bBroadcast)


    End Function
    Public Function SetTCPServer(mInfo As Connect.ConnectInfo, oTCP As TCPInfo, bBroadcast As Boolean) As Boolean
        ' This is accepted only for SafeHouse and BluetoothReader devices.
        Return AddCommand(mInfo, "SetTCPServer", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.BluetoothReader}, oTCP, bBroadcast)


    End Function
    Public Function ReadEquptDeadline(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted for every type in GetAllType and takes no arguments.
        Return AddCommand(mInfo, "ReadEquptDeadline", GetAllType())
    End Function
    Public Function WriteEquptDeadline(mInfo As Connect.ConnectInfo, lDeadline As Int64) As Boolean
        ' The deadline is sent as the Int64 the caller gives, without conversion here.
        Return AddCommand(mInfo, "WriteEquptDeadline", GetAllType(), lDeadline)
    End Function
    ''' <summary>
    ''' The DateTime form is accepted only for POS devices; the Int64 form is accepted for every
    ''' type in GetAllType.
    ''' </summary>
    Public Function WriteEquptDeadline(mInfo As Connect.ConnectInfo, oDeadline As DateTime) As Boolean
        Return AddCommand(mInfo, "WriteEquptDeadline", POSOnly(), oDeadline)
    End Function
    Public Function ReadEquptVer(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted for every type in GetAllType and takes no arguments.
        Return AddCommand(mInfo, "ReadEquptVer", GetAllType())
    End Function

    Public Function SetCreateTime(mInfo As Connect.ConnectInfo, oDate As DateTime) As Boolean
        ' This and GetCreateTime are accepted only for SafeHouse devices.
        Return AddCommand(mInfo, "SetCreateTime", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, oDate)
    End Function
    Public Function GetCreateTime(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetCreateTime", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function


    Public Function SetICPassword(mInfo As Connect.ConnectInfo, iSection As Byte, sPassword As String) As Boolean
        ' This method and the POS methods after it, up to GetWIFI, all pass POSOnly. Each passes
        ' its arguments to the device command in declaration order.
        Return AddCommand(mInfo, "SetICPassword", POSOnly, iSection, sPassword)
    End Function
    Public Function GetICPassword(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetICPassword", POSOnly)
    End Function
    Public Function SetICCheckPassword(mInfo As Connect.ConnectInfo, iUse As Boolean, iSection As Byte, sPassword As String, sCheckBlock As String) As Boolean
        ' The four values go to the device in this order: use flag, section, password, check
        ' block.
        Return AddCommand(mInfo, "SetICCheckPassword", POSOnly, iUse, iSection, sPassword, sCheckBlock)
    End Function
    Public Function GetICCheckPassword(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetICCheckPassword", POSOnly)
    End Function
    Public Function SetMenuPassword(mInfo As Connect.ConnectInfo, iUse As Boolean, sPassword As String, iErrMax As Byte) As Boolean
        ' The use flag, password and maximum error count go to the device in this order.
        Return AddCommand(mInfo, "SetMenuPassword", POSOnly, iUse, sPassword, iErrMax)
    End Function
    Public Function GetMenuPassword(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetMenuPassword", POSOnly)
    End Function
    Public Function MenuUnlock(mInfo As Connect.ConnectInfo) As Boolean
        ' This takes no arguments and is accepted only for POS.
        Return AddCommand(mInfo, "MenuUnlock", POSOnly)
    End Function
    Public Function SetAdminPassword(mInfo As Connect.ConnectInfo, sPassword As String) As Boolean
        Return AddCommand(mInfo, "SetAdminPassword", POSOnly, sPassword)
    End Function
    Public Function GetAdminPassword(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetAdminPassword", POSOnly)
    End Function
    Public Function SetControllerName(mInfo As Connect.ConnectInfo, bNameBuf As Byte()) As Boolean
        ' The name is passed as raw bytes. Any text encoding is left to the caller.
        Return AddCommand(mInfo, "SetControllerName", POSOnly, bNameBuf)
    End Function
    Public Function GetControllerName(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetControllerName", POSOnly)
    End Function
    Public Function SetDisplayTitle(mInfo As Connect.ConnectInfo, bTitleBuf As Byte()) As Boolean
        ' Like the other display methods, this passes raw bytes whose encoding the caller chooses.
        Return AddCommand(mInfo, "SetDisplayTitle", POSOnly, bTitleBuf)
    End Function
    Public Function GetDisplayTitle(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetDisplayTitle", POSOnly)
    End Function
    Public Function SetDisplayMessage(mInfo As Connect.ConnectInfo, bMessageBuf As Byte()) As Boolean
        Return AddCommand(mInfo, "SetDisplayMessage", POSOnly, bMessageBuf)
    End Function
    Public Function GetDisplayMessage(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetDisplayMessage", POSOnly)
    End Function
    Public Function SetOEMDetails(mInfo As Connect.ConnectInfo, bNameBuf As Byte(), bTelBuf As Byte()) As Boolean
        ' Two raw buffers, name then telephone, are passed in this order.
        Return AddCommand(mInfo, "SetOEMDetails", POSOnly, bNameBuf, bTelBuf)
    End Function
    Public Function GetOEMDetails(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetOEMDetails", POSOnly)
    End Function
    Public Function SetDisplayDetails(mInfo As Connect.ConnectInfo, bShowUserName As Boolean, iShowWorkNum As Boolean, iShowDept As Boolean, iShowRank As Boolean, iShowMoney As Boolean) As Boolean
        ' The five display flags are passed positionally, so swapping arguments at a call site
        ' changes which field is shown.
        Return AddCommand(mInfo, "SetDisplayDetails", POSOnly, bShowUserName, iShowWorkNum, iShowDept, iShowRank, iShowMoney)
    End Function
    Public Function GetDisplayDetails(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetDisplayDetails", POSOnly)
    End Function
    Public Function SetDisplayType(mInfo As Connect.ConnectInfo, iType As Byte) As Boolean
        Return AddCommand(mInfo, "SetDisplayType", POSOnly, iType)
    End Function
    Public Function GetDisplayType(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetDisplayType", POSOnly)
    End Function
    Public Function SetReportTime(mInfo As Connect.ConnectInfo, oTime As DateTime) As Boolean
        ' The report time is passed as a DateTime and converted by the device command.
        Return AddCommand(mInfo, "SetReportTime", POSOnly, oTime)
    End Function
    Public Function GetReportTime(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetReportTime", POSOnly)
    End Function
    Public Function SetUSBDetails(mInfo As Connect.ConnectInfo, iDetails As Byte()) As Boolean
        Return AddCommand(mInfo, "SetUSBDetails", POSOnly, iDetails)
    End Function
    Public Function GetUSBDetails(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetUSBDetails", POSOnly)
    End Function
    Public Function SetSalesSlipMode(mInfo As Connect.ConnectInfo, iUse As Boolean, iPrintCount As Byte) As Boolean
        ' The use flag comes first, then the print count as a Byte.
        Return AddCommand(mInfo, "SetSalesSlipMode", POSOnly, iUse, iPrintCount)
    End Function
    Public Function GetSalesSlipMode(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetSalesSlipMode", POSOnly)
    End Function
    Public Function SetSalesSlipDefined(mInfo As Connect.ConnectInfo, oSalesSlip As POSSalesSlip) As Boolean
        ' The POSSalesSlip object is handed over as it stands.
        Return AddCommand(mInfo, "SetSalesSlipDefined", POSOnly, oSalesSlip)
    End Function
    Public Function GetSalesSlipDefined(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetSalesSlipDefined", POSOnly)
    End Function
    Public Function SetPOSBroadcast(mInfo As Connect.ConnectInfo, iUse As Boolean, bBroadcast As Byte()) As Boolean
        ' The use flag comes first, then the broadcast content as raw bytes.
        Return AddCommand(mInfo, "SetPOSBroadcast", POSOnly, iUse, bBroadcast)
    End Function
    Public Function GetPOSBroadcast(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetPOSBroadcast", POSOnly)
    End Function
    Public Function SetStartupTone(mInfo As Connect.ConnectInfo, iStartup As Boolean, iOEM As Boolean) As Boolean
        ' Two independent flags, startup and OEM, are passed in this order.
        Return AddCommand(mInfo, "SetStartupTone", POSOnly, iStartup, iOEM)
    End Function
    Public Function GetStartupTone(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetStartupTone", POSOnly)
    End Function
    ''' <summary>
    ''' POS form. The BluetoothReader and FC8832 form takes a byte array, and the SafeHouse form
    ''' takes a port.
    ''' </summary>
    Public Function SetRelayInfo(mInfo As Connect.ConnectInfo, iUse As Boolean, iRelayType As Byte, iHoldTime As UInt16) As Boolean
        Return AddCommand(mInfo, "SetRelayInfo", POSOnly, iUse, iRelayType, iHoldTime)
    End Function
    Public Function SetBuzzer(mInfo As Connect.ConnectInfo, iUse As Boolean) As Boolean
        ' This and GetBuzzer are accepted only for POS.
        Return AddCommand(mInfo, "SetBuzzer", POSOnly, iUse)
    End Function
    Public Function GetBuzzer(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetBuzzer", POSOnly)
    End Function
    Public Function SetWIFI(mInfo As Connect.ConnectInfo, bWIFIName As Byte(), bPassword As Byte()) As Boolean
        ' The WIFI name and password are raw byte buffers, in this order.
        Return AddCommand(mInfo, "SetWIFI", POSOnly, bWIFIName, bPassword)
    End Function
    Public Function GetWIFI(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetWIFI", POSOnly)
    End Function

#End Region

#Region "读写工作状态"

    Public Function ReadSystemState(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted only for FC8832.
        Return AddCommand(mInfo, "ReadSystemState", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832})
    End Function

    Public Function GetReaderRange(mInfo As Connect.ConnectInfo) As Boolean
        '读取阅读器检测周期
        Return AddCommand(mInfo, "GetReaderRange", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader})
    End Function

    Public Function SetReaderRange(mInfo As Connect.ConnectInfo, iValue As Byte) As Boolean
        '设置阅读器输出检测周期
        Return AddCommand(mInfo, "SetReaderRange", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iValue)
    End Function
    Public Function GetReaderOutput(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetReaderOutput", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader})
    End Function

    Public Function SetReaderOutput(mInfo As Connect.ConnectInfo, iValue As Byte) As Boolean
        '设置阅读器输出是否启用检测
        Return AddCommand(mInfo, "SetReaderOutput", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iValue)

    End Function
    Public Function GetReaderInterval(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetReaderInterval", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader})
    End Function
    Public Function SetReaderInterval(mInfo As Connect.ConnectInfo, bUse As Boolean, iMode As Byte, iPort1ExpireTime As UInt16, iPort1ProtectTime As UInt16, iPort2ExpireTime As UInt16, iPort2ProtectTime As UInt16) As Boolean
        '设置阅读器检测有效周期
        Return AddCommand(mInfo, "SetReaderInterval", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, bUse, iMode, iPort1ExpireTime, iPort1ProtectTime, iPort2ExpireTime, iPort2ProtectTime)

    End Function
    Public Function GetCardWorkCycle(mInfo As Connect.ConnectInfo) As Boolean
        '读取寻卡时间
        Return AddCommand(mInfo, "GetCardWorkCycle", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader})
    End Function
    Public Function SetCardWorkCycle(mInfo As Connect.ConnectInfo, iSleepTime As Byte, iSendTime As Byte) As Boolean
        ' The sleep time comes before the send time, both as Bytes.
        Return AddCommand(mInfo, "SetCardWorkCycle", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iSleepTime, iSendTime)

    End Function
    Public Function GetReaderWorkType(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetReaderWorkType", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader})
    End Function
    Public Function SetReaderWorkType(mInfo As Connect.ConnectInfo, iValue As Byte) As Boolean
        Return AddCommand(mInfo, "SetReaderWorkType", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iValue)
    End Function

#End Region
#Region "卡参数325"
    Public Function SetICPar(mInfo As Connect.ConnectInfo, iSection As Integer, sPassword As String) As Boolean
        ' From here to GetCardManagePar, each method is accepted for POS and Water devices.
        Return AddCommand(mInfo, "SetICPar", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water}, iSection, sPassword)
    End Function
    Public Function GetICPar(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetICPar", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water})
    End Function
    Public Function SetCardManagePar(mInfo As Connect.ConnectInfo, bUse As Boolean, iSection As Integer, sPassword As String, sCheckData As String) As Boolean
        ' The use flag, section, password and check data are passed in this order.
        Return AddCommand(mInfo, "SetCardManagePar", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water}, bUse, iSection, sPassword, sCheckData)
    End Function
    Public Function GetCardManagePar(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetCardManagePar", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water})
    End Function
#End Region
#Region "记录指令393"
    Public Function WriteRecordMode(ByVal mInfo As Connect.ConnectInfo, ByVal lMode As Byte) As Boolean
        ' This and ReadRecordMode are accepted for every type in GetAllType.
        Return AddCommand(mInfo, "WriteRecordMode", GetAllType, lMode)
    End Function
    Public Function ReadRecordMode(ByVal mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "ReadRecordMode", GetAllType)
    End Function
    Public Function SetPrice(mInfo As Connect.ConnectInfo, iMode As Integer, iWaterML As Integer, sPrice As Double, iTime As Integer, bAutoOpen As Boolean, bUseButton As Boolean, bCardLoseStop As Boolean, sOneMax As Double, sDayMax As Double, iWaitTime As Integer) As Boolean
        ' The ten arguments must follow this order. The Double values are passed without rounding
        ' here.
        Return AddCommand(mInfo, "SetPrice", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water}, iMode, iWaterML, sPrice, iTime, bAutoOpen, bUseButton, bCardLoseStop, sOneMax, sDayMax, iWaitTime)
    End Function
    Public Function GetPrice(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetPrice", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water})
    End Function
#End Region
#Region "安全屋监控393"
    Public Function GetLEDInfo(mInfo As Connect.ConnectInfo) As Boolean
        ' From here to SetVoiceInfo, each method is accepted only for SafeHouse.
        Return AddCommand(mInfo, "GetLEDInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function
    Public Function SetLEDInfo(mInfo As Connect.ConnectInfo, bUse As Boolean, iNum As Byte) As Boolean
        Return AddCommand(mInfo, "SetLEDInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, bUse, iNum)
    End Function
    Public Function GetVoiceInfo(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetVoiceInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function
    Public Function SetVoiceInfo(mInfo As Connect.ConnectInfo, bONOFF As BitArray) As Boolean
        ' The on/off switches are passed as a BitArray, unchanged.
        Return AddCommand(mInfo, "SetVoiceInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, bONOFF)
    End Function
#End Region
#Region "监控指令462"
    Public Function BeginWatch(mInfo As Connect.ConnectInfo, bBroadcast As Boolean) As Boolean
        ' This and CloseWatch are accepted for every type. The _Bro variants are accepted only for
        ' POS and Water.
        Return AddCommand(mInfo, "BeginWatch", GetAllType, bBroadcast)
    End Function
    Public Function BeginWatch_Bro(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "BeginWatch_Bro", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water})
    End Function

    Public Function CloseWatch(mInfo As Connect.ConnectInfo, bBroadcast As Boolean) As Boolean
        Return AddCommand(mInfo, "CloseWatch", GetAllType, bBroadcast)
    End Function
    Public Function CloseWatch_Bro(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "CloseWatch_Bro", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water})
    End Function
    Public Function ReadWatchState(ByVal mInfo As Connect.ConnectInfo) As Boolean

        ' This is accepted only for POS and Water.
        Return AddCommand(mInfo, "ReadWatchState", New Integer() {Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water})


    End Function
    Public Function GetState(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted for every type and takes no arguments.
        Return AddCommand(mInfo, "GetState", GetAllType)
    End Function
    Public Function GetBlacklist(mInfo As Connect.ConnectInfo) As Boolean
        ' The SafeHouse-only block continues here, up to SetBusinessType, except CloseAlarm.
        Return AddCommand(mInfo, "GetBlacklist", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function
    Public Function SetBlacklist(mInfo As Connect.ConnectInfo, bUse As Boolean) As Boolean
        Return AddCommand(mInfo, "SetBlacklist", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, bUse)
    End Function
    Public Function GetOccupyAlarm(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetOccupyAlarm", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function
    Public Function SetOccupyAlarm(mInfo As Connect.ConnectInfo, bUse As Boolean, iTime As UInt16, bOpenDoor As Boolean) As Boolean
        ' The use flag, time and open-door flag are passed in this order.
        Return AddCommand(mInfo, "SetOccupyAlarm", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, bUse, iTime, bOpenDoor)
    End Function
    Public Function GetCPUCriticalValue(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetCPUCriticalValue", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function
    Public Function SetCPUCriticalValue(mInfo As Connect.ConnectInfo, ihigh As SByte, ilow As SByte) As Boolean
        ' The CPU and air thresholds are signed bytes, so each must lie in -128 to 127. The
        ' voltage thresholds below use UInt16.
        Return AddCommand(mInfo, "SetCPUCriticalValue", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, ihigh, ilow)
    End Function
    Public Function GetAirCriticalValue(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetAirCriticalValue", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function
    Public Function SetAirCriticalValue(mInfo As Connect.ConnectInfo, ihigh As SByte, ilow As SByte) As Boolean
        Return AddCommand(mInfo, "SetAirCriticalValue", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, ihigh, ilow)
    End Function

    Public Function GetVoltageCriticalValue(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetVoltageCriticalValue", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})
    End Function
    Public Function SetVoltageCriticalValue(mInfo As Connect.ConnectInfo, ihigh As UInt16, ilow As UInt16) As Boolean
        Return AddCommand(mInfo, "SetVoltageCriticalValue", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, ihigh, ilow)
    End Function

    Public Function CloseAlarm(mInfo As Connect.ConnectInfo, bPorts As BitArray, bAlarmFlg As BitArray) As Boolean
        ' This uses the GetTCPEquptType list, unlike the SafeHouse-only methods around it. Ports
        ' and alarm flags are passed as two BitArrays.
        Return AddCommand(mInfo, "CloseAlarm", GetTCPEquptType, bPorts, bAlarmFlg)
    End Function


    Public Function SetWorkType(mInfo As Connect.ConnectInfo, iType As Byte) As Boolean
        Return AddCommand(mInfo, "SetWorkType", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, iType)
    End Function
    Public Function SetBusinessType(ByVal mInfo As Connect.ConnectInfo, iType As Byte) As Boolean
        Return AddCommand(mInfo, "SetBusinessType", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, iType)
    End Function

    Public Function IniEqupt(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted for every type and takes no arguments.
        Return AddCommand(mInfo, "IniEqupt", GetAllType)
    End Function
    Public Function ClearWorkCounter(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted for SafeHouse and BluetoothReader.
        Return AddCommand(mInfo, "ClearWorkCounter", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.BluetoothReader})
    End Function
    Public Function SearchEquptOnNetNum(mInfo As Connect.ConnectInfo, lNetNum As Int64, bBroadcast As Boolean) As Boolean
        ' The network number and broadcast flag go to the device command in this order.
        ' SetEquptNetNum uses the same pair.
        Return AddCommand(mInfo, "SearchEquptOnNetNum", GetAllType, lNetNum, bBroadcast)
    End Function
    Public Function SetEquptNetNum(mInfo As Connect.ConnectInfo, lNetNum As Int64, bBroadcast As Boolean) As Boolean
        Return AddCommand(mInfo, "SetEquptNetNum", GetAllType, lNetNum, bBroadcast)
    End Function

    Public Function WriteMemory(mInfo As Connect.ConnectInfo, sHex As String) As Boolean
        ' The memory contents are passed as a hex string.
        Return AddCommand(mInfo, "WriteMemory", GetAllType, sHex)
    End Function
    Public Function ReadMemory(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "ReadMemory", GetAllType)
    End Function
    Public Function SetReaderStateCheck(mInfo As Connect.ConnectInfo, bUse As Boolean) As Boolean
        ' From here to CheckReaderState, each method is accepted only for FC8832.
        Return AddCommand(mInfo, "SetReaderStateCheck", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832}, bUse)
    End Function
    Public Function GetReaderStateCheck(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetReaderStateCheck", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832})
    End Function
    Public Function SetReaderInfo(mInfo As Connect.ConnectInfo, iAddr As Byte, bUse As Boolean, dCard As UInt32) As Boolean
        ' The reader address comes first, then the use flag and card number.
        Return AddCommand(mInfo, "SetReaderInfo", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832}, iAddr, bUse, dCard)
    End Function
    Public Function GetReaderInfo(mInfo As Connect.ConnectInfo, iAddr As Byte) As Boolean
        Return AddCommand(mInfo, "GetReaderInfo", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832}, iAddr)
    End Function
    Public Function GetReaderInfoAll(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetReaderInfoAll", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832})
    End Function
    Public Function CheckReaderState(mInfo As Connect.ConnectInfo, iAddr As Byte) As Boolean
        Return AddCommand(mInfo, "CheckReaderState", New Integer() {Connect.ConnectInfo.e_EquptType.FC8832}, iAddr)
    End Function


#End Region
#Region "时间设定344"
    Public Function ReadTime(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted for every type and takes no arguments.
        Return AddCommand(mInfo, "ReadTime", GetAllType)
    End Function
    Public Function WriteTime(mInfo As Connect.ConnectInfo, bBroadcast As Boolean) As Boolean
        ' AutoTestControl gets no broadcast argument. The Nothing test only guards the EquptType
        ' read, since AddCommand would reject Nothing anyway.
        If mInfo IsNot Nothing AndAlso mInfo.EquptType = Connect.ConnectInfo.e_EquptType.AutoTestControl Then Return AddCommand(mInfo, "WriteTime", GetAllType)
        Return AddCommand(mInfo, "WriteTime", GetAllType, bBroadcast)
    End Function
    Public Function WriteTimeDefine(mInfo As Connect.ConnectInfo, oDate As DateTime) As Boolean
        ' The DateTime is passed as given. It is not replaced with the local clock, which the
        ' plain WriteTime form leaves to the device command.
        Return AddCommand(mInfo, "WriteTimeDefine", GetAllType, oDate)
    End Function
    Public Function ReadAutoTimeRepair(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "ReadAutoTimeRepair", GetAllType)
    End Function

    Public Function WriteAutoTimeRepair(mInfo As Connect.ConnectInfo, iAutoRepair As Integer, iRepairTime As Integer) As Boolean
        ' The two integers are passed in this order: auto-repair setting, then repair time.
        Return AddCommand(mInfo, "WriteAutoTimeRepair", GetAllType, iAutoRepair, iRepairTime)
    End Function

#End Region
#Region "时段设定368"
    Public Function SetPOSWorkType(mInfo As Connect.ConnectInfo, iType As Byte) As Boolean
        ' From here to GetPayPasswordLimit, each method is accepted only for POS.
        Return AddCommand(mInfo, "SetPOSWorkType", POSOnly, iType)
    End Function
    Public Function GetPOSWorkType(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetPOSWorkType", POSOnly)
    End Function
    Public Function SetFixedFeeRule(mInfo As Connect.ConnectInfo, fee As FixedFee) As Boolean
        ' The FixedFee object is handed over as it stands.
        Return AddCommand(mInfo, "SetFixedFeeRule", POSOnly, fee)
    End Function
    Public Function GetFixedFeeRule(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetFixedFeeRule", POSOnly)
    End Function
    Public Function SetPayLimit(mInfo As Connect.ConnectInfo, iPayMax As UInt32, iDayMax As UInt32, iDayTimesMax As Byte, iMonthMax As UInt32, iMonthTimesMax As Byte, iBalanceMin As UInt32) As Boolean
        ' The six limits go in this order. The two count limits are Bytes, so they cannot exceed
        ' 255.
        Return AddCommand(mInfo, "SetPayLimit", POSOnly, iPayMax, iDayMax, iDayTimesMax, iMonthMax, iMonthTimesMax, iBalanceMin)
    End Function
    Public Function GetPayLimit(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetPayLimit", POSOnly)
    End Function

    Public Function SetPayPasswordLimit(mInfo As Connect.ConnectInfo, bUse As Boolean, iPayMin As UInt32) As Boolean
        ' The use flag comes first, then the minimum amount that requires the password.
        Return AddCommand(mInfo, "SetPayPasswordLimit", POSOnly, bUse, iPayMin)
    End Function
    Public Function GetPayPasswordLimit(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "GetPayPasswordLimit", POSOnly)
    End Function
#End Region

#Region "读头参数417"
    ''' <summary>
    ''' SafeHouse form. The overload with a reader address serves FC8832 devices only.
    ''' </summary>
    Public Function SetReaderInfo(mInfo As Connect.ConnectInfo, iReadType As Byte) As Boolean
        Return AddCommand(mInfo, "SetReaderInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, iReadType)

    End Function
    Public Function GetReaderInfo(mInfo As Connect.ConnectInfo) As Boolean
        ' Without a reader address this is SafeHouse only; the overload with an address is FC8832
        ' only.
        Return AddCommand(mInfo, "GetReaderInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse})


    End Function
#End Region
#Region "继电器功能参数451"
    Public Function GetRelayInfo(mInfo As Connect.ConnectInfo) As Boolean
        ' Without a port this is accepted for BluetoothReader, FC8832 and POS. The overload with a
        ' port is accepted only for SafeHouse.
        Return AddCommand(mInfo, "GetRelayInfo", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8832, Connect.ConnectInfo.e_EquptType.POS})
    End Function
    Public Function SetRelayInfo(mInfo As Connect.ConnectInfo, bRelayPar As Byte()) As Boolean
        ' This takes relay parameters as a raw byte array for BluetoothReader and FC8832 devices
        ' only.
        Return AddCommand(mInfo, "SetRelayInfo", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8832}, bRelayPar)
    End Function
    Public Function GetRelayInfo(mInfo As Connect.ConnectInfo, iPort As Byte) As Boolean
        Return AddCommand(mInfo, "GetRelayInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, iPort)
    End Function
    Public Function SetRelayInfo(mInfo As Connect.ConnectInfo, iPort As Byte, iRelayType As Byte, iHoldTime As UInt16) As Boolean
        ' The SafeHouse form sends port, relay type and hold time in this order.
        Return AddCommand(mInfo, "SetRelayInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, iPort, iRelayType, iHoldTime)
    End Function
    Public Function OpenRelay(mInfo As Connect.ConnectInfo, iPorts As Byte()) As Boolean
        ' The relay action methods use the GetTCPEquptType list and take the affected ports as a
        ' byte array.
        Return AddCommand(mInfo, "OpenRelay", GetTCPEquptType(), iPorts)
    End Function
    Public Function OpenRelay(mInfo As Connect.ConnectInfo, iPorts As Byte(), iNum As Byte) As Boolean
        ' This is the same as OpenRelay with an extra count byte after the ports.
        Return AddCommand(mInfo, "OpenRelay", GetTCPEquptType(), iPorts, iNum)
    End Function
    Public Function CloseRelay(mInfo As Connect.ConnectInfo, iPorts As Byte()) As Boolean
        Return AddCommand(mInfo, "CloseRelay", GetTCPEquptType(), iPorts)
    End Function
    Public Function HoldRelay(mInfo As Connect.ConnectInfo, iPorts As Byte()) As Boolean
        Return AddCommand(mInfo, "HoldRelay", GetTCPEquptType(), iPorts)
    End Function
    Public Function LockRelay(mInfo As Connect.ConnectInfo, iPorts As Byte()) As Boolean
        Return AddCommand(mInfo, "LockRelay", GetTCPEquptType(), iPorts)
    End Function
    Public Function UnlockRelay(mInfo As Connect.ConnectInfo, iPorts As Byte()) As Boolean
        Return AddCommand(mInfo, "UnlockRelay", GetTCPEquptType(), iPorts)
    End Function

    Public Function GetRelayHoldTime(mInfo As Connect.ConnectInfo, iPort As Int32) As Boolean
        ' From here to SetRegFree, each method is accepted only for BluetoothReader and addresses
        ' one port.
        Return AddCommand(mInfo, "GetRelayHoldTime", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort)
    End Function

    Public Function SetRelayHoldTime(mInfo As Connect.ConnectInfo, iPort As Int32, iTime As UInt16) As Boolean
        Return AddCommand(mInfo, "SetRelayHoldTime", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort, iTime)
    End Function

    Public Function GetInvalidCardAlarmOpt(mInfo As Connect.ConnectInfo, iPort As Int32) As Boolean
        Return AddCommand(mInfo, "GetInvalidCardAlarmOpt", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort)
    End Function
    Public Function SetInvalidCardAlarmOpt(mInfo As Connect.ConnectInfo, iPort As Int32, bUse As Boolean) As Boolean
        Return AddCommand(mInfo, "SetInvalidCardAlarmOpt", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort, bUse)
    End Function
    Public Function GetBalcklistAlarmOpt(mInfo As Connect.ConnectInfo, iPort As Int32) As Boolean
        Return AddCommand(mInfo, "GetBalcklistAlarmOpt", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort)
    End Function
    Public Function SetBalcklistAlarmOpt(mInfo As Connect.ConnectInfo, iPort As Int32, bUse As Boolean) As Boolean
        Return AddCommand(mInfo, "SetBalcklistAlarmOpt", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort, bUse)
    End Function
    Public Function GetRegFree(mInfo As Connect.ConnectInfo, iPort As Int32) As Boolean
        Return AddCommand(mInfo, "GetRegFree", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort)
    End Function
    Public Function SetRegFree(mInfo As Connect.ConnectInfo, iPort As Int32, bUse As Boolean, bRegUse As Boolean, iRegTimeGroup As Byte) As Boolean
        ' The port, use flag, registration flag and time group are passed in this order.
        Return AddCommand(mInfo, "SetRegFree", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader}, iPort, bUse, bRegUse, iRegTimeGroup)
    End Function
    Public Function GetExtendRelayInfo(mInfo As Connect.ConnectInfo, iPort As Int32) As Boolean
        ' This and SetExtendRelayInfo are accepted only for SafeHouse.
        Return AddCommand(mInfo, "GetExtendRelayInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, iPort)
    End Function

    Public Function SetExtendRelayInfo(mInfo As Connect.ConnectInfo, iRelay As Byte, iType As Byte, oBeginTime As DateTime, oEndTime As DateTime) As Boolean
        ' The relay, type, begin time and end time are passed in this order.
        Return AddCommand(mInfo, "SetExtendRelayInfo", New Integer() {Connect.ConnectInfo.e_EquptType.SafeHouse}, iRelay, iType, oBeginTime, oEndTime)
    End Function


#End Region
#Region "时间组参数467"
    Public Function ClearTimeGroup(mInfo As Connect.ConnectInfo) As Boolean
        ' This and GetTimeGroup are accepted for Water and BluetoothReader. WriteTimeGroup also
        ' accepts POS.
        Return AddCommand(mInfo, "ClearTimeGroup", New Integer() {Connect.ConnectInfo.e_EquptType.Water, Connect.ConnectInfo.e_EquptType.BluetoothReader})
    End Function
    Public Function GetTimeGroup(mInfo As Connect.ConnectInfo, iGroupIndex As Integer) As Boolean
        Return AddCommand(mInfo, "GetTimeGroup", New Integer() {Connect.ConnectInfo.e_EquptType.Water, Connect.ConnectInfo.e_EquptType.BluetoothReader}, iGroupIndex)
    End Function
    Public Function WriteTimeGroup(mInfo As Connect.ConnectInfo, iGroupIndex As Integer, oWeekTimeGroup As WeekTimeGroup) As Boolean
        ' The group index comes first, then the WeekTimeGroup object.
        Return AddCommand(mInfo, "WriteTimeGroup", New Integer() {Connect.ConnectInfo.e_EquptType.Water, Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.BluetoothReader}, iGroupIndex, oWeekTimeGroup)
    End Function
#End Region
#Region "卡片管理399"
    Public Function ReadCardInfo(mInfo As Connect.ConnectInfo) As Boolean
        ' This is accepted for every type and takes no arguments.
        Return AddCommand(mInfo, "ReadCardInfo", GetAllType)
    End Function
    ''' <summary>
    ''' Without a mode this is accepted only for Water, SafeHouse and POS devices. The overload with a
    ''' mode is accepted for every type in GetAllType.
    ''' </summary>
    Public Function ClearCard(mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "ClearCard", New Integer() {Connect.ConnectInfo.e_EquptType.Water, Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.POS})
    End Function
    Public Function ClearCard(mInfo As Connect.ConnectInfo, iMode As Byte) As Boolean
        Return AddCommand(mInfo, "ClearCard", GetAllType, iMode)
    End Function
    Public Function GetCardList(mInfo As Connect.ConnectInfo) As Boolean
        ' The split is the same as for ClearCard: without a mode, three types; with a mode, every
        ' type.
        Return AddCommand(mInfo, "GetCardList", New Integer() {Connect.ConnectInfo.e_EquptType.Water, Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.POS})
    End Function
    Public Function GetCardList(mInfo As Connect.ConnectInfo, iMode As Byte) As Boolean
        Return AddCommand(mInfo, "GetCardList", GetAllType, iMode)
    End Function
    Public Function GetCard(mInfo As Connect.ConnectInfo, iCard As UInt32) As Boolean
        ' The card number is a UInt32, passed unchanged.
        Return AddCommand(mInfo, "GetCard", GetAllType, iCard)
    End Function

    Public Function WriteCardList(mInfo As Connect.ConnectInfo, oCardList As List(Of Card)) As Boolean
        ' The whole list is passed in one command. How it is split into packets is up to the
        ' device command.
        Return AddCommand(mInfo, "WriteCardList", GetAllType, oCardList)
    End Function


    Public Function WriteSortCardList(mInfo As Connect.ConnectInfo, oCardList As List(Of Card)) As Boolean
        ' This is accepted only for BluetoothReader and FC8832.
        Return AddCommand(mInfo, "WriteSortCardList", New Integer() {Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8832}, oCardList)
    End Function
    Public Function DeleteCardList(mInfo As Connect.ConnectInfo, oCardList As List(Of Card)) As Boolean
        ' This is accepted for every type and takes the list of cards to delete.
        Return AddCommand(mInfo, "DeleteCardList", GetAllType, oCardList)
    End Function
#End Region
#Region "记录表374"
    ''' <summary>
    ''' Any record type not listed yields the empty string.
    ''' </summary>
    Public Shared Function GetRecordModeKey(ByVal iRecordMode As Record.eRecordType) As String
        ' This is Shared and needs no instance. Note that eDoorStateRecord maps to "StateRecord",
        ' not to a name built from the enum member.
        Select Case iRecordMode
            Case Record.eRecordType.eCardRecord
                Return "CardRecord"
            Case Record.eRecordType.eButtonRecord
                Return "ButtonRecord"
            Case Record.eRecordType.eDoorStateRecord
                Return "StateRecord"
            Case Record.eRecordType.eSoftwareRecord
                Return "SoftwareRecord"
            Case Record.eRecordType.eAlarmRecord
                Return "AlarmRecord"
            Case Record.eRecordType.eSystemRecord
                Return "SystemRecord"
            Case Record.eRecordType.eEventRecord
                Return "EventRecord"
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Function GetRecordInfo(ByVal mInfo As Connect.ConnectInfo) As Boolean
        ' This and ClearAllRecord are accepted for every type and take no arguments.
        Return AddCommand(mInfo, "GetRecordInfo", GetAllType)
    End Function
    Public Function ClearAllRecord(ByVal mInfo As Connect.ConnectInfo) As Boolean
        Return AddCommand(mInfo, "ClearAllRecord", GetAllType)
    End Function
    Public Function ClearRecordOnly(mInfo As Connect.ConnectInfo, iRecordMode As Record.eRecordType) As Boolean
        ' This clears a single record table, chosen by record type.
        Return AddCommand(mInfo, "ClearRecordOnly", GetAllType, iRecordMode)
    End Function
    ''' <summary>
    ''' Moves the stored read position of a record table to lUpdateAddr. bCircle is passed to the
    ''' device command unchanged; POS takes no circle flag and AutoTestControl only the address.
    ''' </summary>
    Public Function UpdateReocrdFlag(mInfo As Connect.ConnectInfo, iRecordMode As Record.eRecordType, lUpdateAddr As Int64, bCircle As Boolean) As Boolean
        ' Example: for POS the command receives two arguments (mode, address); for AutoTestControl
        ' it receives one (address); for any other type it receives three. The Nothing tests keep
        ' the EquptType reads from failing.
        If mInfo IsNot Nothing AndAlso mInfo.EquptType = Connect.ConnectInfo.e_EquptType.POS Then Return AddCommand(mInfo, "UpdateReocrdFlag", GetAllType, iRecordMode, lUpdateAddr)
        If mInfo IsNot Nothing AndAlso mInfo.EquptType = Connect.ConnectInfo.e_EquptType.AutoTestControl Then Return AddCommand(mInfo, "UpdateReocrdFlag", GetAllType, lUpdateAddr)
        Return AddCommand(mInfo, "UpdateReocrdFlag", GetAllType, iRecordMode, lUpdateAddr, bCircle)
    End Function
    Public Function UpdateReocrdEndFlag(mInfo As Connect.ConnectInfo, iRecordMode As Record.eRecordType, lRecordAddr As Int64) As Boolean
        ' The record type and address are passed for every device type, with no per-type variant.
        Return AddCommand(mInfo, "UpdateReocrdEndFlag", GetAllType, iRecordMode, lRecordAddr)

    End Function
    ''' <summary>
    ''' 读取记录表
    ''' </summary>
    ''' <param name="mInfo"></param>
    ''' <param name="iRecordMode">记录表定义</param>
    ''' <param name="lBeginAddr">起始记录</param>
    ''' <param name="lCount">读取个数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadRecordOnFlay(ByVal mInfo As Connect.ConnectInfo, iRecordMode As Record.eRecordType, lBeginAddr As Int32, lCount As Int32) As Boolean


        ' AutoTestControl receives only the begin address and count; every other type also
        ' receives the record type first.
        If mInfo IsNot Nothing AndAlso mInfo.EquptType = Connect.ConnectInfo.e_EquptType.AutoTestControl Then Return AddCommand(mInfo, "ReadRecordOnFlay", GetAllType, lBeginAddr, lCount)
        Return AddCommand(mInfo, "ReadRecordOnFlay", GetAllType, iRecordMode, lBeginAddr, lCount)

    End Function

    Public Function ReadRecord(mInfo As Connect.ConnectInfo, iRecordMode As Record.eRecordType, lCount As Int32) As Boolean
        ' This follows the same split: AutoTestControl gets only the count, and every other type
        ' gets the record type and the count.
        If mInfo IsNot Nothing AndAlso mInfo.EquptType = Connect.ConnectInfo.e_EquptType.AutoTestControl Then Return AddCommand(mInfo, "ReadRecord", GetAllType, lCount)
        Return AddCommand(mInfo, "ReadRecord", GetAllType, iRecordMode, lCount)
    End Function

    ''' <summary>
    ''' Parses a watch record without a connection. The command object is built on an empty
    ''' ConnectInfo only to reach its parser. Types not listed return False and leave oRecord
    ''' unchanged.
    ''' </summary>
    Public Function WatchRecordDecompile(iEquptType As Connect.ConnectInfo.e_EquptType, ByVal iRecordCode As Int32, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
        Dim oCommand As Command.INCommand
        Select Case iEquptType
            Case Connect.ConnectInfo.e_EquptType.POS
                ' Each parser is built on a new, empty ConnectInfo. Only eight types have a case
                ' here, so LANConverter, ByteData, RALVIRIO and LANConverterV2 return False.
                oCommand = New POS.POSCommand(New Connect.ConnectInfo)
            Case Connect.ConnectInfo.e_EquptType.Water
                oCommand = New Water.WaterCommand(New Connect.ConnectInfo)
            Case Connect.ConnectInfo.e_EquptType.SafeHouse
                oCommand = New SafeHouse.SafeHouseCommand(New Connect.ConnectInfo)
            Case Connect.ConnectInfo.e_EquptType.BluetoothReader
                oCommand = New BluetoothReader.BluetoothReaderCommand(New Connect.ConnectInfo)
            Case Connect.ConnectInfo.e_EquptType.FC8832
                oCommand = New FC8832.FC8832Command(New Connect.ConnectInfo)
            Case Connect.ConnectInfo.e_EquptType.FC8900
                oCommand = New FC8900.FC8900Command(New Connect.ConnectInfo)
            Case Connect.ConnectInfo.e_EquptType.FC532M
                oCommand = New FC532M.FC532MCommand(New Connect.ConnectInfo)
            Case Connect.ConnectInfo.e_EquptType.AutoTestControl
                oCommand = New AutoTestControl.AutoTestControlCommand(New Connect.ConnectInfo)
            Case Else
                Return False
        End Select
        ' The result and any value written to oRecord come from the device command's own parser.
        Return oCommand.WatchRecordDecompile(iRecordCode, bData, oRecord)
    End Function
#End Region
#End Region

#Region "字节命令"
    ''' <summary>
    ''' Bypasses AddCommand, so neither the SN nor the equipment type is checked. The buffer and
    ''' callback are attached before the connection lookup. A serial connection created here takes
    ''' its baud rate from CommBaudrate. For any other connection type
    ''' nothing is queued.
    ''' </summary>
    Public Sub SendByteData(oInfo As Connect.ConnectInfo, bBuf As Byte(), oCallBlack As ByteDataCommand.DegReadCallBlack)
        ' The command is built on the caller's ConnectInfo without a type check, so any equipment
        ' type is accepted.
        Dim oDeg As New ByteDataCommand(oInfo)

        ' The callback is kept by the command object and is later called with what the device
        ' sends back.
        oDeg.SendBuf(bBuf, oCallBlack)

        Dim oConnect As Connect.INConnect
        SyncLock mConnectList
            oConnect = SearchConnect(oInfo)
            If oConnect Is Nothing Then

                ' Unlike AddCommand, this creates no File connection. Only serial, TCP client and
                ' UDP connections are created on demand here.
                Select Case oInfo.ConnType
                    Case Connect.ConnectInfo.e_ConnectType.OnComm
                        oConnect = New Connect.COM.ConnectSerialPort
                        oConnect.Port = oInfo.CommPort
                        oConnect.BaudRate = oInfo.CommBaudrate
                    Case Connect.ConnectInfo.e_ConnectType.OnTCPClient
                        oConnect = New Connect.TCPClient.ConnectTCPClient
                        oConnect.IP = oInfo.IP
                        oConnect.Port = oInfo.NetPort
                    Case Connect.ConnectInfo.e_ConnectType.OnUDP
                        oConnect = New Connect.UDP.ConnectUDP
                    Case Else
                        ' An unsupported connection type ends the call silently, and the prepared
                        ' command is dropped.
                        Return
                End Select
                mConnectList.Add(oConnect)
            End If
            ' This is attached under the list lock, like AddCommand, so the supervisor scan sees
            ' the connection only with the command already queued.
            oConnect.AddCommand(oDeg)

        End SyncLock
    End Sub
#End Region


#Region "WebSocket"
    ''' <summary>
    ''' Always adds a new TCP client connection in WebSocket mode, without looking for an existing
    ''' one at the same address. Calling it twice gives two connections.
    ''' </summary>
    Public Sub WebSocketOpen(sAddr As String, iPort As Int32, oCallBlack As WebSocket.WebSocketConnectCallBlack)
        ' The connection is put into WebSocket mode before it is added, and the callback is set
        ' before it is added.
        Dim oConnect As New Connect.TCPClient.ConnectTCPClient
        With oConnect
            .IP = sAddr
            .Port = iPort
            .IsWebSocket = True
            .WebSocketCallBlack = oCallBlack
        End With

        SyncLock mConnectList
            ' The connection is only registered here. Opening it is left to the CheckConnect loop.
            mConnectList.Add(oConnect)
        End SyncLock
    End Sub
#End Region


End Class
