' Base class for connection channels. It owns the pending-command queue, the watch list and the
' channel state, and CheckState is the polling step that moves a channel through its states by
' calling the subclass's ConnectChannel, SendCommand, ReadBuff and CloseChannel. AddCommand
' appends commands, which are handled head-first. A channel stays open while commands are queued
' or CheckWatch reports watches, a forced-open flag or WebSocket use, and is closed otherwise. The
' error helpers stamp each queued command's ConnectInfo, raise ConnectError through the supplied
' INConnectEvent and empty the queue. Most queue access locks mCommands itself, and CheckState
' holds that lock for its whole step.
Imports System.Threading
Imports System.Net
Imports CardIdentification.Command

Namespace Connect
''' <summary>
''' 连接通道类
''' </summary>
''' <remarks></remarks>
Public MustInherit Class IMConnect
    Implements INConnect

#Region "连接通道属性"
    ''' <summary>
    ''' 监控类
    ''' </summary>
    ''' <remarks></remarks>
    Protected mCommandWatch As CommandWatch
    ''' <summary>
    ''' IP
    ''' </summary>
    ''' <remarks></remarks>
    Protected mIP As String
    ''' <summary>
    ''' 端口
    ''' </summary>
    ''' <remarks></remarks>
    Protected mPort As Long
    ''' <summary>
    ''' 波特率
    ''' </summary>
    ''' <remarks></remarks>
    Protected mBaudRete As Long = 19200

    ''' <summary>
    ''' 通道连接状态
    ''' </summary>
    ''' <remarks></remarks>
    Protected mState As e_ConnState

    ''' <summary>
    ''' 强制连接，不管有没有查询，都保持连接状态
    ''' </summary>
    ''' <remarks></remarks>
    Protected mOpenForcibly As Boolean = False

    ''' <summary>
    ''' 查询设备列表
    ''' </summary>
    ''' <remarks></remarks>
    Protected mWatchList As List(Of String)


    ''' <summary>
    ''' 待发送的命令列表
    ''' </summary>
    ''' <remarks></remarks>
    Protected mCommands As List(Of INCommand) = New List(Of INCommand)

    ''' <summary>
    ''' 最后一次读取缓冲的时间
    ''' </summary>
    ''' <remarks></remarks>
    Protected mReadBufTime As Date = Date.MinValue
    ''' <summary>
    ''' 最后一次发送命令的时间
    ''' </summary>
    ''' <remarks></remarks>
    Protected mSendTime As Date = Date.MinValue

    ''' <summary>
    ''' 事件
    ''' </summary>
    ''' <remarks></remarks>
    Protected mEvents As INConnectEvent
