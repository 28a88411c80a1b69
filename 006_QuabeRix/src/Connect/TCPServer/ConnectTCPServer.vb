Imports System.Net
Imports System.Net.Sockets

Namespace Connect.TCPServer
''' <summary>
''' 数据中心的TCP服务
''' </summary>
''' <remarks></remarks>
Public Class ConnectTCPServer : Inherits IMConnect

#Region "私有变量"

    ''' <summary>
    ''' TCPServerListen creates the listener and CloseChannel stops it and sets it to Nothing.
    ''' CheckAccept polls it and never blocks on it.
    ''' </summary>
    Private mTCPServer As TcpListener
    ''' <summary>
    ''' Becomes True only after the listener has started. CheckAccept loops while it stays True, and
    ''' CloseChannel clears it to end that loop.
    ''' </summary>
    Private mListening As Boolean
    ''' <summary>
    ''' Code passed to RaiseWatchEvent when a client drops or is closed by StopClient.
    ''' </summary>
    Private Const OffLineValue As Integer = 36 '离线标记
    ''' <summary>
    ''' Code passed to RaiseWatchEvent for each newly accepted client.
    ''' </summary>
    Private Const OnLineValue As Integer = 37 '上线标记
    ''' <summary>
    ''' Holds the accepted clients and is also the lock shared by CheckAccept, GetClientList and
    ''' StopClient. A new list is made on each successful listen, and CloseChannel sets it to
    ''' Nothing.
    ''' </summary>
    Private mClientList As List(Of Sockets.TcpClient) '客户端列表
#End Region


    Public Sub New()
        MyBase.mOpenForcibly = True '总是主动打开链接
    End Sub
    Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
        Return ConnectInfo.e_ConnectType.OnTCPServer
    End Function
#Region "方法"
    Public Function IsListen() As Boolean
        Return mListening
    End Function
    Public Overrides Function IsServer() As Boolean
        Return True
    End Function
    ''' <summary>
    '''  读处理
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ReadBuff(ByVal oEvents As INConnectEvent)

    End Sub
    ''' <summary>
    ''' Builds a descriptor for the server side only, with the port and the current time but no IP.
    ''' It is used to report a bind failure.
    ''' </summary>
    Public Function GetServerConninfo() As ConnectInfo
        Dim oRet As New ConnectInfo
        oRet.ConnType = ConnectInfo.e_ConnectType.OnTCPServer
        oRet.NetPort = Port
        oRet.BeginTime = Date.Now
        Return oRet
    End Function
    ''' <summary>
    ''' 打开TCP服务端
    ''' </summary>
    ''' <param name="oEvents">事件处理对象</param>
    ''' <param name="iPort">端口</param>
    ''' <returns></returns>
    Public Function TCPServerListen(ByVal oEvents As INConnectEvent, ByVal iPort As Long) As Boolean
        ' A second call while already listening returns False instead of binding again.
        If mListening Then Return False

        ' The listener binds to every local IPv4 interface. A port outside 0 to 65535 throws here,
        ' before the Try below, so no error event is raised for it.
        Dim oEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, CInt(iPort))
        Port = iPort
        mTCPServer = New TcpListener(oEndPoint)
        Try
            ' The backlog allows 200 pending connections. A bind failure, such as a port already
            ' in use, is reported through the events object instead of being thrown.
            mTCPServer.Start(200)
        Catch ex As Exception
            Dim mErr As String = "在绑定服务器监听端口时出现错误！" & ex.Message
            Dim mGetInfo As ConnectInfo = GetServerConninfo()
            mGetInfo.ErrDescription = mErr
            oEvents.RaiseConnectError(mGetInfo, ConnectMain.eCommandCode.cmdTCPListen, Nothing)
            ' After a failure the listener is discarded and the state stays not listening, so a
            ' later call can try again.
            mTCPServer.Stop()
            mTCPServer = Nothing
            Return False
        End Try

        ' The events object is stored only after the start succeeds. SendEvent and CheckReceived
        ' do nothing while it is Nothing.
        mEvents = oEvents
        mListening = True

        mClientList = New List(Of Sockets.TcpClient)
        ' One background thread accepts and reads for every client. It stops early when the
        ' base-class flag mReceivedThrClose is set.
        mReceivedThr = New System.Threading.Thread(AddressOf CheckAccept)
        mReceivedThr.Name = "Wait Accept"
        mReceivedThr.Start()

        Return True
    End Function
#End Region
#Region "事件处理"
    ''' <summary>
    ''' 检查客户端连接
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckAccept()
        Dim mClient As Sockets.TcpClient
        Dim mClientAddr As System.Net.IPEndPoint
        Dim mNets As NetworkStream
        ' Each pass accepts all pending connections, polls every client once, then sleeps 50 ms.
        While mListening


            If mReceivedThrClose Then Return '中止,用户要求
            ' The lock is held for the whole pass, so GetClientList and StopClient cannot change
            ' the list while it is being walked.
            SyncLock mClientList
                ' Pending keeps the accept from blocking, because AcceptTcpClient is reached only
                ' when a connection is already queued.
                Do While mTCPServer.Pending
                    mClient = mTCPServer.AcceptTcpClient
                    mClientList.Add(mClient)
                    mClientAddr = mClient.Client.RemoteEndPoint
                    SendEvent(mClientAddr, ConnectTCPServer.OnLineValue)
                    mClient = Nothing
                    If mReceivedThrClose Then
                        Exit Do
                    End If
                Loop
                ' The list is walked backwards because closed clients are removed inside the loop.
                ' Removing index i leaves the indices still to visit unchanged.
                For i As Integer = mClientList.Count - 1 To 0 Step -1

                    If mReceivedThrClose Then Return '中止,用户要求
                    mClient = mClientList.Item(i)

                    ' Poll waits up to 10 microseconds. It returns True when data is readable and
                    ' also when the connection has been closed.
                    If mClient.Client.Poll(10, SelectMode.SelectRead) Then

                        mClientAddr = mClient.Client.RemoteEndPoint

                        ' A socket that is readable but has zero bytes available means the peer
                        ' closed the connection, so the client is reported offline and dropped.
                        If mClient.Available = 0 Then
                            '离线
                            SendEvent(mClientAddr, ConnectTCPServer.OffLineValue)

                            mClient.Close()
                            mClientList.Remove(mClient)
                        Else

                            mNets = mClient.GetStream
                            Try
                                Dim iLen As Integer
                                Dim bBuf() As Byte

                                ' Reads only what has arrived so far, and one Read may return
                                ' less. For example, if Available is 120 and Read returns 100, the
                                ' buffer is trimmed to 100 bytes.
                                iLen = mClient.Available
                                ReDim bBuf(iLen - 1)

                                iLen = mNets.Read(bBuf, 0, iLen)

                                If iLen > 0 Then
                                    If bBuf.Length > iLen Then
                                        ReDim Preserve bBuf(iLen - 1)
                                    End If

                                    ' No message framing is done here. Each chunk is passed on as
                                    ' it arrives, so one message can span calls or share a call
                                    ' with the next.
                                    CheckReceived(mClientAddr, bBuf)

                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Next
            End SyncLock
            ' The pause between passes stops the polling loop from spinning.
            System.Threading.Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>
    ''' 读取数据
    ''' </summary>
    ''' <param name="oIP"></param>
    ''' <param name="bData"></param>
    ''' <remarks></remarks>
    Private Sub CheckReceived(ByVal oIP As System.Net.IPEndPoint, ByVal bData() As Byte)
        If mEvents Is Nothing Then Return


        ' Raises the raw data event with the sender's address, then feeds the same bytes to the
        ' command watcher.
        Dim mGetInfo As New ConnectInfo
        mGetInfo.ConnType = ConnectInfo.e_ConnectType.OnTCPServer
        mGetInfo.IP = oIP.Address.ToString
        mGetInfo.NetPort = oIP.Port
        '读取所有消息数据
        mEvents.RaiseDataArrivalEvent(mGetInfo, bData)

        ' All clients share one watcher, so the endpoint is set on it before each CheckIOData
        ' call.
        mCommandWatch.SetConnectServerInfo(oIP) '监视器
        mCommandWatch.CheckIOData(mEvents, bData, 0, bData.Length)

    End Sub
    ''' <summary>
    ''' Reports OnLineValue or OffLineValue for a client endpoint through RaiseWatchEvent, stamped
    ''' with the current time.
    ''' </summary>
    Private Sub SendEvent(ByVal oIP As System.Net.IPEndPoint, ByVal iCode As Integer)
        If mEvents Is Nothing Then Return
        Dim mGetInfo As New ConnectInfo
        mGetInfo.ConnType = ConnectInfo.e_ConnectType.OnTCPServer
        mGetInfo.IP = oIP.Address.ToString
        mGetInfo.NetPort = CInt(oIP.Port)
        mGetInfo.BeginTime = Date.Now
        '读取所有消息数据
        mEvents.RaiseWatchEvent(mGetInfo, iCode, Nothing)
    End Sub
