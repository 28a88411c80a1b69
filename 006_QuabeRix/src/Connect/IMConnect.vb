' Base for every channel: it holds the command queue mCommands, a watch list, a state value and
' timing fields. Each CheckState call advances the channel by one step through the subclass's
' ConnectChannel, SendCommand, ReadBuff and CloseChannel. A channel opens when it has queued
' commands or is watched (forced open, holding a watch key, or in WebSocket mode). It sends while
' connected, reads and checks the head command's timeout while sending, and closes when idle and
' unwatched. mCommands doubles as the lock that guards the queue in AddCommand, StopCommand,
' CheckState and the error paths. Release tears everything down and leaves the collections
' Nothing.
Imports System.IO.Ports
Imports QuabeRix.Command
Imports QuabeRix.Packet

Namespace Connect

    ''' <summary>连接通道抽象类，一个密钥通道可能对应一个并口，串口或逻辑通道</summary>
    Public MustInherit Class IMConnect

        Implements INConnect

        ''' <summary>通道缓冲区类</summary>
        Protected Class DataBuf
            Public IP As System.Net.IPEndPoint
            Public Data As Byte()
            Public Sub New(ByVal oIP As System.Net.IPEndPoint, ByVal buf As Byte())
                Me.IP = oIP : Me.Data = buf
            End Sub
            Public Sub New(ByVal buf As Byte())
                Me.Data = buf
            End Sub
        End Class

        Public MustOverride Function GetConnectType() As ConnectInfo.e_ConnectType Implements INConnect.GetConnectType
        ''' <summary>
        ''' Each subclass supplies these four steps; CheckState calls them while holding the
        ''' mCommands lock, and each step reports its outcome through mState.
        ''' </summary>
        Protected MustOverride Sub ReadBuff(ByVal oEvents As INConnectEvent)
        Protected MustOverride Sub SendCommand(ByVal oEvents As INConnectEvent)
        Protected MustOverride Sub ConnectChannel(ByVal oEvents As INConnectEvent)
        Protected MustOverride Sub CloseChannel()

        ''' <summary>
        ''' When True, CheckWatch reports the channel as watched, so it opens and stays open with no
        ''' commands queued; Release resets it.
        ''' </summary>
        Public Property IsWebSocket As Boolean = False

        ''' <summary>命令数据包过滤类</summary>
        Protected mCommandWatch As CommandWatch
        ''' <summary>设置或者获取IP</summary>
        Protected mIP As String
        ''' <summary>设置或者获取端口</summary>
        Protected mPort As Long
        ''' <summary>波特率</summary>
        Protected mBaudRete As Long
        ''' <summary>通道状态</summary>
        Protected mState As e_ConnState
        ''' <summary>是否强制连接，网络通道容易出现无法自动恢复的情况</summary>
        Protected mOpenForcibly As Boolean = False
        ''' <summary>通道地址列表</summary>
        Protected mWatchList As List(Of String)
        ''' <summary>连接通道队列[命令序列class_Command]</summary>
        Protected mCommands As New List(Of INCommand)
        ''' <summary>
        ''' MinValue means nothing has happened yet; ConnectSerialPort skips its send-interval wait
        ''' while mSendTime is MinValue.
        ''' </summary>
        Protected mReadBufTime As Date = Date.MinValue '上次读取缓冲区的时间
        Protected mSendTime As Date = Date.MinValue    '上次发送时间
        Protected mEvents As INConnectEvent = Nothing
        '连接器
        Public Sub New()
            ' Starts closed at 19200 baud, so the first CheckState with a queued command opens the
            ' channel.
            mBaudRete = 19200
            mState = e_ConnState.tConnClosed
            mWatchList = New List(Of String)
            mCommandWatch = New CommandWatch()
        End Sub

        ''' <summary>获取或者设置通道IP</summary>
        ''' <value>通道IP</value>
        ''' <returns>通道IP</returns>
        Public Property IP As String Implements INConnect.IP
            Get
                Return mIP
            End Get
            Set(ByVal value As String)
                mIP = value
            End Set
        End Property

        ''' <summary>获取或者设置通道端口</summary>
        ''' <value>通道端口</value>
        ''' <returns>通道端口</returns>
        Public Property Port As Long Implements INConnect.Port
            Get
                Return mPort
            End Get
            Set(ByVal value As Long)
                mPort = value
            End Set
        End Property

        ''' <summary>获取或者设置通道波特率</summary>
        ''' <value>通道波特率</value>
        ''' <returns>通道波特率</returns>
        Public Property BaudRate As Long Implements INConnect.BaudRate
            Get
                Return mBaudRete
            End Get
            Set(ByVal value As Long)
                mBaudRete = value
            End Set
        End Property

        ''' <summary>获取通道的监控状态</summary>
        ''' <returns>Boolean，True表示通道处于监控状态</returns>
        Public Function IsForciblyConnect() As Boolean Implements INConnect.IsForciblyConnect
            ' Returns the whole watch check, so a watch key or WebSocket mode counts too, not only
            ' the forced flag.
            Return CheckWatch()
        End Function

        ''' <summary>返回通道的命令队列的命令个数</summary>
        ''' <returns>命令队列的命令个数</returns>
        Public Function GetCommandCount() As Long Implements INConnect.GetCommandCount
            Return mCommands.Count
        End Function

        ''' <summary>获取通道的状态</summary>
        ''' <returns>通道的状态</returns>
        Public Function GetState() As e_ConnState Implements INConnect.GetState
            Return mState
        End Function

        ''' <summary>通道是否是服务器</summary>
        ''' <returns>True表示是网络通道的服务器端</returns>
        Public Overridable Function IsServer() As Boolean Implements INConnect.IsServer
            Return False
        End Function

        ''' <summary>添加一个通道命令</summary>
        ''' <param name="oCmd">INCommand</param>
        Public Sub AddCommand(ByVal oCmd As INCommand) Implements INConnect.AddCommand
            ' Only the queue change is locked. The command's equipment type is registered with the
            ' command watch afterwards, and a command without ConnInfo registers nothing.
            SyncLock mCommands
                mCommands.Add(oCmd)
            End SyncLock
            If oCmd.ConnInfo IsNot Nothing Then
                Me.mCommandWatch.AddWatchDecompile(oCmd.ConnInfo.EquptType)
            End If
        End Sub

        Public Sub AddWatchDecompile(ByVal iEquptType As ConnectInfo.e_EquptType) Implements INConnect.AddWatchDecompile
            Me.mCommandWatch.AddWatchDecompile(iEquptType)
        End Sub

        ''' <summary>终止一个命令，将命令队列中对应的命令终止</summary>
        ''' <param name="oEvents">事件通知接口</param>
        ''' <param name="oInfo">连接信息</param>
        ''' <param name="lCommandCode">命令码</param>
        Public Sub StopCommand(ByVal oEvents As INConnectEvent, ByVal oInfo As ConnectInfo, ByVal lCommandCode As Integer) Implements INConnect.StopCommand
            ' Code -1 stops everything: every command with a ConnInfo is reported with errStop and
            ' the queue is emptied.
            If lCommandCode = -1 Then
                RaiseErrEvent(oEvents, Command.INCommand.e_CommandErrCode.errStop, "Stop Command")
                Return
            End If
            SyncLock mCommands
                Dim oComm As INCommand
                Dim oInf As ConnectInfo
                ' Walks backward so RemoveAt(i) shifts only entries already visited; with three
                ' commands, removing index 2 leaves indices 0 and 1 in place for the rest of the
                ' loop.
                For i As Long = mCommands.Count - 1 To 0 Step -1
                    oComm = mCommands(i)
                    oInf = oComm.ConnInfo
                    If oInf IsNot Nothing Then
                        '相同设备、相同序列号、相同命令码的命令则终止执行
                        If oInf.EquptType = oInfo.EquptType And oInf.SN = oInfo.SN And lCommandCode = oComm.CommandCode Then
                            With oInf
                                .ErrNumber = Command.INCommand.e_CommandErrCode.errStop
                                .ErrDescription = "Stop Command"
                                ' A command that never started gets its start stamped now, so the
                                ' error carries both times.
                                If .BeginTime = Date.MinValue Then .BeginTime = Date.Now
                                .EndTime = Date.Now
                            End With
                            oEvents.RaiseConnectError(oInf, oComm.CommandCode, oComm.GetParValue())
                            '从命令队列中移除
                            oComm.Release()
                            mCommands.RemoveAt(i)
                        End If
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>检查连接超时</summary>
        Protected Overridable Sub CheckConnectTimeout()
        End Sub

        ''' <summary>检查通道工作状态</summary>
        Public Sub CheckState(ByVal oEvents As INConnectEvent) Implements INConnect.CheckState
            ' The whole step runs under the queue lock, so commands added or stopped from other
            ' threads wait until it finishes.
            SyncLock mCommands
                Select Case mState
                    Case e_ConnState.tConnClosed
                        '如果此时通道已经关闭，则要判断此时命令队列是否有命令待发，如果有则启动该通道
                        If mCommands.Count > 0 Or CheckWatch() Then
                            ConnectChannel(oEvents)
                        End If
                    Case e_ConnState.tConnConnecting
                        '如果此时通道已经连接，且命令序列为空，则关闭通道
                        If mCommands.Count = 0 And CheckWatch() = False Then
                            CloseChannel()
                        Else
                            CheckConnectTimeout()  '无命令时检查连接超时
                        End If
                    Case e_ConnState.tConnConnected
                        ' Connected: queued commands are sent one per call; with none, a watched
                        ' channel reads and an unwatched one closes.
                        mInvalidConnectCount = 0
                        If mCommands.Count > 0 Then
                            SendCommand(oEvents)
                        Else
                            If CheckWatch() Then
                                ReadBuff(oEvents)
                            Else
                                CloseChannel()
                            End If
                        End If
                    Case e_ConnState.tConnSending
                        '检查超时，如果通道处于发送命令后等待返回的状态，则要检查超时情况
                        Try
                            ' Reading first lets a reply complete the head command before its
                            ' timeout is checked.
                            ReadBuff(oEvents) '检查有无返回缓冲
                            If mCommands.Count = 0 Then
                                CloseChannel()
                            Else
                                Dim oCommand As INCommand = mCommands(0)
                                Dim bRemove As Boolean
                                ' CheckTimeout returning True means retry, so the head command is
                                ' sent again. False with bRemove set means the command is
                                ' finished, so it is dropped and the channel returns to connected.
                                If oCommand.CheckTimeout(oEvents, bRemove) Then '重试命令
                                    oCommand = Nothing
                                    SendCommand(oEvents)
                                Else
                                    '命令完成
                                    If bRemove Then
                                        oCommand.Release()
                                        mCommands.RemoveAt(0)
                                        mState = e_ConnState.tConnConnected
                                        mSendTime = Date.Now
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Any error while waiting moves to the error state, and the next call
                            ' closes the channel.
                            System.Diagnostics.Trace.TraceError("检测到发生错误，在检查命令超时的进程中，错误描述：" & vbCrLf & ex.ToString)
                            mState = e_ConnState.tConnError
                            Exit Sub
                        End Try
                    Case e_ConnState.tConnError
                        CloseChannel()
                    Case e_ConnState.tConnInvalid
                        ' An invalid channel retries the connect only while it has commands or is
                        ' watched.
                        If mCommands.Count = 0 And CheckWatch() = False Then Exit Sub '通道无效且无命令时，什么都不做
                        ConnectChannel(oEvents)
                End Select
            End SyncLock
        End Sub

        ''' <summary> 检查命令包是否需要过滤 </summary>
        ''' <param name="oComm">命令class_Command</param>
        Protected Sub CheckWatchCommand(ByVal oComm As INCommand)
            ' Runs after a command is written. cmdBeginWatch and cmdCloseWatch add and remove the
            ' device SN as a watch key, and their _Bro codes add and remove the catch-all key that
            ' CheckChannelWatchStatus matches for every SN.
            If oComm.ConnInfo Is Nothing Then Return
            If oComm.CommandCode = ConnectMain.eCommandCode.cmdBeginWatch Then    '设置监控的序列号，只取命令序列的最后一个包
                Me.AddWatch(oComm.ConnInfo.SN)
            End If
            If oComm.CommandCode = ConnectMain.eCommandCode.cmdBeginWatch_Bro Then    '为WEB客户端准备的，监控该通道的所有数据
                Me.AddWatch("cmdBeginWatch_Bro")
            End If
            If oComm.CommandCode = ConnectMain.eCommandCode.cmdCloseWatch Then        '取消监控
                Me.DeleteWatch(oComm.ConnInfo.SN)
            End If
            If oComm.CommandCode = ConnectMain.eCommandCode.cmdCloseWatch_Bro Then
                Me.DeleteWatch("cmdBeginWatch_Bro")
            End If
        End Sub

        ''' <summary>增加通道的地址</summary>
        ''' <param name="sKey">地址Key</param>
        Protected Sub AddWatch(ByVal sKey As String)
            ' BinarySearch needs sorted order, so the list is sorted first, and a negative result
            ' means absent, so each key is added once. For example [B, A] sorts to [A, B], and
            ' adding A finds index 0 and adds nothing.
            mWatchList.Sort()
            Dim i As Integer = mWatchList.BinarySearch(sKey)
            If i < 0 Then mWatchList.Add(sKey)
        End Sub

        ''' <summary>删除通道地址</summary>
        ''' <param name="sKey">地址Key</param>
        Protected Sub DeleteWatch(ByVal sKey As String)
            ' The key cmdCloseWatch_Bro empties the whole list; any other key is removed alone,
            ' and an absent key changes nothing.
            If sKey = "cmdCloseWatch_Bro" Then
                mWatchList.Clear()
            Else
                mWatchList.Remove(sKey)
            End If
        End Sub

        ''' <summary>关闭通道的强制打开的标记</summary>
        Public Sub CloseConnForcibly() Implements INConnect.CloseConnForcibly
            ' Clears the forced flag and every watch key; IsWebSocket is untouched, so a WebSocket
            ' channel still counts as watched.
            mOpenForcibly = False
            mWatchList.Clear()
        End Sub

        ''' <summary>强制打开通道时，有数据则自动分析数据</summary>
        Public Sub OpenConnForcibly() Implements INConnect.OpenConnForcibly
            Me.mOpenForcibly = True
        End Sub
        ''' <summary>检查通道的监控状态，检查通道状态对象/检查是否监控状态</summary>
        Protected Function CheckWatch() As Boolean
            ' A channel is watched when forced open, when any watch key exists, or in WebSocket
            ' mode.
            If mOpenForcibly Then Return True
            If mWatchList.Count > 0 Then Return True
            If Me.IsWebSocket Then Return True
            Return False
        End Function

        ''' <summary>发生一个错误消息的事件</summary>
        ''' <param name="oEvents">通知事件接口</param>
        ''' <param name="lErrNum">错误代码</param>
        ''' <param name="sDesc">错误描述</param>
        Protected Sub RaiseErrEvent(ByVal oEvents As INConnectEvent, ByVal lErrNum As Integer, ByVal sDesc As String)
            ' Commands without a ConnInfo are not reported. Each other one gets the same error and
            ' is reported, then the queue is emptied and every command released.
            SyncLock mCommands
                Dim oComm As INCommand
                For Each oComm In mCommands
                    If oComm.ConnInfo Is Nothing Then Continue For
                    With oComm.ConnInfo
                        .ErrNumber = lErrNum
                        .ErrDescription = sDesc
                        If .BeginTime = Date.MinValue Then .BeginTime = Date.Now
                        .EndTime = Date.Now
                    End With
                    oEvents.RaiseConnectError(oComm.ConnInfo, oComm.CommandCode, oComm.GetParValue())
                Next
            End SyncLock
            ClearCommand()
        End Sub

        ''' <summary>清除所有命令</summary>
        Protected Sub ClearCommand()
            ' Each command is released before the list is emptied.
            SyncLock mCommands
                For Each oComm As INCommand In mCommands
                    oComm.Release()
                Next
                mCommands.Clear()
            End SyncLock
        End Sub

        ''' <summary>关闭通道</summary>
        Public Overridable Sub Release() Implements INConnect.Release
            ' Order matters: the forced flag, watch keys and IsWebSocket are all cleared before
            ' CloseChannel. CheckWatch is then False, so a serial port really closes instead of
            ' staying open for watching.
            mOpenForcibly = False
            mWatchList.Clear()
            ClearCommand()
            If mReceivedThr IsNot Nothing Then
                ' The receive thread is told to stop, woken through the wait handle and joined
                ' before the handle is closed, so it is not left waiting on a closed handle.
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
            kq = Nothing
            Me.IsWebSocket = False
            CloseChannel()
            ' The collections become Nothing, so any later call that touches the queue or the
            ' watch list throws and the instance cannot be reused.
            mCommands = Nothing
            mWatchList = Nothing
            mCommandWatch = Nothing
            mEvents = Nothing
        End Sub

        '''<summary>检查通道的监控状态</summary>
        '''<param name="oInfo">连接信息</param>
        '''<returns>通道的监控状态</returns>
        Public Function CheckChannelWatchStatus(ByVal oInfo As ConnectInfo) As Boolean Implements INConnect.CheckChannelWatchStatus
            ' Forced mode matches every SN; otherwise the info's SN or the catch-all key added by
            ' cmdBeginWatch_Bro must be in the sorted watch list.
            If mOpenForcibly = True Then Return True
            mWatchList.Sort()
            Dim i As Integer = mWatchList.BinarySearch(oInfo.SN)
            If i < 0 Then
                i = mWatchList.BinarySearch("cmdBeginWatch_Bro")
                If i < 0 Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End Function

        ''' <summary>通道是否执行任务</summary>
        ''' <returns>True表示处于执行任务中</returns>
        Public Function IsRunTask() As Boolean Implements INConnect.IsRunTask
            ' Only reports the flag that BeginTask and EndTask set.
            Return mIsRunTask
        End Function

        ''' <summary>开始执行任务</summary>
        Public Sub BeginTask() Implements INConnect.BeginTask
            mIsRunTask = True
        End Sub

        ''' <summary>执行任务结束</summary>
        Public Sub EndTask() Implements INConnect.EndTask
            mIsRunTask = False
        End Sub

        Private mIsRunTask As Boolean
        ''' <summary>
        ''' Reset to 0 whenever CheckState finds the channel connected.
        ''' </summary>
        Private mInvalidConnectCount As Integer
        '信号量用于激活接收缓冲的处理线程
        Protected mReceivedThr As System.Threading.Thread
        ''' <summary>
        ''' Release sets this to wake the receive thread after raising mReceivedThrClose.
        ''' </summary>
        Protected mReceivedWaitEvent As System.Threading.EventWaitHandle
        Protected mReceivedThrClose As Boolean = False
        Protected kq As List(Of DataBuf)

    End Class

End Namespace
