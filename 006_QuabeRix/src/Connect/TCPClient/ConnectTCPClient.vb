' Keeps one outbound TCP connection for a queue of commands, with an optional WebSocket layer on
' top. ConnectChannel stores the event sink and calls BeginDNS, which takes its timeout settings
' from the head command. BeginDNS either parses a dotted IPv4 literal or resolves the host
' asynchronously, then calls ConnectServer, whose ConnectAsync completion reaches ProcessConnect.
' After a successful connect, a ReReceive/ProcessReceive loop queues each received chunk in
' mReadDataBuf and drains the queue through AnalyzeBuf once the socket has nothing more buffered.
' SendCommand sends the head command's packet with at most one send in flight, and
' IO_SendCompleted removes that command when it is finished. Failures go through SocketErr, which
' closes the socket and decides from mState and mRestartCount whether to raise an error event.
Imports System.Net
Imports System.Net.Sockets
Namespace Connect.TCPClient
''' <summary>
''' TCP客户端连接
''' </summary>
''' <remarks></remarks>
Public Class ConnectTCPClient
    Inherits IMConnect

    ''' <summary>
    ''' 远程终端
    ''' </summary>   
    Private mRemoteEndPoint As String

    ''' <summary>
    ''' 连接处理
    ''' </summary>
    Private mClient As Socket

    ''' <summary>
    ''' Used first for ConnectAsync and then for every receive on the same socket. Its UserToken
    ''' holds the socket it was issued for, and CloseSocket clears it so that late completions find
    ''' Nothing and stop.
    ''' </summary>
    Private mSocketReceiveAsync As SocketAsyncEventArgs
    ''' <summary>
    ''' Set to 8192 on the first successful connect. The buffer is reused across reconnects until
    ''' Release sets it to Nothing.
    ''' </summary>
    Private mBuffSize As Integer
    Private mReceiveBuf() As Byte

    ''' <summary>
    ''' Created on the first SendData and reused for every later send, which is why only one send
    ''' may be pending at a time.
    ''' </summary>
    Private mSocketSendAsync As SocketAsyncEventArgs
    '连接超时重连时间
    Private mConnectionTimeout As Integer = 10000
    '连接超时重连次数(默认是1)
    Private mReConnectionMax As Integer = 1

    ''' <summary>
    ''' Raised by one in each ConnectServer and reset to 0 after received data or a raised error.
    ''' Example with mReConnectionMax = 1: the first failed attempt leaves 1, which is not greater
    ''' than 1, so no error is raised; a second failure makes it 2 and the error is raised.
    ''' </summary>
    Private mRestartCount As Integer = 0
    ''' <summary>
    ''' CheckConnectTimeout measures elapsed time from this moment, which is set at the start of
    ''' each connect attempt.
    ''' </summary>
    Private mBeginConnectTime As DateTime

    ''' <summary>
    ''' Built anew by ProcessConnect for each connection while IsWebSocket is True, and dropped by
    ''' CloseSocket.
    ''' </summary>
    Private mWebSocketClient As WebSocket.WebSocketClient
    Private mWebSocketCallBlack As WebSocket.WebSocketConnectCallBlack

#Region "KEEPLIVE"
    '设备KEEPLIVE
    Private mKeepAlive As Boolean