#End Region


    ''' <summary>
    ''' When True, CheckWatch reports a reason to stay open, so the channel is kept open with an
    ''' empty queue and no watched devices.
    ''' </summary>
    Private _IsWebSocket As Boolean

    ''' <summary>
    ''' 获取或设置，是否为WebSoket访问。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsWebSocket As Boolean
        Get
            Return _IsWebSocket
        End Get
        Set(ByVal value As Boolean)
            _IsWebSocket = value
        End Set
    End Property


    ''' <summary>
    ''' 获取连接通道类型
    ''' </summary>
    ''' <returns>连接通道：ConnectInfo.e_ConnectType</returns>
    ''' <remarks>FC989M的命令将会有两个考虑端口，Socket连接通道和COM连接通道</remarks>
    Public MustOverride Function GetConnectType() As ConnectInfo.e_ConnectType Implements INConnect.GetConnectType
    ''' <summary>
    ''' 读取缓冲
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected MustOverride Sub ReadBuff(ByVal oEvents As INConnectEvent)
    ''' <summary>
    ''' 发送命令
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected MustOverride Sub SendCommand(ByVal oEvents As INConnectEvent)
    ''' <summary>
    ''' 建立连接通道
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected MustOverride Sub ConnectChannel(ByVal oEvents As INConnectEvent)
    ''' <summary>
    ''' 关闭连接通道
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub CloseChannel()


    ''' <summary>
    ''' Starts closed with an empty watch list. mCommands comes from its field initializer, which
    ''' runs before this body.
    ''' </summary>
    Public Sub New()
        mState = e_ConnState.tConnClosed
        mWatchList = New List(Of String)
        mCommandWatch = New CommandWatch
    End Sub

    ''' <summary>
    ''' 获取或设置，IP地址
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IP As String Implements INConnect.IP
        Get
            Return mIP
        End Get
        Set(ByVal value As String)
            mIP = value
        End Set
    End Property

    ''' <summary>
    ''' 获取或设置，端口
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Port As Long Implements INConnect.Port
        Get
            Return mPort
        End Get
        Set(ByVal value As Long)
            mPort = value
        End Set
    End Property

    ''' <summary>
    ''' 获取或设置，波特率
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BaudRate As Long Implements INConnect.BaudRate
        Get
            Return mBaudRete
        End Get
        Set(ByVal value As Long)
            mBaudRete = value
        End Set
    End Property

    ''' <summary>
    ''' 获取是否保持强制连接状态
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsForciblyConnect() As Boolean Implements INConnect.IsForciblyConnect
        ' Covers any reason to stay open that CheckWatch reports, including watched devices and
        ' WebSocket use, not only OpenConnForcibly.
        Return CheckWatch()
    End Function

    ''' <summary>
    ''' 获取待发送的命令个数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>命令个数</remarks>
    Public Function GetCommandCount() As Long Implements INConnect.GetCommandCount
        ' Read without taking the queue lock.
        Return mCommands.Count
    End Function

    ''' <summary>
    ''' 获取当前连接状态
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetState() As e_ConnState Implements INConnect.GetState
        Return mState
    End Function

    ''' <summary>
    ''' 获取是否为服务器通道类型
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function IsServer() As Boolean Implements INConnect.IsServer
        Return False
    End Function


    ''' <summary>
    ''' 添加一个待发送命令
    ''' </summary>
    ''' <param name="oCmd"></param>
    ''' <remarks></remarks>
    Public Sub AddCommand(ByVal oCmd As INCommand) Implements INConnect.AddCommand
        ' Appending under the lock keeps it from interleaving with CheckState, which holds the
        ' same lock while it sends and dequeues.
        SyncLock mCommands
            mCommands.Add(oCmd)
        End SyncLock
        ' Registers the command's device type with the watch checker. A command without
        ' ConnectInfo skips this step.
        If oCmd.ConnInfo IsNot Nothing Then
            Me.mCommandWatch.AddWatchDecompile(oCmd.ConnInfo.EquptType)
        End If
    End Sub

    ''' <summary>
    ''' 添加一个需要查询设备
    ''' </summary>
    ''' <param name="iEquptType"></param>
    ''' <remarks></remarks>
    Public Sub AddWatchDecompile(iEquptType As ConnectInfo.e_EquptType) Implements INConnect.AddWatchDecompile
        mCommandWatch.AddWatchDecompile(iEquptType)
    End Sub

    '用于停止指定通道的设备信息的命令
    ''' <summary>
    ''' 停止设备所执行的指定命令
    ''' </summary>
    ''' <param name="oEvents">事件绑定复合类 INConnectEvent</param>
    ''' <param name="oInfo">设备信息</param>
    ''' <param name="lCommandCode">命令码</param>
    ''' <remarks></remarks>
    Public Sub StopCommand(ByVal oEvents As INConnectEvent _
                                , ByVal oInfo As ConnectInfo _
                                , ByVal lCommandCode As Integer) Implements INConnect.StopCommand
        Dim iCount As Long
        Dim i As Long

        'Stop命令，等待命令码-1
        If lCommandCode = -1 Then
            '停止所有命令
            RaiseErrEvent(oEvents, -101, "Stop Command")

            ' RaiseErrEvent reports -101 to every queued command and empties the whole queue,
            ' whatever oInfo holds.
            Exit Sub
        End If

        Dim oComm As INCommand
        Dim oCommInfo As ConnectInfo
        With Me
            SyncLock .mCommands
                ' Walking from the end lets RemoveAt(i) drop matches without shifting indices not
                ' yet visited. Example: with matches at 0 and 2 of three commands, 2 is removed
                ' first, then 0.
                iCount = .mCommands.Count - 1
                For i = iCount To 0 Step -1
                    oComm = .mCommands(i)
                    oCommInfo = oComm.ConnInfo
                    If oCommInfo IsNot Nothing Then
                        ' Matches only when device type, SN and command code are all equal.
                        ' Commands without ConnectInfo are never stopped by this loop.
                        If oCommInfo.EquptType = oInfo.EquptType And oCommInfo.SN = oInfo.SN And lCommandCode = oComm.CommandCode Then
                            With oCommInfo
                                .ErrNumber = -101
                                .ErrDescription = "Stop Command"
                                ' BeginTime is filled only if the command never started, so a
                                ' stopped command still carries both times.
                                If (.BeginTime = Date.MinValue) Then .BeginTime = Date.Now
                                .EndTime = Date.Now
                            End With
                            oEvents.RaiseConnectError(oCommInfo, oComm.CommandCode, oComm.GetParValue())
                            oComm.Release()
                            .mCommands.RemoveAt(i)
                        End If
                    End If
                Next

            End SyncLock
        End With
    End Sub


    ''' <summary>
    ''' Called from CheckState while the state is tConnConnecting. The base version does nothing.
    ''' </summary>
    Protected Overridable Sub CheckConnectTimeout()
    End Sub

    ''' <summary>
    ''' 检查连接状态
    ''' </summary>
    ''' <param name="oEvents">事件绑定复合类 INConnectEvent</param>
    ''' <remarks></remarks>
    Public Sub CheckState(ByVal oEvents As INConnectEvent) Implements INConnect.CheckState
        Dim oComm As INCommand
        Dim bCurCommRemove As Boolean

        With Me
            SyncLock mCommands

                Select Case mState
                    Case e_ConnState.tConnClosed '连接关闭
                        ' A closed channel reconnects only when there is work: a queued command or
                        ' a reason from CheckWatch.
                        If mCommands.Count > 0 Or CheckWatch() Then
                            ConnectChannel(oEvents)
                        End If
                    Case e_ConnState.tConnConnecting '正在连接
                        If mCommands.Count = 0 And Not CheckWatch() Then
                            CloseChannel()
                        Else
                            CheckConnectTimeout()
                        End If
                    Case e_ConnState.tConnConnected '已连接
                        ' Reset on every pass in the connected state.
                        mInvalidConnectCount = 0

                        ' Queued commands come first. Reads happen in this state only when the
                        ' queue is empty and a watch reason exists.
                        If mCommands.Count > 0 Then
                            SendCommand(oEvents)
                        Else
                            If CheckWatch() Then
                                ReadBuff(oEvents)
                            Else
                                CloseChannel()
                            End If
                        End If

                    Case e_ConnState.tConnSending '发送命令中
                        Try
                            ' Reading first lets a reply that just arrived complete the head
                            ' command before its timeout is checked.
                            ReadBuff(oEvents)


                            If mCommands.Count = 0 Then
                                CloseChannel()
                            Else
                                oComm = mCommands(0)
                                bCurCommRemove = False

                                ' A True result sends the head command again. False with
                                ' bCurCommRemove set means the command gave up, so it is released
                                ' and dequeued and the channel goes back to connected.
                                If oComm.CheckTimeout(oEvents, bCurCommRemove) Then
                                    SendCommand(oEvents)
                                Else
                                    If bCurCommRemove Then
                                        oComm.Release()
                                        .mCommands.RemoveAt(0)
                                        mState = e_ConnState.tConnConnected
                                        mSendTime = Date.Now
                                    End If
                                End If
                            End If


                        Catch ex As Exception
                            ' An exception here is written to the trace output and is not
                            ' rethrown. The channel is marked in error, so the next pass closes it.
                            System.Diagnostics.Trace.TraceError("检测到发生错误，在检查命令超时的进程中，错误描述：" & vbCrLf & ex.ToString)
                            mState = e_ConnState.tConnError
                        End Try
                    ' The next pass after an error calls CloseChannel, and what follows depends on
                    ' the subclass close.
                    Case e_ConnState.tConnError '连接发生错误
                        CloseChannel()
                    ' Retries the connection only when there is work, in the same way as a closed
                    ' channel.
                    Case e_ConnState.tConnInvalid
                        'IP端口格式不对
                        If mCommands.Count = 0 And Not CheckWatch() Then
                        Else
                            ConnectChannel(oEvents)
                        End If
                End Select
            End SyncLock
        End With
    End Sub

    ''' <summary>
    ''' 检查命令是否具有设备信息，如果有，会自动进行设备连接状态操作
    ''' </summary>
    ''' <param name="oComm">建命令</param>
    ''' <remarks></remarks>
    Protected Sub CheckWatchCommand(ByVal oComm As INCommand)
        ' cmdBeginWatch and cmdCloseWatch add and remove the device SN as a watch, and their _Bro
        ' codes add and remove the broadcast key. Any other code leaves the list unchanged.
        If oComm.ConnInfo IsNot Nothing Then
            If oComm.CommandCode = ConnectMain.eCommandCode.cmdBeginWatch Then
                AddWatch(oComm.ConnInfo.SN)
            End If

            If oComm.CommandCode = ConnectMain.eCommandCode.cmdBeginWatch_Bro Then
                AddWatch("cmdBeginWatch_Bro")
            End If

            If oComm.CommandCode = ConnectMain.eCommandCode.cmdCloseWatch Then
                DeleteWatch(oComm.ConnInfo.SN)
            End If

            If oComm.CommandCode = ConnectMain.eCommandCode.cmdCloseWatch_Bro Then
                DeleteWatch("cmdBeginWatch_Bro")
            End If
        End If
    End Sub
    ''' <summary>
    ''' 添加一个需要查询的设备信息
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <remarks></remarks>
    Protected Sub AddWatch(ByVal sKey As String)
        ' BinarySearch needs a sorted list, and Add appends at the end, so the list is sorted
        ' first. A negative result means the key is absent, so no duplicate is added. Example:
        ' with {"A","C"}, key "B" searches negative and is appended.
        mWatchList.Sort()
        If mWatchList.BinarySearch(sKey) < 0 Then
            mWatchList.Add(sKey)
        End If
    End Sub
    ''' <summary>
    ''' 删除一个需要查询的设备信息
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <remarks></remarks>
    Protected Sub DeleteWatch(ByVal sKey As String)
        ' This literal key clears every watch at once. Any other key removes its first exact
        ' match, and an absent key leaves the list unchanged.
        If sKey = "cmdCloseWatch_Bro" Then
            mWatchList.Clear()
            Exit Sub
        End If

        mWatchList.Remove(sKey)
    End Sub
    ''' <summary>
    ''' 强制关闭连接
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseConnForcibly() Implements INConnect.CloseConnForcibly
        ' Watches are cleared as well, so CheckWatch turns False unless IsWebSocket is set, and
        ' the next idle pass closes the channel.
        mOpenForcibly = False
        mWatchList.Clear()
    End Sub

    ''' <summary>
    ''' 强制打开连接
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenConnForcibly() Implements INConnect.OpenConnForcibly
        mOpenForcibly = True
    End Sub

    ''' <summary>
    ''' 检查是否有查询设备
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CheckWatch() As Boolean
        ' Checks in order the forced flag, then any watch key, then WebSocket use. Any one of them
        ' keeps the channel alive.
        If mOpenForcibly Then
            Return True
        Else
            If mWatchList.Count > 0 Then
                Return True
            Else
                If Me.IsWebSocket Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' 触发连接发生错误事件
    ''' </summary>
    ''' <param name="oEvents">事件绑定复合类 INConnectEvent</param>
    ''' <param name="lErrNum">错误代码</param>
    ''' <param name="sDesc">错误描述</param>
    ''' <remarks></remarks>
    Protected Sub RaiseErrEvent(ByVal oEvents As INConnectEvent _
                                    , ByVal lErrNum As Integer _
                                    , ByVal sDesc As String)

        Dim oInfo As ConnectInfo

        With Me

            SyncLock .mCommands

                ' Each queued command with a ConnectInfo gets the code, text and times, then a
                ' ConnectError event. After that the whole queue is released and cleared,
                ' including commands without ConnectInfo.
                For Each oComm As INCommand In .mCommands
                    oInfo = oComm.ConnInfo
                    If oInfo IsNot Nothing Then
                        With oInfo
                            .ErrNumber = lErrNum
                            .ErrDescription = sDesc
                            If (.BeginTime = Date.MinValue) Then .BeginTime = Date.Now
                            .EndTime = Date.Now
                        End With
                        oEvents.RaiseConnectError(oComm.ConnInfo, oComm.CommandCode, oComm.GetParValue())
                    End If
                Next
            End SyncLock
        End With

        ClearCommand()
    End Sub


    ''' <summary>
    ''' 释放命令列表
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub ClearCommand()
        With Me
            SyncLock .mCommands
                ' Release runs on each command before the list is emptied.
                For Each oComm As INCommand In .mCommands
                    oComm.Release()
                Next
                .mCommands.Clear()
            End SyncLock
        End With
    End Sub

    ''' <summary>
    ''' 释放
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Release() Implements INConnect.Release
        ' Watches, commands and the WebSocket flag are cleared before CloseChannel, so CheckWatch
        ' is False when the subclass closes. The fields are set to Nothing only after the close.
        mOpenForcibly = False
        mWatchList.Clear()
        ClearCommand()
        ' The receiver thread is told to stop and its wait handle is set to wake it. Join then
        ' blocks until the thread exits, and only after that is the handle closed.
        If mReceivedThr IsNot Nothing Then
            mReceivedThrClose = True
            If mReceivedWaitEvent IsNot Nothing Then
                mReceivedWaitEvent.Set()
            End If
            mReceivedThr.Join()
            mReceivedThr = Nothing
            If mReceivedWaitEvent IsNot Nothing Then
                mReceivedWaitEvent.Close()
                mReceivedWaitEvent = Nothing
            End If
        End If
        mReadDataBuf = Nothing
        Me.IsWebSocket = False
        CloseChannel()
        mCommands = Nothing
        mWatchList = Nothing
        mCommandWatch = Nothing
        mEvents = Nothing

    End Sub
    ''' <summary>
    ''' 获取指定通道信息对象通道的查询状态
    ''' </summary>
    ''' <param name="oInfo">通道信息</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckChannelWatchStatus(ByVal oInfo As ConnectInfo) As Boolean Implements INConnect.CheckChannelWatchStatus
        ' Returns True when the channel is forced open, when the info's SN is watched, or when the
        ' broadcast key is present. Unlike CheckWatch, it ignores IsWebSocket.
        If Me.mOpenForcibly Then
            Return True
        Else
            mWatchList.Sort()

            If mWatchList.BinarySearch(oInfo.SN) < 0 Then
                If mWatchList.BinarySearch("cmdBeginWatch_Bro") < 0 Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Pairs received bytes with the sender's endpoint. The one-argument constructor leaves IP as
    ''' Nothing.
    ''' </summary>
    Protected Class DataBuf
        Public IP As IPEndPoint
        Public Data As Byte()
        Public Sub New(oIP As System.Net.IPEndPoint, buf() As Byte)
            IP = oIP
            Data = buf
        End Sub

        Public Sub New(buf() As Byte)
            Data = buf
        End Sub
    End Class

#Region "SerialPort Data UDP Receive"
    ''' <summary>
    ''' Receiver thread state for subclasses. Release sets mReceivedThrClose, signals the wait
    ''' handle and joins the thread.
    ''' </summary>
    Protected mReceivedThr As Thread
    Protected mReceivedWaitEvent As EventWaitHandle
    Protected mReceivedThrClose As Boolean = False

    Protected mReadDataBuf As List(Of DataBuf)
#End Region


    ''' <summary>
    ''' The base class runs no task: IsRunTask returns False, and BeginTask and EndTask do nothing.
    ''' </summary>
    Public Function IsRunTask() As Boolean Implements INConnect.IsRunTask
        Return False
    End Function
    Public Sub BeginTask() Implements INConnect.BeginTask
    End Sub
    Public Sub EndTask() Implements INConnect.EndTask
    End Sub

#Region "User Defined Parameter"
    ''' <summary>
    ''' CheckState resets it to 0 on each pass in the connected state.
    ''' </summary>
    Private mInvalidConnectCount As Integer
#End Region
End Class

End Namespace
