Imports System.Net.Sockets
Imports QuabeRix.Command
Imports QuabeRix.WebSocket

Namespace Connect.TCPServer
''' <summary>
''' 异步IOCP服务器连接的客户端
''' </summary>
Public Class IOCPClient
    Inherits IMConnect

    ''' <summary>
    ''' The owning server supplies pooled SocketAsyncEventArgs, the buffer size, the callbacks and
    ''' the event interface. Release sets it to Nothing.
    ''' </summary>
    Private mServer As IOCPTCPServer

    Private mClient As Socket
    ''' <summary>
    ''' Socket handle captured in Ini and used to tag watcher data in CheckReadBuf. Release resets
    ''' it to 0.
    ''' </summary>
    Public ClientHandle As Int64
    Private mRemoteEndPoint As String
    Private mRemoteIPEnd As System.Net.IPEndPoint
    ''' <summary>
    ''' These three flags track the connection's life. Connected sets only mIsConnect, Closeing sets
    ''' only mIsCloseing, and ProcessDisconnect later sets mIsDisconnect. CloseClientSocket and
    ''' ClientDisconnect read them so a disconnect starts only once.
    ''' </summary>
    Private mIsCloseing As Boolean
    Private mIsConnect As Boolean
    Private mIsDisconnect As Boolean
    ''' <summary>
    ''' Set in Ini and refreshed by verified data in ProcessReceive. IsTimeout measures idle time
    ''' from it.
    ''' </summary>
    Private mReceiveTime As Date
    Private mReceiveBufferSize As Integer
    Private mClientSN As String
    ''' <summary>
    ''' Stays False until the handshake, the verification callback or the default 16-byte serial
    ''' check succeeds. It decides which branch ProcessReceive takes.
    ''' </summary>
    Private mIsVerification As Boolean
    Private ClientDetils As IOCPTCPServer.IOCPClientDetils
    ''' <summary>
    ''' Collects bytes across back-to-back receives until the socket has nothing more available,
    ''' then becomes one array. It starts with room for twice the receive buffer.
    ''' </summary>
    Private mReceiveBufList As List(Of Byte)

    Public Sub New(ByVal oServer As IOCPTCPServer)
        Me.mServer = oServer
        mReceiveBufferSize = mServer.GetReceiveBufferSize
        mReceiveBufList = New List(Of Byte)(mReceiveBufferSize * 2)
    End Sub
    Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
        Return ConnectInfo.e_ConnectType.OnIOCPClient
    End Function
    ''' <summary>
    ''' Call after Client is assigned and before BeginReceive. It caches the endpoint and handle and
    ''' resets all per-connection state, so a pooled object can serve a new socket.
    ''' </summary>
    Public Sub Ini()
        mRemoteEndPoint = Client.RemoteEndPoint.ToString
        mRemoteIPEnd = Client.RemoteEndPoint
        ClientHandle = Client.Handle.ToInt64
        ClientDetils = New IOCPTCPServer.IOCPClientDetils(Me)
        mIsCloseing = False
        mIsConnect = False
        mIsDisconnect = False
        mReceiveTime = Now
        mIsVerification = False
        mClientSN = String.Empty

        mState = e_ConnState.tConnConnected
        IsWebSocket = False
        ' Any WebSocket session left over from the previous connection on this object is disposed.
        If mWebSocketServer IsNot Nothing Then mWebSocketServer.Dispose()
        mWebSocketServer = Nothing
        mCommandWatch.Clear()
    End Sub
    Public ReadOnly Property Detils As IOCPTCPServer.IOCPClientDetils
        Get
            Return ClientDetils
        End Get
    End Property
    Public Property Client As Socket
        Get
            Return mClient
        End Get
        Set(value As Socket)
            mClient = value
        End Set
    End Property
    Public ReadOnly Property RemoteEndPoint As String
        Get
            Return mRemoteEndPoint
        End Get
    End Property
    Public ReadOnly Property ReceiveBufferSize As Integer
        Get
            Return mReceiveBufferSize
        End Get
    End Property
    Public ReadOnly Property ClientEndPoint As System.Net.IPEndPoint
        Get
            Return mRemoteIPEnd
        End Get
    End Property
    Public ReadOnly Property ClientSN As String
        Get
            Return mClientSN
        End Get
    End Property
    ''' <summary>
    '''  读处理
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ReadBuff(ByVal oEvents As INConnectEvent)
        CheckWebSocketIsClose()
    End Sub
    Protected Overrides Sub ConnectChannel(ByVal oEvents As INConnectEvent)
    End Sub
    ''' <summary>
    ''' 关闭信道
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CloseChannel()
    End Sub
    ''' <summary>
    ''' 10秒没有发过任何信息则为超时
    ''' </summary>
    ''' <returns></returns>
    Public Function IsTimeout() As Boolean
        ' An unverified client idle for 11 s gives True. A verified client with a serial gives
        ' False at 100 s and True at 121 s. A verified client with an empty serial never times
        ' out.
        Dim iDiff = Now - mReceiveTime
        Dim iSec = iDiff.TotalSeconds
        If mIsVerification = False Then
            Return iSec > 10
        Else
            If String.IsNullOrEmpty(mClientSN) = False Then '验证信息
                Return iSec > 120
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' 客户端否正在关闭进程中
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsCloseing() As Boolean
        Return mIsCloseing
    End Function
    ''' <summary>
    ''' 客户端否已断开
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsDisconnect() As Boolean
        Return mIsDisconnect
    End Function
    ''' <summary>
    ''' 客户端否已连接
    ''' </summary>
    ''' <returns></returns>
    Public Function IsConnect() As Boolean
        Return mIsConnect
    End Function
    ''' <summary>
    ''' 设置状态为关闭中
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Closeing()
        ' Marks the client as closing and sets the base state to closed. ClientDisconnect checks
        ' mIsCloseing so it starts a disconnect only once.
        Me.mIsConnect = False
        Me.mIsCloseing = True
        Me.mIsDisconnect = False

        mState = e_ConnState.tConnClosed
    End Sub
    ''' <summary>
    ''' Called from BeginReceive when the first receive is posted.
    ''' </summary>
    Public Sub Connected()

        Me.mIsConnect = True
        Me.mIsCloseing = False
        Me.mIsDisconnect = False
    End Sub

    ''' <summary>
    ''' Completion handler attached to every SocketAsyncEventArgs this client takes from the server.
    ''' It dispatches on the operation that finished.
    ''' </summary>
    Private Sub IO_Completed(sender As Object, e As SocketAsyncEventArgs)

        Select Case e.LastOperation
            Case SocketAsyncOperation.Receive
                ProcessReceive(e)


            ' A send whose UserToken is set is the short echo from ProcessReceive; the same args
            ' then post the next receive. Sends from SendData carry Nothing and go back to the
            ' pool.
            Case SocketAsyncOperation.Send
                '发送数据完毕

                If e.UserToken Is Nothing Then
                    '通知移除事件
                    CheckWebSocketIsClose()
                    RemoveAsyncEvent(e)
                    Return
                End If

                ReReceive(e)

            Case SocketAsyncOperation.Disconnect
                ProcessDisconnect(e)

            Case Else

                ' Any other operation on these args, such as Accept or Connect, throws.
                Throw New ArgumentException("The last operation completed on the socket was not a receive or send")
        End Select
    End Sub
    ''' <summary>
    ''' 通知回收异步事件
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RemoveAsyncEvent(ByVal e As SocketAsyncEventArgs)
        ' The handler must be detached before pooling, or the next user of these args would also
        ' call this client's IO_Completed. The handler is added again each time args are taken.
        RemoveHandler e.Completed, AddressOf IO_Completed
        e.UserToken = Nothing
        If mServer IsNot Nothing Then
            mServer.SocketAsyncPoolPush(e) '释放异步IO到对象缓冲池
        Else
            ' After Release there is no server, so the args are disposed instead of pooled.
            e.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' 开始接收数据处理数据
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub BeginReceive()
        '服务器异步接收数据
        Dim mAsyncReceive = mServer.GetSocketAsyncEventArgs
        ' The handler is attached before the receive is posted, so a completion cannot be missed.
        AddHandler mAsyncReceive.Completed, AddressOf IO_Completed
        Me.Connected()

        mAsyncReceive.UserToken = Me
        ' ReceiveAsync returns False when it finished synchronously. Completed is then not raised,
        ' so the result is processed inline.
        Dim IsReceiveAsyncIO As Boolean = Client.ReceiveAsync(mAsyncReceive) '投递异步接收请求,有数据可以读取才继续执行

        If Not IsReceiveAsyncIO Then
            '有可能同时出现数据
            ProcessReceive(mAsyncReceive)
        End If
    End Sub
    ''' <summary>
    ''' Created on the first unverified packet when IsWebSocket is set. It is disposed on
    ''' disconnect, in Ini and in Release.
    ''' </summary>
    Private mWebSocketServer As WebSocketServer = Nothing
    ''' <summary>
    ''' 接收并处理数据完成
    ''' </summary>
    ''' <param name="e">数据完成事件参数</param>
    ''' <remarks></remarks>
    Private Sub ProcessReceive(ByVal e As SocketAsyncEventArgs)
        ' Zero bytes with Success means the peer closed gracefully. That case and any socket error
        ' both go to CloseClientSocket.
        If e.BytesTransferred > 0 And e.SocketError = SocketError.Success Then
            '成功读取到数据
            Dim mIOCPClient As IOCPClient = e.UserToken

            ' When the WebSocket session is closed, the args are returned without posting another
            ' receive, which ends the receive chain for this client.
            If Me.IsWebSocket AndAlso mWebSocketServer IsNot Nothing Then
                If mWebSocketServer.IsClose Then
                    '关闭状态,客户端已释放命令
                    RemoveAsyncEvent(e)
                    Return
                End If

            End If
            Dim mReceiveBuf() As Byte = e.Buffer '读取缓冲区
            Dim iRet As Integer
            ' Only the bytes actually transferred are appended, because e.Buffer is reused by the
            ' next receive.
            mReceiveBufList.AddRange(mReceiveBuf.Copy(0, e.BytesTransferred))
            '缓冲,等待接收完成
            System.Threading.Thread.Sleep(2)
            ' The short sleep lets the rest of a burst arrive so it joins one array. If more data
            ' is still available, another receive is posted and processing waits for it.
            If mClient.Available > 0 Then
                '还有数据,继续接收
                ReReceive(e) '继续读取数据
                Return
            Else
                ' iRet is the total assembled length. For example, receives of 1024 and 300 bytes
                ' become one array with iRet = 1324.
                iRet = mReceiveBufList.Count
                mReceiveBuf = mReceiveBufList.ToArray
                mReceiveBufList.Clear()
            End If


            ' An unverified packet goes first to the WebSocket handshake, then to the server's
            ' verification callback, else to the default serial check. Each branch ends by posting
            ' another receive.
            If Me.mIsVerification = False Then
                '未验证
                If Me.IsWebSocket Then

                    If mWebSocketServer Is Nothing Then
                        mWebSocketServer = New WebSocketServer(Me)
                        mWebSocketServer.OnClientLogin = mServer.ClientLogin
                    End If
                    Dim strResponse As String = String.Empty
                    ' When the handshake succeeds, the reply is sent and the client is marked
                    ' verified. This branch returns before the connect notification below.
                    If mWebSocketServer.CheckHandshakePacket(mReceiveBuf, strResponse) Then
                        '连接验证成功
                        mWebSocketServer.SendHandshakePacket(strResponse)
                        Me.mIsVerification = True
                        ReReceive(e)

                        Return
                    End If
                End If

                If mServer.ClientVerificationCallBlack IsNot Nothing Then
                    ' The server's callback decides from the raw packet. On success the SN it
                    ' leaves in Detils becomes the client serial.
                    mIsVerification = mServer.ClientVerificationCallBlack.Invoke(Me.ClientDetils, mReceiveBuf, iRet)
                    If mIsVerification Then
                        mClientSN = Me.ClientDetils.SN
                    End If

                Else

                    '默认  16进制20 - 7A 
                    If (mReceiveBuf(0) >= &H20 And mReceiveBuf(0) <= &H7A) And iRet = 16 Then
                        '信息二次验证
                        Dim strSN As String = System.Text.Encoding.ASCII.GetString(mReceiveBuf)
                        ' The default check passed: exactly 16 bytes whose first byte is between
                        ' 0x20 and 0x7A, and the whole packet read as ASCII becomes the serial. A
                        ' 15- or 17-byte packet leaves the client unverified.
                        If mIOCPClient.mClientSN <> strSN Then
                            mIOCPClient.mClientSN = strSN
                        End If
                        mIsVerification = True
                    End If
                End If

                ' Once verified, the client's IP and port are copied to the base properties and
                ' the server is told a client connected.
                If mIsVerification Then

                    Me.IP = mIOCPClient.ClientEndPoint.Address.ToString
                    Me.Port = mIOCPClient.ClientEndPoint.Port

                    mServer.AddClientConnectEvent(mIOCPClient)

                End If
                ' An unverified packet does not close the connection. The client keeps receiving
                ' until IsTimeout passes 10 seconds.
                ReReceive(e) '继续读取数据

            Else
                If Me.mIsVerification Then

                    '处理数据
                    If Me.IsWebSocket AndAlso mWebSocketServer IsNot Nothing Then
                        If mWebSocketServer.IsClose Then
                            '关闭状态,客户端已释放命令
                            Return
                        End If
                        ' An open WebSocket session takes all the data itself, so command handling
                        ' below is skipped and the idle timer is not refreshed.
                        If mWebSocketServer.IsConnect Then
                            mWebSocketServer.WebServerReceive(mReceiveBuf, iRet)
                            ReReceive(e)
                            Return
                        End If
                    End If
                    mIOCPClient.mReceiveTime = Now
                    '接收处理数据
                    If iRet >= 3 Then

                        ' Packets of 3 bytes or more go to the per-client receive callback if one
                        ' is set, otherwise to the pending-command matcher.
                        If ClientDetils.ReceiveCallBlack IsNot Nothing Then
                            ClientDetils.ReceiveCallBlack.Invoke(ClientDetils, mReceiveBuf, iRet)
                        Else
                            Me.CheckReadBuf(mReceiveBuf, iRet)
                        End If
                    End If

                    If iRet < 3 Then '缓冲区不足,继续读取数据

                        ' For packets under 3 bytes, the first iRet bytes of the receive buffer
                        ' are sent back on these args. UserToken still holds the client, so
                        ' IO_Completed posts the next receive once the send finishes.
                        e.SetBuffer(0, iRet)
                        Dim IsSendAsyncIO As Boolean = mIOCPClient.Client.SendAsync(e) '服务器异步发送数据处理
                        If Not IsSendAsyncIO Then
                            '回应完毕，继续处理接收新的数据
                            ReReceive(e) '继续读取数据
                        End If
                    Else
                        ReReceive(e) '继续读取数据
                    End If
                Else
                    '继续读取数据
                    ReReceive(e) '继续读取数据
                End If

            End If

        Else
            CloseClientSocket(e) '关闭客户端异常

        End If
    End Sub
    ''' <summary>
    ''' 继续接收数据 
    ''' </summary>
    ''' <param name="e">数据接收完成事件参数</param>
    ''' <remarks></remarks>
    Private Sub ReReceive(ByVal e As SocketAsyncEventArgs)
        Dim mIOCPClient As IOCPClient = e.UserToken
        ' Restores the full buffer length, which an echo send may have cut to a few bytes.
        e.SetBuffer(0, mReceiveBufferSize)
        '服务器异步接收数据处理
        Dim IsReceiveAsyncIO As Boolean = mIOCPClient.Client.ReceiveAsync(e)
        If Not IsReceiveAsyncIO Then
            '有可能同时出现数据
            ProcessReceive(e)
        End If
    End Sub
    ''' <summary>
    ''' Offers the data to the oldest queued command. CheckReturn's ByRef flags say whether a reply
    ''' started, which refreshes the send time, or whether the command finished, which releases and
    ''' dequeues it.
    ''' </summary>
    Private Sub CheckReadBuf(ByVal b() As Byte, ByVal iBufLen As Integer)
        Dim bReleaseCmd As Boolean
        Dim bBeginSend As Boolean
        SyncLock mCommands
            If mCommands.Count > 0 Then
                Dim mCommand = Me.mCommands.Item(0)

                mCommand.CheckReturn(b, 0, iBufLen, mServer.GetEventINF, bBeginSend, bReleaseCmd)

                If bBeginSend Then
                    '回应其它指令接收数据
                    mSendTime = Date.Now
                    mState = e_ConnState.tConnConnected
                End If
                If bReleaseCmd Then
                    '收到结束,自动清除
                    mCommand.Release()
                    mCommands.RemoveAt(0)
                    mState = e_ConnState.tConnConnected
                    mSendTime = Date.Now
                End If
                mCommand = Nothing
            End If
        End SyncLock


        ' The shared watcher is given this client and handle before it sees the data. It sees
        ' every packet, whether or not a command matched.
        mCommandWatch.SetConnectInfo(Me, ClientHandle) '监视器
        mCommandWatch.CheckIOData(mServer.GetEventINF, b, 0, iBufLen)
    End Sub

    ''' <summary>
    ''' 服务器发送命令
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub SendCommand(ByVal oEvents As INConnectEvent)
        ' Sends only the oldest queued command, and only while connected. A command with no packet
        ' is dropped.
        If mIsConnect = False Then Return
        If mCommands.Count = 0 Then Return
        Dim mCommand As INCommand = mCommands.Item(0)

        Dim b As Byte() = mCommand.GetPacketBuf

        If b Is Nothing Then
            '错误命令
            mCommands.RemoveAt(0)
            Return
        End If
        SendData(b)
        b = Nothing

        ' BeginSend and the send time mark the start of waiting for the reply that CheckReadBuf
        ' matches.
        mCommand.BeginSend()

        mSendTime = Date.Now
        mState = e_ConnState.tConnSending

        Try
            ' Without an events object the command is dequeued at once and the state returns to
            ' connected.
            If oEvents Is Nothing Then
                '管道端没有提供事件引发器.通常于错误.
                mCommands.RemoveAt(0)
                mState = e_ConnState.tConnConnected
                Return
            End If
            mCommand.RaiseCommandEvent(oEvents)
        Catch ex As Exception

        End Try


        ' A command that is not over stays at the head of the queue until CheckReadBuf releases
        ' it.
        If mCommand.IsCommandOver Then
            mCommand = Nothing
            mCommands.RemoveAt(0)
            mState = e_ConnState.tConnConnected
        Else

            mCommand = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Copies the data into a pooled args buffer. UserToken Nothing marks a one-off send that
    ''' IO_Completed returns to the pool instead of chaining a receive.
    ''' </summary>
    Public Sub SendData(ByVal bData() As Byte)
        Dim sendAsync As SocketAsyncEventArgs = mServer.GetSocketAsyncEventArgs
        AddHandler sendAsync.Completed, AddressOf IO_Completed
        Dim mBuf As Byte() = sendAsync.Buffer
        ' For example, a 4096-byte pooled buffer and a 6000-byte packet get a new 6000-byte array,
        ' and the pooled args keep that larger buffer.
        If mBuf.Length < bData.Length Then
            mBuf = New Byte(bData.Length - 1) {}
            sendAsync.SetBuffer(mBuf, 0, bData.Length)
        End If
        Array.Copy(bData, mBuf, bData.Length)
        sendAsync.SetBuffer(0, bData.Length)
        sendAsync.UserToken = Nothing
        Dim flag As Boolean = mClient.SendAsync(sendAsync) '服务器异步发送数据处理
        If Not flag Then
            '回应完毕，继续处理接收新的数据
            CheckWebSocketIsClose()
            RemoveAsyncEvent(sendAsync)

        End If
    End Sub

    ''' <summary>
    ''' Disconnects a WebSocket client only once its session is closed and no commands are queued.
    ''' It runs after sends and from ReadBuff.
    ''' </summary>
    Private Sub CheckWebSocketIsClose()
        If Me.IsWebSocket Then
            If mWebSocketServer IsNot Nothing Then
                If mWebSocketServer.IsClose And mCommands.Count = 0 Then
                    '关闭状态,没有命令
                    Me.ClientDisconnect()
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' 关闭客户端Socket
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CloseClientSocket(ByVal e As SocketAsyncEventArgs)

        ' Tells an open WebSocket peer it is closing. If the client is already closing or
        ' disconnected, the args are simply returned.
        SyncLock e
            Dim mIOCPClient As IOCPClient = e.UserToken

            If Me.IsWebSocket Then
                If mWebSocketServer IsNot Nothing Then
                    If mWebSocketServer.IsClose = False Then

                        mWebSocketServer.CloseWebSocket("客户端已关闭") '发送关闭信息
                    End If
                End If
            End If

            If mIOCPClient.IsCloseing Then
                '客户端已回应，可以安全地断开连接
                RemoveAsyncEvent(e)
                Return
            End If

            If mIOCPClient.IsDisconnect Then
                '客户端已断开,不需要做多次的断开
                RemoveAsyncEvent(e)
                Return
            End If


            ' When ClientDisconnect starts a disconnect it reuses these args, and they come back
            ' through ProcessDisconnect. False means a disconnect was already under way, so they
            ' are returned here.
            If ClientDisconnect(mIOCPClient, e) = False Then
                '释放
                RemoveAsyncEvent(e)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' 客户端断开
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClientDisconnect()
        ' Clears commands for WebSocket clients and disconnects on new pooled args. It then resets
        ' the WebSocket flag and verification.
        If Me.IsWebSocket Then
            Me.ClearCommand() '清除命令
        End If
        Me.ClientDisconnect(Me, Nothing)
        Me.IsWebSocket = False
        mIsVerification = False '设置为未验证

    End Sub
    ''' <summary>
    ''' 断开客户端Socket
    ''' </summary>
    ''' <param name="oClient"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Function ClientDisconnect(ByVal oClient As IOCPClient, ByVal e As SocketAsyncEventArgs) As Boolean

        ' Checking IsCloseing under the lock runs the disconnect once per connection. Later calls
        ' return False.
        SyncLock oClient
            If oClient.IsCloseing = False Then
                '未关闭过
                oClient.Closeing()

                Dim mDisconnectSaea As SocketAsyncEventArgs = e
                If mDisconnectSaea Is Nothing Then
                    mDisconnectSaea = mServer.GetSocketAsyncEventArgs '从对象缓冲池中获取空闲异步IO (不可以用iOCP.SaeaPool.Pop,因为有可能被暂停,要及时返回)
                    AddHandler mDisconnectSaea.Completed, AddressOf IO_Completed
                End If


                ' DisconnectReuseSocket is set so the socket can be reused once the disconnect
                ' completes.
                mDisconnectSaea.DisconnectReuseSocket = True
                mDisconnectSaea.UserToken = oClient
                Try
                    ' If Shutdown throws, the socket is treated as already gone and the disconnect
                    ' finishes inline.
                    oClient.Client.Shutdown(SocketShutdown.Both)
                Catch ex As SocketException
                    ProcessDisconnect(mDisconnectSaea)
                    Return True
                End Try

                Dim willRaiseEvent As Boolean = oClient.Client.DisconnectAsync(mDisconnectSaea)


                ' A synchronous completion raises no Completed event, so the disconnect finishes
                ' inline.
                If Not willRaiseEvent Then
                    ProcessDisconnect(mDisconnectSaea)
                End If
            Else

                Return False
            End If

        End SyncLock
        Return True
    End Function
    ''' <summary>
    ''' 客户端已完全断开
    ''' </summary>
    ''' <param name="e">断开事件参数</param>
    ''' <remarks></remarks>
    Private Sub ProcessDisconnect(ByVal e As SocketAsyncEventArgs)

        ' Every disconnect path ends here. It marks the client disconnected, tells the server,
        ' returns the args, drops the WebSocket and raises a TCP "Closed" error.
        Dim mIOCPClient As IOCPClient = e.UserToken

        mIOCPClient.mIsDisconnect = True
        mServer.ClientDisconnect(mIOCPClient) '客户端已断开

        RemoveAsyncEvent(e)
        If Me.IsWebSocket Then

            Me.ClearCommand() '清除命令
        End If

        If mWebSocketServer IsNot Nothing Then
            mWebSocketServer.Dispose()
        End If
        mWebSocketServer = Nothing
        RaiseErrEvent(mServer.GetEventINF, Command.INCommand.e_CommandErrCode.errTCPErr, "Closed")
    End Sub
    ''' <summary>
    ''' Disposes the socket and clears the references. The flags are left in the closed and
    ''' disconnected state.
    ''' </summary>
    Public Overrides Sub Release()
        MyBase.Release()
        mServer = Nothing
        If Client IsNot Nothing Then
            Client.Dispose()
        End If
        ClientHandle = 0
        mRemoteIPEnd = Nothing
        mIsCloseing = True
        mIsConnect = False
        mIsDisconnect = True
        ClientDetils = Nothing
        mReceiveBufList = Nothing
        If mWebSocketServer IsNot Nothing Then
            mWebSocketServer.Dispose()
        End If
        mWebSocketServer = Nothing
    End Sub
End Class
End Namespace