#End Region
    ''' <summary>
    ''' 接收数据缓存,由本类AnalyzeBuf(移出命令外)进行处理先进先出
    ''' </summary>
    ''' <remarks></remarks> 
    Protected mReadDataBuf As Queue(Of Byte())

    Public Sub New()
        ' Queue of received chunks in arrival order; 50 is only the initial capacity, and the
        ' queue grows as needed.
        mReadDataBuf = New Queue(Of Byte())(50)
    End Sub

    Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
        Return ConnectInfo.e_ConnectType.OnTCPClient
    End Function
    ''' <summary>
    ''' 客户端句柄（线程句柄：目的处理动作是单线程）
    ''' 比如记录日志作为唯一标识
    ''' </summary>
    Public ReadOnly Property ClientHandle() As Int64
        Get
            ' Only valid while a socket exists, because CloseSocket sets mClient to Nothing.
            Return Me.mClient.Handle.ToInt64
        End Get
    End Property
    ''' <summary>
    ''' 远程终端
    ''' </summary>
    Public Property RemoteEndPoint() As String
        Get
            Return Me.mRemoteEndPoint
        End Get
        Set(ByVal value As String)
            Me.mRemoteEndPoint = value
        End Set
    End Property

    Public Property WebSocketCallBlack As WebSocket.WebSocketConnectCallBlack
        Get
            Return mWebSocketCallBlack
        End Get
        Set(ByVal value As WebSocket.WebSocketConnectCallBlack)
            mWebSocketCallBlack = value
        End Set
    End Property

    Private mRestart As Boolean

    ''' <summary>
    ''' The head command raises the connecting event, and its ConnInfo, if present, replaces the
    ''' default 10000 ms timeout and retry limit of 1.
    ''' </summary>
    Public Sub BeginDNS()

        If mCommands.Count > 0 Then
            Dim oINCommand As Command.INCommand
            oINCommand = mCommands(0)
            Call oINCommand.RaiseConnectingEvent(mEvents)
            If Not oINCommand.ConnInfo Is Nothing Then
                With oINCommand.ConnInfo
                    Me.mConnectionTimeout = .ConnectionTimeout
                    Me.mReConnectionMax = .ConnectionTimeoutCount
                End With
            End If
        End If
        Dim bcheckIP As Boolean = CheckIPFormat(Me.IP)
        If bcheckIP = True Then
            Dim oIP As IPAddress = System.Net.IPAddress.Parse(Me.IP)
            Me.ConnectServer(oIP)
        Else
            ' This state tells SocketErr that a failure happened during resolution, so the error
            ' is reported at once instead of counting against the retry limit.
            Me.mState = e_ConnState.tHostDNS
            System.Net.Dns.BeginGetHostEntry(Me.IP, AddressOf DNSHostCallback, Nothing)
        End If

    End Sub
    Private Function CheckIPFormat(ByVal sAddr As String) As Boolean
        Dim bBuff(3) As Byte
        Dim sList() As String
        sList = sAddr.Split("."c)
        If sList.Length = 4 Then
            Try
                Dim j As Integer
                For j = 0 To sList.Length - 1
                    bBuff(j) = Byte.Parse(sList(j))
                Next j
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function
    Private Sub DNSHostCallback(ByVal ar As System.IAsyncResult)
        ' The channel may have been closed while the lookup ran; in that case the result is
        ' ignored.
        If Me.mState = e_ConnState.tConnClosed Then Exit Sub
        Dim result As System.Net.IPHostEntry
        Try
            ' Get the host entry.  This call blocks until it is complete.
            result = System.Net.Dns.EndGetHostEntry(ar)
        Catch ex As System.Net.Sockets.SocketException
            SocketErr("域名解析失败")
            Exit Sub
        Catch ex As Exception
            SocketErr("域名解析失败")
            Exit Sub
        End Try
        If result.AddressList.Length > 0 Then
            ' Only the first resolved address is tried. The socket is created with that address's
            ' family, so an IPv6 result gives an IPv6 socket.
            Dim Adr As IPAddress = result.AddressList(0)
            Me.ConnectServer(Adr)
        Else
            SocketErr("域名解析失败")
        End If

    End Sub
    Protected Overrides Sub ConnectChannel(ByVal oEvents As INConnectEvent)
        mEvents = oEvents
        Me.BeginDNS()
    End Sub
    ''' <summary>
    ''' 连接Socket服务器
    ''' </summary>
    ''' <param name="oIP"></param>
    ''' <remarks></remarks>
    Private Sub ConnectServer(ByVal oIP As IPAddress)
        ' Any earlier socket is closed first. mSendOver is reset so that a send still pending on
        ' the old socket cannot block sending on the new one.
        Try
            If Me.mClient Is Nothing = False Then
                Me.mClient.Close()
                Me.mSendOver = True
                Me.mClient = Nothing
            End If
        Catch ex As Exception
            Me.mClient = Nothing
        End Try
        ' 建立新的Socket
        Dim oRemoteEP As New System.Net.IPEndPoint(oIP, Me.Port)
        Me.mClient = New Socket(oRemoteEP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        Me.mClient.SendBufferSize = 600000
        Me.mClient.ReceiveBufferSize = 600000
        Me.mBeginConnectTime = Now
        ' Every attempt counts toward mReConnectionMax, including the first.
        Me.mRestartCount += 1
        Me.mState = e_ConnState.tConnConnecting
        ' New args for every connect: the old ones may still be finishing the closed socket's
        ' receive, and args in use refuse ConnectAsync.
        Me.mSocketReceiveAsync = New SocketAsyncEventArgs()
        AddHandler Me.mSocketReceiveAsync.Completed, AddressOf IO_Completed
        Me.mSocketReceiveAsync.RemoteEndPoint = oRemoteEP
        ' The token ties these args to this particular socket, so that ProcessConnect and
        ' ProcessReceive act on the socket the operation was issued for.
        Me.mSocketReceiveAsync.UserToken = Me.mClient
        Me.mClient.ConnectAsync(Me.mSocketReceiveAsync)
    End Sub
                        
    ''' <summary>
    ''' Handles completions on the receive args only, dispatching connect and receive; sends
    ''' complete through IO_SendCompleted.
    ''' </summary>
    Private Sub IO_Completed(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        ' determine which type of operation just completed and call the associated handler
        Select Case e.LastOperation
            Case SocketAsyncOperation.Receive
                ProcessReceive(e)
                Exit Sub
            Case SocketAsyncOperation.Connect
                ProcessConnect(e)
                Exit Sub
            Case Else
                ' if brought here, the operation associated with this SocketEventArg
                ' was not recognized -- causing an exception
                Throw New _
                    ArgumentException("The last operation completed on the socket was not a receive or send")
        End Select
    End Sub

    ''' <summary>
    ''' On success it sets keep-alive to 3500 ms idle and 5000 ms between probes, posts the first
    ''' receive, and only then sends any WebSocket handshake, so the handshake reply finds a receive
    ''' already pending.
    ''' </summary>
    Private Sub ProcessConnect(ByVal e As SocketAsyncEventArgs)

        Dim sckLocal As Socket = TryCast(e.UserToken, Socket)
        If e.SocketError = SocketError.Success Then
            ' A success that arrives after the channel was closed is dropped without touching
            ' state.
            If sckLocal Is Nothing OrElse Me.mState = e_ConnState.tConnClosed Then Exit Sub
            Me.OpenKeepAlive(3500UI, 5000UI)
            If Me.mReceiveBuf Is Nothing Then
                mBuffSize = 8192
                ReDim mReceiveBuf(mBuffSize - 1)
            End If
            e.SetBuffer(Me.mReceiveBuf, 0, Me.mBuffSize)
            ReReceive(e, sckLocal)
            If Me.IsWebSocket = True Then
                Me.mWebSocketClient = New WebSocket.WebSocketClient(Me)
                Me.mWebSocketClient.SendHandshakePacket()
                Me.mWebSocketClient.OnOpen = Me.mWebSocketCallBlack.OnOpen
            End If
            mState = e_ConnState.tConnConnected
        ElseIf e.SocketError = SocketError.OperationAborted Then
            Exit Sub
        Else
            If sckLocal Is Nothing Then
                Exit Sub
            End If
            '如果是关闭状态，不清楚
            If Me.mState = e_ConnState.tConnClosed Then
                Exit Sub
            End If
            ' Any other connect failure goes through SocketErr and counts against the retry limit.
            SocketErr("TCP连接失败")
        End If
    End Sub
    ''' <summary>
    ''' TCP出错后的处理
    ''' </summary>
    ''' <param name="sMessage"></param>
    ''' <remarks></remarks>
    Private Sub SocketErr(ByVal sMessage As String)
        'WebSocket连接出错处理
        If Me.IsWebSocket = True Then 'WebSocket错误处理
            ' The WebSocket client and the OnError callback, which gets an "ip:port" string, hear
            ' about the error first. IsWebSocket is then cleared, so later paths treat the channel
            ' as plain TCP.
            If mWebSocketClient IsNot Nothing Then
                mWebSocketClient.SocketError(sMessage)
            End If
            If Me.mWebSocketCallBlack IsNot Nothing Then
                If Me.mWebSocketCallBlack.OnError IsNot Nothing Then
                    mWebSocketCallBlack.OnError.Invoke(String.Format("{0}:{1}", Me.IP, Me.Port), sMessage)
                End If
            End If
            Me.IsWebSocket = False
        End If
        If Not mClient Is Nothing Then
            CloseSocket()
        End If
        ' A resolution failure is final: the error event fires at once, the state becomes invalid,
        ' and the attempt count is cleared.
        If mState = e_ConnState.tHostDNS Then
            RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, sMessage)
            mState = e_ConnState.tConnInvalid
            mRestartCount = 0
            Exit Sub
        End If
        ' Below the limit no event is raised and the state stays as CloseSocket left it.
        If mRestartCount > Me.mReConnectionMax Then
            RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, sMessage)
            mState = e_ConnState.tConnInvalid
            mRestartCount = 0
        End If
    End Sub

    '服务器无响应，连接超时
    ''' <summary>
    ''' TCP超时没有收到执行完指令的返回（目前是10秒,不管执行多少指令）
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CheckConnectTimeout()
        Dim oTS As TimeSpan
        ' Example: with mConnectionTimeout = 10000 and the attempt started 12 seconds ago, dTime
        ' is 12000, which exceeds the limit, so SocketErr runs.
        oTS = Now - mBeginConnectTime
        Dim dTime = oTS.TotalMilliseconds
        If dTime > Me.mConnectionTimeout Then
            SocketErr("服务器无响应，连接超时！")
        End If
    End Sub