#End Region
    ''' <summary>
    ''' 获取客户端列表
    ''' </summary>
    ''' <returns></returns>
    Public Function GetClientList() As List(Of IPEndPoint)
        ' Returns a copy, so callers can iterate without holding the lock. The copy is empty
        ' before the first listen and after CloseChannel.
        Dim Ret As New List(Of IPEndPoint)
        If mClientList Is Nothing Then Return Ret
        SyncLock mClientList
            For Each oClient In mClientList
                Ret.Add(oClient.Client.RemoteEndPoint)
            Next
        End SyncLock
        Return Ret
    End Function
    ''' <summary>
    ''' 获取客户端连接数
    ''' </summary>
    ''' <returns></returns>
    Public Function GetClientCount() As Integer
        If mClientList Is Nothing Then Return 0
        ' Reads the count without the lock, so it may lag one accept or removal behind.
        Return mClientList.Count
    End Function
    ''' <summary>
    ''' 停止全部正在连接的客户端
    ''' </summary>
    Public Sub StopClient()
        If mClientList Is Nothing Then Return
        SyncLock mClientList
            ' Returning from inside SyncLock still releases the lock.
            If mClientList.Count = 0 Then Return
            For Each oClient In mClientList
                ' Each client gets an offline event before it is closed. The list is cleared
                ' afterwards so the accept thread sees no stale entries.
                SendEvent(oClient.Client.RemoteEndPoint, ConnectTCPServer.OffLineValue) '离线
                oClient.Close()
            Next
            mClientList.Clear()
        End SyncLock
    End Sub
    Public Sub StopLiten()
        ' Same as CloseChannel: the listener is stopped, every client is closed and the list is
        ' dropped.
        CloseChannel()
    End Sub
    ''' <summary>
    ''' 强制关闭监听
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseConnForcibly() '强制重连
        ' Leaves the listener and clients alone. It only sets the base open flag and clears the
        ' watch list.
        MyBase.mOpenForcibly = True
        mWatchList.Clear()
    End Sub

    ''' <summary>
    ''' 关闭信道
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CloseChannel()
        ' Cleared first so the While condition in CheckAccept fails on its next pass.
        Me.mListening = False
        If mTCPServer IsNot Nothing Then mTCPServer.Stop()
        mTCPServer = Nothing
        ' StopClient must run before mClientList is set to Nothing, because it locks on that list
        ' and walks it.
        Me.StopClient()
        mClientList = Nothing
    End Sub
    ''' <summary>
    ''' 打开信道
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ConnectChannel(ByVal oEvents As INConnectEvent)

    End Sub

    ''' <summary>
    ''' 通道发送数据
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub SendCommand(ByVal oEvents As INConnectEvent)

    End Sub

End Class
End Namespace
