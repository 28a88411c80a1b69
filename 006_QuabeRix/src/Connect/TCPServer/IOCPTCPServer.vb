' Runs an asynchronous TCP listener on SocketAsyncEventArgs. Start binds and listens, builds the
' pools once through IniIOCP, and starts an accept chain. Each completed accept wraps the socket
' in an IOCPClient, which is reused from mClientPool or newly made, starts its receive and adds it
' to mClientList. When the connected count reaches the limit, the listener is closed and set to
' Nothing. The CheckClientOnline thread reopens it through Start once disconnects make room, turns
' queued connect and disconnect records into watch events, and drops clients that are gone or
' timed out. Dispose stops that thread before it closes the clients and clears the pools.
Imports QuabeRix.Connect.IPTracking
Imports System.ServiceModel.Channels
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net

Namespace Connect.TCPServer
    Public Class IOCPTCPServer
        Inherits IMConnect
        Implements IDisposable
        ''' <summary>
        ''' 服务器侦听状态
        ''' </summary>
        ''' <remarks></remarks>
        Private mListening As Boolean
        ''' <summary>
        ''' 最大连接数量
        ''' </summary>
        ''' <remarks></remarks>
        Private m_numConnections As Int32
        ''' <summary>
        ''' 每一个socket连接需要预留的缓存大小，通常用来发送接收
        ''' </summary>
        ''' <remarks></remarks>
        Private m_receiveBufferSize As Int32

        ''' <summary>
        ''' 缓冲管理器,内存分配器
        ''' </summary>
        ''' <remarks>在内存中分配一大块内存，供设定的多个SocketAsyncEventArgs使用，
        ''' 这样就避免了每次使用时的内存分配和垃圾回收工作。由于这块内存是一整块被预先分配的，
        ''' 所以可以被多个SocketAsyncEventArgs对象共用，但是每一个使用者只使用该内存块中的不重叠的一部分。
        ''' 当应用程序需要从总的缓冲区中分配一部分时调用：SetBuffer(Byte[],int,int),当应用程序需要释放时调用FreeBuffer()方法</remarks>
        Private m_bufferManager As BufferManager
        ''' <summary>
        ''' Set once IniIOCP has built the pools and started the check thread, so a restart through
        ''' Start does not allocate them again.
        ''' </summary>
        Private mIniICOP As Boolean
        ''' <summary>
        ''' Each connection gets two buffers of m_receiveBufferSize. For example, 100 connections
        ''' with 4096-byte buffers reserve a pool of 100 * 4096 * 2 = 819,200 bytes.
        ''' </summary>
        Const opsToPreAlloc As Int32 = 2

        ''' <summary>
        ''' The listening socket. It is set to Nothing when the connection limit is reached or an
        ''' accept fails, which is the condition CheckClientOnline uses to reopen it.
        ''' </summary>
        Private mServer As System.Net.Sockets.Socket
        ''' <summary>
        ''' 线程安全的SocketAsyncEventArgs池
        ''' </summary>
        ''' <remarks></remarks>
        Private mSocketAsyncPool As SocketAsyncEventArgsPool

        Private mClientPool As IOCPClientPool
        ''' <summary>
        ''' Changed with Interlocked: it goes up on each successful accept and down in
        ''' ClientDisconnect, which never lets it drop below zero.
        ''' </summary>
        Private m_numConnectedSockets As Integer
        ''' <summary>
        ''' Shared by accept callbacks, disconnects and the check thread. The code here locks the
        ''' list itself whenever it enumerates or changes it.
        ''' </summary>
        Private mClientList As List(Of IOCPClient)
        Private mCheckThread As Thread

        ''' <summary>
        ''' Set only by Dispose, and tells CheckClientOnline to leave its loop.
        ''' </summary>
        Private mClosed As Boolean

        Public ClientVerificationCallBlack As Func(Of IOCPClientDetils, Byte(), Int32, Boolean)

        Public ClientLogin As Action(Of QuabeRix.WebSocket.WebSocketDetils)

        Public Const ServerLogMessage As Integer = 60000


        Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
            Return ConnectInfo.e_ConnectType.OnIOCPTCPServer
        End Function
        Public Overrides Function IsServer() As Boolean
            Return True
        End Function

        Public Function IsListen() As Boolean
            Return mListening
        End Function

        Public Function GetReceiveBufferSize() As Integer
            Return m_receiveBufferSize
        End Function
        ''' <summary>
        ''' The base-class channel hooks stay empty because this server drives its own I/O through
        ''' the accept chain and the clients.
        ''' </summary>
        Protected Overrides Sub ReadBuff(oEvents As INConnectEvent)

        End Sub
        Protected Overrides Sub SendCommand(oEvents As INConnectEvent)

        End Sub
        Protected Overrides Sub ConnectChannel(oEvents As INConnectEvent)

        End Sub
        Protected Overrides Sub CloseChannel()

        End Sub

        ''' <summary>
        ''' The expected numbers of connections the server will have at one time. 
        ''' The receiveBufferSize is the number of bytes to allocate buffer space for. 
        ''' This value should be large enough to maintain adequate performance. However it should not be overly large and it should not exceed 64K bytes. 
        ''' When an async receive is used, the specified number (receiveBufferSize) of permanent bytes is pinned in memory.
        ''' </summary>
        ''' <param name="numConnections">The maximum number of connections the sample is designed to handle simultaneously</param>
        ''' <param name="receiveBufferSize">buffer size to use for each socket I/O operation </param>
        ''' <remarks></remarks>
        Public Sub New(ByVal numConnections As Int32, ByVal receiveBufferSize As Int32)
            ' Nothing is allocated here. IniIOCP builds the pools on the first Start whose bind
            ' succeeds.
            Me.mOpenForcibly = True
            Me.m_numConnectedSockets = 0
            Me.m_numConnections = numConnections
            Me.m_receiveBufferSize = receiveBufferSize
            mIniICOP = False
        End Sub

        Private Sub IniIOCP()
            ' Runs once. The buffer pool holds receiveBufferSize times connections times
            ' opsToPreAlloc bytes, and receiveBufferSize is the largest single buffer it hands
            ' out.
            If mIniICOP Then Return
            '分配缓冲区管理器，一块能重新分配的保留内存
            Me.m_bufferManager = BufferManager.CreateBufferManager(Me.m_receiveBufferSize * Me.m_numConnections * opsToPreAlloc, Me.m_receiveBufferSize)


            ' Holds up to two argument objects per connection, matching the size of the buffer
            ' pool.
            Me.mSocketAsyncPool = New SocketAsyncEventArgsPool(Me.m_numConnections * opsToPreAlloc)

            Me.mClientPool = New IOCPClientPool(m_numConnections)

            Me.mClientList = New List(Of IOCPClient)(m_numConnections)

            ' Connect and disconnect records waiting for the check thread, with room reserved for
            ' ten per connection.
            mEventLog = New List(Of ServerLog)(m_numConnections * 10)
            ' The pool is filled on a worker task, so Start can return before it is full.
            ' GetSocketAsyncEventArgs creates objects on demand in the meantime.
            Task.Factory.StartNew(AddressOf Ini)
            ' The check thread starts only here and runs until Dispose sets mClosed.
            mCheckThread = New Threading.Thread(AddressOf CheckClientOnline)
            mCheckThread.Start()
            mIniICOP = True
        End Sub


        Private Sub Ini()
            Dim oArg As System.Net.Sockets.SocketAsyncEventArgs
            ' Creates connections × 2 argument objects, each with its own buffer taken from the
            ' buffer manager.
            For i As Int32 = 0 To Me.m_numConnections * opsToPreAlloc - 1
                oArg = GetNewSocketAsyncEventArgs()
                ' 将该accept放到圆池子里面，该对象可以在异步accept完成后使用
                Me.mSocketAsyncPool.Push(oArg)
            Next
        End Sub
        Private Function GetNewSocketAsyncEventArgs() As System.Net.Sockets.SocketAsyncEventArgs
            ' TakeBuffer can return a larger array, but only the first m_receiveBufferSize bytes
            ' are exposed to the socket.
            Dim oArg As System.Net.Sockets.SocketAsyncEventArgs = New System.Net.Sockets.SocketAsyncEventArgs()
            ' 分配保留的缓存空间
            oArg.SetBuffer(Me.m_bufferManager.TakeBuffer(Me.m_receiveBufferSize), 0, Me.m_receiveBufferSize)
            Return oArg
        End Function
        Private Sub Start()
            ' Reopens listening with the endpoint, backlog and event sink saved by the last public
            ' Start call. The check thread uses it after the listener was dropped.
            Start(mEvents, Me.mLocalEndPoint, Me.mWaitAcceptCount)
        End Sub

        Private mLocalEndPoint As System.Net.IPEndPoint
        Private mWaitAcceptCount As Integer

        Public Function Start(oEvents As INConnectEvent, localEndPoint As System.Net.IPEndPoint, iWaitAcceptCount As Integer) As Boolean
            ' Returns False if the server is already listening or the bind fails. Otherwise it
            ' keeps the settings so later restarts reuse them.
            If mListening Then Return False
            mLocalEndPoint = localEndPoint
            mWaitAcceptCount = iWaitAcceptCount
            mEvents = oEvents
            mPort = localEndPoint.Port
            ' 创建侦听套接字
            Me.mServer = New Socket(localEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            Try
                Me.mServer.Bind(localEndPoint)
            Catch ex As Exception
                ' A failed bind closes the new socket and leaves mListening False, so the check
                ' thread will not retry.
                mServer.Close()
                Return False
            End Try
            '一定要先IniIOCP
            IniIOCP()

            ' The pools must exist before Listen and the first accept, because ProcessAccept and
            ' the clients draw from them.
            Me.mServer.Listen(iWaitAcceptCount)
            ' Nothing makes StartAccept create one argument object with the completion handler.
            ' Every later accept reuses that same object.
            StartAccept(Nothing)
            mListening = True
            Return True
        End Function

        ''' <summary>
        ''' 开始接受客户端异步连接
        ''' </summary>
        ''' <param name="acceptEventArg"></param>
        ''' <remarks></remarks>
        Private Sub StartAccept(ByVal acceptEventArg As System.Net.Sockets.SocketAsyncEventArgs)
            If acceptEventArg Is Nothing Then
                acceptEventArg = New System.Net.Sockets.SocketAsyncEventArgs()
                AddHandler acceptEventArg.Completed, AddressOf AcceptEventArg_Completed
            Else
                '重新使用SocketAsyncEventArg对象时，属性并不是都恢复到默认值了(此时的属性还是上一次Socket连接的对象)，有时有必要重新设置这些值
                If mClientPool.Count() > 0 Then
                    ' A pooled client offers its socket as AcceptSocket and travels as UserToken,
                    ' so ProcessAccept reuses the client instead of creating one.
                    Dim oClient As IOCPClient = mClientPool.Pop()
                    acceptEventArg.AcceptSocket = oClient.Client
                    acceptEventArg.UserToken = oClient
                Else
                    '要点：当mClientPool.Count()为0时，参数acceptEventArg的AcceptSocket、UserToken属性此时并没有被赋值。
                    ' 所以在后续接受socket连接成功之后，会新建客户端对象，并保存对应的accept.AcceptSocket对象。
                    acceptEventArg.AcceptSocket = Nothing
                    acceptEventArg.UserToken = Nothing
                End If
            End If
            ' If the listener was dropped in the meantime, the argument object is disposed and any
            ' borrowed client goes back to the pool.
            If mServer Is Nothing Then Me.CloseAcceptAsync(acceptEventArg) : Return
            Dim willRaiseEvent As Boolean
            Try
                ' AcceptAsync returns False when it completed synchronously. Completed is then not
                ' raised, so ProcessAccept is called directly.
                willRaiseEvent = Me.mServer.AcceptAsync(acceptEventArg)
                If (Not willRaiseEvent) Then
                    Me.ProcessAccept(acceptEventArg)
                End If
            Catch ex As Exception
                ' Any accept failure drops the listener. Because mListening stays True,
                ' CheckClientOnline can reopen it later.
                Me.CloseAcceptAsync(acceptEventArg)
                If Me.mServer IsNot Nothing Then
                    Me.mServer.Close()
                    Me.mServer = Nothing
                End If
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Returns a borrowed client to the pool before disposing. ByRef lets it clear the caller's
        ''' variable as well.
        ''' </summary>
        Private Sub CloseAcceptAsync(ByRef e As System.Net.Sockets.SocketAsyncEventArgs)
            If e.UserToken IsNot Nothing Then
                Me.mClientPool.Push(DirectCast(e.UserToken, IOCPClient))
                e.UserToken = Nothing
            End If
            e.Dispose()
            e = Nothing
            Return
        End Sub

        Private Sub AcceptEventArg_Completed(ByVal sender As Object, ByVal e As System.Net.Sockets.SocketAsyncEventArgs)
            Me.ProcessAccept(e)
        End Sub

        ''' <summary>
        ''' 处理tcp客户端的connect，并将对应的通信socket绑定到SocketAsyncEvent上，
        ''' 如果超过服务的处理能力则挂起，交由后续的线程逐个的检查并处理
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ProcessAccept(ByVal e As System.Net.Sockets.SocketAsyncEventArgs)
            Select Case e.SocketError
                Case SocketError.Success
                    '累加已连接的socket数量
                    Interlocked.Increment(Me.m_numConnectedSockets)
                    '获取对应的OtrNetCode对象
                    Dim oOtrNetCode As IOCPClient = TryCast(e.UserToken, IOCPClient)
                    ' An empty UserToken means the client pool was empty when the accept began, so
                    ' a new client is built around the accepted socket.
                    If oOtrNetCode Is Nothing Then
                        oOtrNetCode = New IOCPClient(Me)
                        oOtrNetCode.Client = e.AcceptSocket
                    End If
                    '开始异步接收socket数据
                    oOtrNetCode.Ini()
                    ' Set before receiving starts, so a handshake arriving at once is read as one.
                    oOtrNetCode.IsWebSocket = IsWebSocket
                    oOtrNetCode.BeginReceive()

                    SyncLock mClientList
                        Me.mClientList.Add(oOtrNetCode)
                    End SyncLock
                    '已连接socket计数小于最大接受负荷，则继续监听(调用异步接受方法），否则待空闲的时候再继续
                    If Me.m_numConnectedSockets < Me.m_numConnections Then
                        ' The same argument object is handed straight back for the next accept.
                        Me.StartAccept(e)
                    Else
                        ' At the limit, the accept object is dropped and the listener is closed
                        ' and set to Nothing. For example, with a limit of 2 the second accept
                        ' closes it; after one disconnect the count is 1, below 2, and the check
                        ' thread calls Start again.
                        If e.UserToken IsNot Nothing Then
                            e.UserToken = Nothing
                        End If
                        e.Dispose()
                        e = Nothing

                        Me.mServer.Close()
                        Me.mServer.Dispose()
                        Me.mServer = Nothing
                        Return
                    End If
                ' Closing the listener completes a pending accept with OperationAborted. The
                ' object is then released and no new accept is started.
                Case SocketError.OperationAborted
                    Me.CloseAcceptAsync(e)
                Case SocketError.InvalidArgument
                    Me.StartAccept(e)
                ' Other errors drop the listener in the same way as a failed AcceptAsync.
                Case Else
                    Me.CloseAcceptAsync(e)
                    If Me.mServer IsNot Nothing Then
                        Me.mServer.Close()
                        Me.mServer = Nothing
                    End If
            End Select
        End Sub
        Protected Friend Sub SocketAsyncPoolPush(ByVal e As SocketAsyncEventArgs)
            mSocketAsyncPool.Push(e)
        End Sub

        Protected Friend Function GetSocketAsyncEventArgs() As SocketAsyncEventArgs
            ' When the pool is empty, for instance while Ini is still filling it, a new object
            ' with a fresh buffer is returned instead of waiting.
            If mSocketAsyncPool.Count() = 0 Then
                Return GetNewSocketAsyncEventArgs()
            Else
                Return mSocketAsyncPool.Pop()
            End If
        End Function

        Protected Friend Function GetEventINF() As INConnectEvent
            Return mEvents
        End Function

        Private mEventLog As List(Of ServerLog)
        ''' <summary>
        ''' Only queues the record. The check thread raises the actual event, so the event sink is
        ''' not called from the I/O thread that reports the connect.
        ''' </summary>
        Protected Friend Sub AddClientConnectEvent(ByVal client As IOCPClient)
            SyncLock mEventLog
                mEventLog.Add(New ServerLog(client, ServerLog.ServerLogType.ClientConnect))
            End SyncLock
        End Sub

        Protected Friend Sub ClientDisconnect(ByVal client As IOCPClient)
            Dim iCount As Integer
            ' Compare-and-swap loop: it decrements only if no other thread changed the count in
            ' between, and it returns at zero. In that zero case the client is neither pooled nor
            ' removed from the list.
            Do
                iCount = Me.m_numConnectedSockets
                If iCount = 0 Then Return
            Loop While System.Threading.Interlocked.CompareExchange(Me.m_numConnectedSockets, iCount - 1, iCount) <> iCount
            Me.mClientPool.Push(client)
            ' 释放超时的连接数量，为新客户的连接做准备，否则mClientPool中将永远无法Pop到空闲的对象，也就无法再接入新的客户端
            SyncLock mClientList
                Me.mClientList.Remove(client)
            End SyncLock
            SyncLock mEventLog
                mEventLog.Add(New ServerLog(client, ServerLog.ServerLogType.ClientDisconnect))
            End SyncLock
        End Sub
        Public Sub CloseAllClient()
            If m_numConnectedSockets > 0 Then CloseClientAll()
        End Sub
        Private Sub CloseClientAll()
            If Me.m_numConnectedSockets = 0 Then Return
            SyncLock mClientList
                For Each oClient As IOCPClient In mClientList
                    oClient.ClientDisconnect()
                Next
            End SyncLock
        End Sub
        Public Sub CloseServer()
            ' mListening is cleared first so that the check thread does not reopen the listener
            ' after it is closed.
            mListening = False
            CloseAllClient()
            If mServer IsNot Nothing Then mServer.Close()
            mServer = Nothing
        End Sub

        Public Function SearchClient(oInfo As ConnectInfo) As INConnect
            SyncLock mClientList
                For Each oClient As IOCPClient In mClientList
                    ' Matches on the socket handle that SendEvent places in
                    ' ConnectInfo.ClientHandle, and returns Nothing when no client matches.
                    If oClient.Client.Handle.ToInt64 = oInfo.ClientHandle Then Return oClient
                Next
            End SyncLock
            Return Nothing
        End Function
        Public Function GetClientList() As List(Of IOCPClient)
            ' Returns the live list, not a copy, and the accept and check threads keep changing
            ' it.
            Return mClientList
        End Function
        Public Function GetClientCount() As Integer
            If mClientList Is Nothing Then Return 0
            Return mClientList.Count
        End Function

        Public Function GetServerStatus() As String
            Dim sInfo As String = "目前已接入客户端数量：{0}， mClientList.Count = {1}, " & vbCrLf & "mClientPool.Count = {2} ,mSocketAsyncPool.Count = {3}"
            sInfo = String.Format(sInfo, Me.m_numConnectedSockets, Me.mClientList.Count, Me.mClientPool.Count(), Me.mSocketAsyncPool.Count())
            Return sInfo
        End Function
        Public Function GetServerStatusByObj() As Object
            Return New With {.ClientTotal = Me.m_numConnectedSockets, .ClientListTotal = Me.mClientList.Count, .ClientPoolTotal = Me.mClientPool.Count(), .SocketAsyncPoolTotal = Me.mSocketAsyncPool.Count()}
        End Function

        Private Sub CheckClientOnline()
            Dim iEvent As Integer
            While (True)
                If mClosed Then Return
                ' Drains the queued records into watch events with codes 37 for connect and 36 for
                ' disconnect, then clears them. This all happens under the lock so a concurrent
                ' Add is not lost.
                SyncLock mEventLog
                    For Each oLog As ServerLog In mEventLog
                        If oLog.LogType = ServerLog.ServerLogType.ClientConnect Then
                            iEvent = 37
                        Else
                            iEvent = 36
                        End If

                        SendEvent(oLog.Client, iEvent)
                    Next
                    mEventLog.Clear()
                End SyncLock

                SyncLock mClientList
                    For Each oClient As IOCPClient In mClientList
                        ' Clients not marked as connected are skipped. A dropped socket or a
                        ' timeout disconnects the client; otherwise CheckState runs with the
                        ' server's event sink.
                        If Not oClient.IsConnect Then Continue For
                        If Not oClient.Client.Connected Then
                            oClient.ClientDisconnect()
                            Continue For
                        End If
                        If oClient.IsTimeout Then
                            oClient.ClientDisconnect()
                            Continue For
                        End If
                        oClient.CheckState(mEvents)
                    Next
                    ' Reopens listening when the listener is gone, the server should still listen
                    ' and there is room. mListening is cleared first because Start refuses to run
                    ' while it is True.
                    If mServer Is Nothing And mListening And Me.m_numConnectedSockets < Me.m_numConnections And Not mClosed Then
                        mListening = False
                        Me.Start()
                    End If
                End SyncLock
                If mClosed Then Return
                ' Pauses 15 ms between passes, and checks mClosed on both sides of the pause so
                ' Dispose's Join does not wait a full pass.
                Thread.Sleep(15)
                If mClosed Then Return
            End While
        End Sub

        ''' <summary>
        ''' Uses the details captured when the record was queued, so the handle, serial and address
        ''' are those of that moment even if the client object has since gone back to the pool.
        ''' </summary>
        Private Sub SendEvent(ByVal oIP As IOCPClientDetils, ByVal iCode As Integer)
            If mEvents Is Nothing Then Return
            Dim info As New ConnectInfo
            info.ConnType = ConnectInfo.e_ConnectType.OnIOCPClient
            info.ClientHandle = oIP.ClientHandle
            info.SN = oIP.SN
            info.IP = oIP.IP
            mEvents.RaiseWatchEvent(info, iCode, Nothing)
        End Sub

        Public Overrides Sub Release()
            MyBase.Release()
            Me.Dispose()
        End Sub

        Private disposedValue As Boolean ' 检测冗余的调用

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    mListening = False
                    mClosed = True
                    ' mClosed is set and the thread joined before the clients are closed, so the
                    ' thread is neither enumerating the list nor restarting the listener during
                    ' teardown.
                    If mCheckThread IsNot Nothing Then mCheckThread.Join()
                    If mServer IsNot Nothing Then
                        mServer.Close()
                        mServer.Dispose()
                        mServer = Nothing
                    End If
                    ClientVerificationCallBlack = Nothing
                    ClientLogin = Nothing
                End If
                ' Client sockets are closed and released whether or not disposing is True.
                If mClientList IsNot Nothing Then
                    SyncLock mClientList
                        For Each item As IOCPClient In mClientList
                            item.Closeing()
                            item.Client.Close()
                            item.Client.Dispose()
                            item.Release()
                        Next
                        mClientList.Clear()
                    End SyncLock
                End If
                System.Threading.Thread.Sleep(50)
                ' mSocketAsyncPool is only set in IniIOCP together with the client pool and the
                ' buffer manager, so its presence means all three exist.
                If mSocketAsyncPool IsNot Nothing Then
                    mSocketAsyncPool.Clear()
                    mClientPool.Clear()
                    m_bufferManager.Clear()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Visual Basic 添加此代码是为了正确实现可处置模式。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' 不要更改此代码。请将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
            Dispose(True)
        End Sub

        ''' <summary>
        ''' A copy of a client's handle, serial and remote address taken at construction, which
        ''' stays readable after the client is closed or reused.
        ''' </summary>
        Public Class IOCPClientDetils
            Public ClientHandle As Int64
            Public SN As String
            Public IP As String
            Public UserObj As Object
            Public ReceiveCallBlack As Action(Of IOCPClientDetils, Byte(), Int32)
            Public Sub New(ByVal sck As IOCPClient)
                With sck
                    ClientHandle = .Client.Handle.ToInt64()
                    SN = .ClientSN
                    IP = .RemoteEndPoint
                End With
            End Sub
        End Class

        ''' <summary>
        ''' A queued connect or disconnect record holding a details copy and the local time it was
        ''' made.
        ''' </summary>
        Public Class ServerLog
            Public Client As IOCPClientDetils
            Public LogDate As Date
            Public LogType As ServerLogType
            Public Enum ServerLogType
                ClientConnect
                ClientDisconnect
            End Enum
            Public RemoteEndPoint As String
            Public Sub New(ByVal sck As IOCPClient, ByVal iType As ServerLogType)
                Client = New IOCPClientDetils(sck)
                LogDate = Now
                LogType = iType
            End Sub
        End Class
    End Class
End Namespace