#Region "keeplive"
    Public Function GetKeepAlive() As Boolean
        Return mKeepAlive
    End Function
    ''' <summary>
    ''' 根据连接信息设置参数
    ''' </summary>
    ''' <param name="keepalivetime">开始首次KeepAlive探测前的TCP空闭时间	</param>
    ''' <param name="keepaliveinterval">两次KeepAlive探测间的时间间隔	</param>    
    ''' <remarks></remarks>
    Public Sub OpenKeepAlive(ByVal keepalivetime As UInt32, ByVal keepaliveinterval As UInt32)
        mKeepAlive = True
        ' Input block of three 4-byte fields for IOControlCode.KeepAliveValues: the on flag at
        ' offset 0, the idle time at offset 4, and the probe interval at offset 8, all in
        ' milliseconds.
        Dim SIO_KEEPLIVE_IN(11) As Byte
        Dim SIO_KEEPLIVE_OUT(50) As Byte
        SIO_KEEPLIVE_IN(0) = CByte(1)
        Dim CmdBuff() As Byte
        CmdBuff = ModTool.Int32ToByte(keepalivetime)
        ' The bytes from ModTool.Int32ToByte are reversed before being copied into the block.
        Array.Reverse(CmdBuff)
        Array.Copy(CmdBuff, 0, SIO_KEEPLIVE_IN, 4, 4)
        CmdBuff = ModTool.Int32ToByte(keepaliveinterval)
        Array.Reverse(CmdBuff)
        Array.Copy(CmdBuff, 0, SIO_KEEPLIVE_IN, 8, 4)
        mClient.IOControl(IOControlCode.KeepAliveValues, SIO_KEEPLIVE_IN, SIO_KEEPLIVE_OUT)
    End Sub
    ''' <summary>
    ''' 根据连接信息关闭
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseKeepAlive()
        mKeepAlive = False
        ' The same 12-byte layout is used, with the on flag left at 0 so keep-alive is switched
        ' off.
        Dim SIO_KEEPLIVE_IN(11) As Byte
        Dim SIO_KEEPLIVE_OUT(50) As Byte
        '0不开启，1开启
        SIO_KEEPLIVE_IN(0) = CByte(0)
        mClient.IOControl(IOControlCode.KeepAliveValues, SIO_KEEPLIVE_IN, SIO_KEEPLIVE_OUT)
    End Sub
#End Region

    ''' <summary>
    ''' 连接通道设置防止自动移除
    ''' </summary>
    Protected Overrides Sub CloseChannel()
        '连接通道要设置防止自动移除
        If Me.mClient Is Nothing = False Then
            ' A connected channel still under command watch (CheckWatch) stays open and is marked
            ' connected; every other case closes the socket and detaches the event sink.
            If mClient.Connected = True Then
                If Me.CheckWatch = True Then
                    mState = e_ConnState.tConnConnected
                Else
                    CloseSocket()
                    mEvents = Nothing
                    mState = e_ConnState.tConnClosed
                End If
            Else
                CloseSocket()
                mEvents = Nothing
                mState = e_ConnState.tConnClosed
            End If
        Else
            ' With no socket and the channel already closed, nothing more is done.
            If mState = e_ConnState.tConnClosed Then
                Exit Sub
            End If
            mEvents = Nothing
            mState = e_ConnState.tConnClosed
        End If
    End Sub

    Public Sub CloseWebSocket()
        Me.ClearCommand()
        Me.CloseSocket()
        ' Queued commands are dropped and the state becomes invalid rather than closed.
        Me.mState = e_ConnState.tConnInvalid
        Me.IsWebSocket = False
    End Sub

    ''' <summary>
    ''' Socket关闭后将CLIENT置空
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub CloseSocket()
        If Me.mClient Is Nothing = True Then
            Exit Sub
        End If
        ' Closing needs both the socket and the receive args. The socket is checked again inside
        ' the lock in case another thread has already closed it.
        If Me.mSocketReceiveAsync Is Nothing = True Then
            Exit Sub
        End If
        SyncLock mClient
            If mClient Is Nothing Then
                Exit Sub
            End If
            Try
                ' Shutdown happens only on a connected socket, with keep-alive turned off first.
                ' Its exceptions are ignored because the socket is closed right after anyway.
                If Me.mClient.Connected = True Then
                    Me.CloseKeepAlive()
                    mClient.Shutdown(SocketShutdown.Both)
                End If
            Catch ex As Exception
            End Try
            mClient.Close()
            mClient.Dispose()
            mClient = Nothing
            ' A receive still pending sees the cleared token and exits without raising any error.
            Me.mSocketReceiveAsync.UserToken = Nothing
            Me.mSendOver = True
            ' Chunks not yet analysed are discarded.
            Me.mReadDataBuf.Clear()
            If Not Me.mWebSocketClient Is Nothing Then
                Me.mWebSocketClient.Dispose()
            End If
            Me.mWebSocketClient = Nothing
            Me.mWebSocketCallBlack = Nothing
            Me.mState = e_ConnState.tConnClosed
        End SyncLock
    End Sub
    ''' <summary>
    ''' ReceiveAsync returns False when it completes synchronously. No Completed event fires then,
    ''' so ProcessReceive is called inline.
    ''' </summary>
    Private Sub ReReceive(ByVal e As SocketAsyncEventArgs, ByVal sck As Socket)
        If Me.mClient Is Nothing Then
            Exit Sub
        End If
        ' Every receive offers the whole buffer again.
        e.SetBuffer(0, Me.mBuffSize)
        Dim mRetCode As Boolean
        mRetCode = sck.ReceiveAsync(e)
        If mRetCode = False Then
            Me.ProcessReceive(e)
        End If
    End Sub
    Private Sub ProcessReceive(ByVal e As SocketAsyncEventArgs)
        ' A successful receive of zero bytes means the peer closed, and it falls to the final
        ' branch.
        If e.BytesTransferred > 0 And e.SocketError = SocketError.Success Then
            Dim sckLocal As Socket = TryCast(e.UserToken, Socket)
            If sckLocal Is Nothing Then
                Exit Sub
            End If
            Dim bBuf() As Byte
            ' The chunk is copied because the next receive reuses the same buffer.
            bBuf = ModExtensions.Copy(e.Buffer, 0, e.BytesTransferred)
            ' Data arriving after the WebSocket closed is dropped, and no further receive is
            ' posted.
            If Me.IsWebSocket = True Then
                If Me.mWebSocketClient IsNot Nothing Then
                    If Me.mWebSocketClient.IsClosed = True Then
                        Exit Sub
                    End If
                End If
            End If
            mReadDataBuf.Enqueue(bBuf)
            System.Threading.Thread.Sleep(1)
            If mClient Is Nothing Then
                sckLocal = Nothing
                Exit Sub
            End If
            Try
                ' While the socket still reports buffered bytes, chunks keep being queued without
                ' analysis. When nothing is left, all queued chunks are analysed in arrival order
                ' before the next receive.
                If sckLocal.Available > 0 Then
                    ReReceive(e, sckLocal)
                    Exit Sub
                Else
                    ' Receiving data counts as a working connection, so the attempt count starts
                    ' over.
                    Me.mRestartCount = 0
                    ' A failure in the analysis or an event handler must not stop the reading.
                    Try
                        Me.AnalyzeBuf(mEvents)
                    Catch ex As Exception
                        System.Diagnostics.Trace.TraceError(ex.ToString)
                    End Try
                    ReReceive(e, sckLocal)
                End If
            Catch ex As Exception
            End Try
        ElseIf e.SocketError = SocketError.OperationAborted Then
            Exit Sub
        Else
            ' Already closed locally, or the token was cleared by CloseSocket, so this is not
            ' treated as a server close.
            If mState = e_ConnState.tConnClosed OrElse e.UserToken Is Nothing Then
                Exit Sub
            End If
            If Me.IsWebSocket = True Then
                If Me.mWebSocketClient Is Nothing Then
                    Exit Sub
                End If
                ' A WebSocket the client had already closed is just torn down. Otherwise the
                ' client is told "Server Close" before teardown.
                If Me.mWebSocketClient.IsClosed = True Then
                    Me.CloseWebSocket()
                Else
                    If Not mWebSocketClient Is Nothing Then
                        Me.mWebSocketClient.CloseWebSocket("Server Close")
                    Else
                        If Me.mWebSocketCallBlack IsNot Nothing Then
                            If Me.mWebSocketCallBlack.OnError IsNot Nothing Then
                                mWebSocketCallBlack.OnError.Invoke(String.Format("{0}:{1}", Me.IP, Me.Port), "Server Close")
                            End If
                        End If
                    End If
                    Me.CloseWebSocket()
                End If
            Else
                ' On plain TCP the peer's close is reported through SocketErr like any other
                ' failure.
                SocketErr("服务器关闭连接！")
            End If
        End If

    End Sub

    Private Sub CheckWebSocketIsClose()
        If Me.IsWebSocket = True Then
            If Me.mWebSocketClient IsNot Nothing Then
                ' The WebSocket is torn down only after it is closed and no commands remain, so
                ' queued sends are not cut off.
                If Me.mWebSocketClient.IsClosed = True And Me.mCommands.Count = 0 Then
                    Me.CloseWebSocket()
                    Exit Sub
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' 把接收到的数据分析成指令数据部分
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub ReadBuff(ByVal oEvents As INConnectEvent)
        ' Parsing happens in the receive path; this step only checks whether the WebSocket should
        ' be closed.
        CheckWebSocketIsClose()
    End Sub
    ''' <summary>
    ''' 把接收到的数据分析成指令数据部分
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AnalyzeBuf(ByVal oEvents As INConnectEvent)
        If mState = e_ConnState.tConnClosed Then
            Exit Sub
        End If
        '因为用异步操作ProcessConnect、ProcessReceive可能同时进入这个地方
        Dim buf() As Byte
        ' Chunks are handled first in, first out.
        While mReadDataBuf.Count > 0
            buf = mReadDataBuf.Dequeue
            If Me.IsWebSocket = True Then
                ' Before the handshake completes, each chunk is checked as the handshake reply,
                ' and a bad reply stops analysis through SocketErr. After it completes, chunks go
                ' to the WebSocket client as frames.
                If Me.mWebSocketClient.IsConnect = True Then
                    '使用普通数据处理
                    Me.mWebSocketClient.WebServerReceive(buf, buf.Length)
                Else
                    '检查握手包
                    Dim bLoadFinish = Me.mWebSocketClient.CheckHandshakePacket(buf)
                    If bLoadFinish = False Then
                        SocketErr("WebSocket 握手失败")
                        Exit Sub
                    End If
                End If
            Else '不需要检查
                Dim oConnect As New ConnectInfo
                oConnect.ConnType = ConnectInfo.e_ConnectType.OnTCPClient
                oConnect.IP = Me.IP
                oConnect.NetPort = Me.Port
                ' Every plain TCP chunk is raised as arrived data before it is matched against a
                ' command.
                oEvents.RaiseDataArrivalEvent(oConnect, buf)
                Dim bClearCmd As Boolean
                Dim bComandBegin As Boolean
                SyncLock mCommands
                    If mCommands.Count > 0 Then
                        Dim oINCommand = mCommands(0)
                        ' The head command inspects the chunk. It reports whether its reply has
                        ' started, which restarts mSendTime, and whether it is complete, in which
                        ' case it is released and removed.
                        oINCommand.CheckReturn(buf, 0, buf.Length, oEvents, bComandBegin, bClearCmd)
                        If bComandBegin = True Then
                            '绝对时间一般是指令返回发送绝对时间
                            mSendTime = Now
                            mState = e_ConnState.tConnConnected
                        End If
                        If bClearCmd = True Then
                            oINCommand.Release()
                            mCommands.RemoveAt(0)
                            mState = e_ConnState.tConnConnected
                            mSendTime = Now
                        End If
                        oINCommand = Nothing
                    End If
                End SyncLock
                Me.mCommandWatch.SetConnectInfo(Me)
                ' Each chunk is also passed to the command watch, after command matching.
                Me.mCommandWatch.CheckIOData(oEvents, buf, 0, buf.Length)
            End If
            buf = Nothing
        End While
    End Sub

    ''' <summary>
    ''' True when no send is pending. SendData clears it, and IO_SendCompleted or SendData's catch
    ''' sets it again.
    ''' </summary>
    Private mSendOver As Boolean = True
    ''' <summary>
    ''' Records, when the packet is sent, whether the head command finishes with it.
    ''' CheckSendCommand reads it on completion.
    ''' </summary>
    Private mSendCommandOver As Boolean
    ''' <summary>
    ''' 发送数据到客户端,根据mState来判断,
    ''' 是否连接,是否有指令要发送
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SendCommand(ByVal oEvents As INConnectEvent)
        If mState = e_ConnState.tConnClosed Then
            Exit Sub
        End If
        If mCommands.Count = 0 Then
            ' With no commands left, the channel goes back to connected.
            mState = e_ConnState.tConnConnected
            Exit Sub
        End If
        ' Only one send may be in flight. mSendOver stays False until IO_SendCompleted sets it
        ' again, or SendData's catch after a failed send.
        If mSendOver = False Then
            Exit Sub
        End If

        Dim oINCommand = mCommands(0)
        Dim buf() As Byte
        buf = oINCommand.GetPacketBuf
        ' A command with no packet is removed without anything being sent.
        If buf Is Nothing Then
            '不能继续发,需要延时.
            mCommands.RemoveAt(0)
            mState = e_ConnState.tConnConnected
            Exit Sub
        End If
        ' Send and command events are raised only for plain TCP commands that carry ConnInfo.
        If Me.IsWebSocket = False Then
            Dim oConnectInfo As ConnectInfo
            oConnectInfo = oINCommand.ConnInfo
            If oConnectInfo Is Nothing = False Then
                oEvents.RaiseSendEvent(oConnectInfo, buf)
                CheckWatchCommand(oINCommand)
                oINCommand.RaiseCommandEvent(oEvents)
            End If
        End If
        oINCommand.BeginSend()
        mSendTime = Now
        mState = e_ConnState.tConnSending
        ' This must be set before SendData, because a synchronous completion runs CheckSendCommand
        ' inside SendData and reads it there.
        mSendCommandOver = oINCommand.IsCommandOver()
        Me.SendData(buf)

        buf = Nothing
    End Sub
    ''' <summary>
    ''' 外部发送数据使用(例如WebSocket)
    ''' </summary>
    ''' <param name="bData"></param>
    ''' <remarks></remarks>
    Public Sub SendData(ByVal bData As Byte())
        ' Also used by the WebSocket client, for example for the handshake packet.
        If mState = e_ConnState.tConnClosed Then
            Exit Sub
        End If
        If mSocketSendAsync Is Nothing = True Then
            mSocketSendAsync = New SocketAsyncEventArgs
            AddHandler mSocketSendAsync.Completed, AddressOf IO_SendCompleted
        End If
        '发送数据
        mSocketSendAsync.SetBuffer(bData, 0, bData.Length)
        mSocketSendAsync.UserToken = Nothing
        Try
            mSendOver = False
            ' A send that completes at once raises no Completed event, so it is finished here.
            If Not mClient.SendAsync(mSocketSendAsync) Then IO_SendCompleted(mClient, mSocketSendAsync)
        Catch ex As Exception
            ' Nothing is in flight after a failed send, so the next one may go.
            mSendOver = True
            ' Only a command send moves the channel to the error state; an external send leaves
            ' the state as it was.
            If mState = e_ConnState.tConnSending Then
                mState = e_ConnState.tConnError
            End If
        End Try
    End Sub
    Private Sub IO_SendCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        Select Case e.LastOperation
            ' CheckSendCommand runs before mSendOver is set, so the next SendCommand sees the
            ' finished command already removed.
            Case SocketAsyncOperation.Send
                CheckSendCommand()
                mSendOver = True
        End Select
    End Sub
    ''' <summary>
    ''' 超时判断中会使用
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckSendCommand()
        ' The head command is removed only if it was marked finished when its packet was sent;
        ' otherwise it stays at the head, waiting for its next packet or its reply.
        If mSendCommandOver = True Then
            If mCommands Is Nothing = False Then
                SyncLock mCommands
                    If mCommands.Count > 0 Then
                        mCommands.RemoveAt(0)
                    End If
                    mState = e_ConnState.tConnConnected
                End SyncLock
            End If
        End If
        Me.CheckWebSocketIsClose()
    End Sub

    ''' <summary>
    ''' 客户端连接关闭是否可用
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Release()
        MyBase.Release()
        Me.mSocketReceiveAsync = Nothing
        ' With the buffer set to Nothing, the next successful connect allocates a fresh 8192-byte
        ' buffer.
        Me.mReceiveBuf = Nothing
        Me.mSocketSendAsync = Nothing
        If Me.mClient Is Nothing = False Then
            mClient.Dispose()
        End If
        If Not Me.mWebSocketClient Is Nothing Then
            Me.mWebSocketClient.Dispose()
        End If
        Me.mWebSocketClient = Nothing
        Me.mWebSocketCallBlack = Nothing
    End Sub

End Class
End Namespace
