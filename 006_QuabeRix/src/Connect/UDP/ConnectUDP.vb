' Provides a UDP channel for IMConnect. ConnectChannel binds an IPv4 datagram socket and starts a
' receive chain that copies each datagram into kq. A dedicated worker thread, woken by an
' auto-reset event, drains kq one datagram at a time: it raises data-arrival events, lets the head
' command in mCommands check the reply and feeds the command watch. SendCommand takes the head
' command, adjusts the broadcast option and picks the target in one of three ways: the broadcast
' address, a dotted quad parsed directly, or an asynchronous DNS lookup. SendUDPData then sends
' it. Both the send path and the worker lock mCommands.
Imports QuabeRix.Command
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

Namespace Connect.UDP
    Public Class ConnectUDP
        Inherits IMConnect
        ''' <summary>
        ''' Stays Nothing until ConnectChannel binds, and CloseUDP sets it back. SendCommand,
        ''' BeginReceive and CheckReceived all treat Nothing as closed.
        ''' </summary>
        Private mUDP As Socket = Nothing
        ''' <summary>
        ''' State for one pending DNS lookup. IsClose lets CloseUDP tell a late callback to do
        ''' nothing.
        ''' </summary>
        Private Class AddrInfo
            Public Addr As String
            Public Port As UInt16
            Public IsClose As Boolean
        End Class
        ''' <summary>
        ''' The head command being sent. SendCommand sets it and SendUDPData reads it, which after a
        ''' DNS lookup happens on the callback thread.
        ''' </summary>
        Private mActiveCommand As INCommand
        Private mDNSResult As IAsyncResult
        Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
            Return ConnectInfo.e_ConnectType.OnUDP
        End Function

        Protected Overrides Sub ReadBuff(oEvents As INConnectEvent)

        End Sub
        Protected Overrides Sub ConnectChannel(oEvents As INConnectEvent)
            ' A second call while a socket exists returns without doing anything.
            If mUDP Is Nothing Then
                mUDP = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Else
                Return
            End If
            ' Binds to every local IPv4 address on mPort. If mPort is 0 the system picks the port,
            ' and it is read back into mPort.
            Dim localEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, mPort)
            Try
                mUDP.Bind(localEndPoint)
                Dim iep As IPEndPoint = DirectCast(mUDP.LocalEndPoint, IPEndPoint)
                mPort = iep.Port
            Catch se As SocketException
                ' A failed bind discards the socket, so a later ConnectChannel creates a new one.
                mUDP = Nothing
                mState = e_ConnState.tConnError
                RaiseErrEvent(oEvents, Command.INCommand.e_CommandErrCode.errTCPErr, se.Message)
                Return
            Catch ex As Exception
                mUDP = Nothing
                mState = e_ConnState.tConnError
                RaiseErrEvent(oEvents, Command.INCommand.e_CommandErrCode.errTCPErr, ex.Message)
                Return
            End Try
            mState = e_ConnState.tConnConnected
            ' Bounds 0 to 8192 give an 8193-byte buffer, which is reused for every receive.
            Dim receiveBuffer(1024 * 8) As Byte
            Dim e As New SocketAsyncEventArgs
            ' ReceiveFromAsync needs RemoteEndPoint to be set; each completion replaces it with
            ' the sender's address.
            e.RemoteEndPoint = localEndPoint
            AddHandler e.Completed, AddressOf ReceiveCompleted
            e.SetBuffer(receiveBuffer, 0, receiveBuffer.Length)
            BeginReceive(e)
            mEvents = oEvents
        End Sub

        Protected Overrides Sub CloseChannel()
            If mUDP IsNot Nothing Then
                ' When CheckWatch returns True, the socket stays open and the state is set back to
                ' connected instead of closing.
                If CheckWatch() Then mState = e_ConnState.tConnConnected : Exit Sub
                CloseUDP()
            Else
                If mState <> e_ConnState.tConnClosed Then mState = e_ConnState.tConnClosed
                ' Without a socket, the event sink is kept while datagrams remain in kq, so the
                ' worker can still report them.
                If kq IsNot Nothing Then
                    SyncLock kq
                        If mEvents IsNot Nothing Then
                            If kq.Count = 0 Then
                                mEvents = Nothing
                            End If
                        End If
                    End SyncLock
                Else
                    If mEvents IsNot Nothing Then
                        mEvents = Nothing
                    End If
                End If
            End If
        End Sub
        Private Sub CloseUDP()
            ' Marks a pending DNS lookup as closed so its callback returns without sending.
            If mDNSResult IsNot Nothing Then
                Dim addr As AddrInfo = mDNSResult.AsyncState
                addr.IsClose = True
                addr = Nothing
                mDNSResult = Nothing
            End If
            If mUDP Is Nothing Then Return
            ' A socket that never sent is not connected, and Shutdown then throws; Close still runs.
            Try
                ' The catch covers only SocketException; other exceptions still escape.
                mUDP.Shutdown(SocketShutdown.Both)
            Catch ex As SocketException
            End Try
            mUDP.Close()
            mUDP = Nothing
            mState = e_ConnState.tConnClosed
            ' The event sink is cleared only once kq is empty, as in CloseChannel.
            If kq IsNot Nothing Then
                If kq.Count = 0 Then mEvents = Nothing
            Else
                mEvents = Nothing
            End If
        End Sub
        Public Sub BeginReceive(e As SocketAsyncEventArgs)
            If mUDP Is Nothing Then Return
            Try
                ' When the receive finishes synchronously, processReceived runs inline and then
                ' calls BeginReceive again, which keeps the chain going.
                Dim pending = mUDP.ReceiveFromAsync(e)
                If Not pending Then
                    processReceived(e)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub

        Public Sub ReceiveCompleted(sender As Object, e As SocketAsyncEventArgs)
            ' Only ReceiveFrom completions reach this handler, because the send path creates its
            ' own argument objects without it.
            Select Case e.LastOperation
                Case SocketAsyncOperation.ReceiveFrom
                    processReceived(e)
                    Return
            End Select
            RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, "UDP ReceiveCompleted 返回异常值：" & SocketAsyncOperation.ReceiveFrom)
        End Sub
        Private Sub processReceived(e As SocketAsyncEventArgs)
            ' Empty or failed receives are not queued, but the chain still continues unless the
            ' socket was closed, which shows up as OperationAborted.
            If e.BytesTransferred > 0 And e.SocketError = SocketError.Success Then
                ' The data is copied out because the next receive overwrites the same buffer.
                Dim buf() As Byte = copyOfRange(e.Buffer, 0, e.BytesTransferred)
                Dim rep As System.Net.IPEndPoint = e.RemoteEndPoint
                Dim db As New DataBuf(rep, buf)
                ' The worker thread is created on the first datagram. The auto-reset event stays set
                ' until the worker next waits, so a datagram queued just before it waits still wakes it.
                If kq Is Nothing Then kq = New List(Of DataBuf)
                SyncLock kq
                    kq.Add(db)
                End SyncLock
                ' The first datagram starts the worker, which reads kq itself. Later datagrams
                ' only signal the event.
                If mReceivedThr Is Nothing Then
                    If mReceivedWaitEvent Is Nothing Then mReceivedWaitEvent = New Threading.EventWaitHandle(False, EventResetMode.AutoReset)
                    mReceivedThr = New Thread(AddressOf CheckReceived)
                    mReceivedThr.Name = "Wait UDP Receive"
                    mReceivedThr.Start(Me)
                Else
                    mReceivedWaitEvent.Set()
                End If
            End If
            Select Case e.SocketError
                Case SocketError.OperationAborted
                    Return
            End Select
            BeginReceive(e)
            Return
        End Sub
        ''' <summary>
        ''' Runs the worker loop: it waits when there is no socket or kq is empty, then takes one
        ''' datagram per pass in arrival order. mReceivedThrClose ends the loop. Any exception
        ''' clears the thread and event, so the next datagram starts a new worker.
        ''' </summary>
        Private Sub CheckReceived(ByVal sender As Object)
            Try
                While (True)
                    If mReceivedWaitEvent Is Nothing Then mReceivedWaitEvent = New Threading.EventWaitHandle(False, EventResetMode.AutoReset)
                    If mReceivedThrClose Then Exit While
                    If mUDP Is Nothing Then mReceivedWaitEvent.WaitOne()
                    If mReceivedThrClose Then Exit While
                    Dim db As DataBuf = Nothing
                    Dim bGetData As Boolean = False
                    ' kq.Count is read outside the lock. A wake that finds kq empty under the lock
                    ' just loops again.
                    If kq.Count = 0 Then mReceivedWaitEvent.WaitOne()
                    If mReceivedThrClose Then Exit While

                    SyncLock kq
                        If kq.Count > 0 Then
                            db = kq(0) : kq.RemoveAt(0) : bGetData = True
                        End If
                    End SyncLock
                    ' Datagrams taken while no event sink is set are discarded.
                    If bGetData And mEvents IsNot Nothing Then
                        Dim info As New ConnectInfo
                        info.ConnType = ConnectInfo.e_ConnectType.OnUDP
                        info.IP = db.IP.Address.ToString
                        info.NetPort = db.IP.Port
                        mEvents.RaiseDataArrivalEvent(info, db.Data)
                        Dim revBuf() As Byte = db.Data
                        SyncLock mCommands
                            ' Only the head command sees the reply. bRet refreshes the send time
                            ' and state, and bFinish releases and dequeues the command.
                            If mCommands.Count > 0 Then
                                Dim aCommand As INCommand = mCommands(0)
                                Dim cInfo As ConnectInfo = aCommand.ConnInfo
                                ' For a broadcast command, the reply's sender address is written
                                ' into the command's ConnInfo.
                                If cInfo.IP = "255.255.255.255" Or aCommand.IsBroadcast Then cInfo.IP = info.IP
                                Dim bRet As Boolean, bFinish As Boolean
                                aCommand.CheckReturn(revBuf, 0, revBuf.Length, mEvents, bRet, bFinish)
                                If bRet Then
                                    mSendTime = Date.Now
                                    mState = e_ConnState.tConnConnected
                                End If
                                If bFinish Then
                                    aCommand.Release()
                                    mCommands.RemoveAt(0)
                                    mState = e_ConnState.tConnConnected
                                    mSendTime = Date.Now
                                End If
                                aCommand = Nothing
                            End If
                        End SyncLock
                        ' Records the sender as address:port before the command watch gets the
                        ' data.
                        IP = String.Format("{0}:{1}", info.IP, info.NetPort)

                        mCommandWatch.SetConnectInfo(Me)
                        mCommandWatch.CheckIOData(mEvents, revBuf, 0, revBuf.Length)
                    End If
                    db = Nothing
                End While
            Catch ex As Exception
                mReceivedThr = Nothing
                mReceivedWaitEvent = Nothing
            End Try
        End Sub
        Protected Overrides Sub SendCommand(oEvents As INConnectEvent)
            ' With no socket, the state is set to closed and nothing is sent. The head command
            ' stays queued.
            If mUDP Is Nothing Then
                mState = e_ConnState.tConnClosed
                Return
            End If
            If mCommands.Count = 0 Then Return
            If mEvents Is Nothing Then mEvents = oEvents
            ' The head command is only read here. It is removed later by SendUDPData or by the
            ' worker once it finishes.
            mActiveCommand = mCommands(0)
            Dim cInfo As ConnectInfo = mActiveCommand.ConnInfo
            Dim flgGet(4) As Byte
            Dim isSendBroad As Boolean = mActiveCommand.ConnInfo.UDPBroadcast Or cInfo.IP.Equals("255.255.255.255")
            ' flgGet receives the option's value as an integer. Only its first byte is tested, and
            ' the option is changed only when it differs from what this command needs.
            mUDP.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, flgGet)
            If isSendBroad And flgGet(0) = 0 Then
                mUDP.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, True)
            ElseIf Not isSendBroad And flgGet(0) = 1 Then
                mUDP.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, False)
            End If
            If isSendBroad Then
                Dim bIP As System.Net.IPAddress = System.Net.IPAddress.Parse("255.255.255.255")
                SendUDPData(bIP)
            Else
                GetIPByNameAsync(cInfo.IP)
            End If


        End Sub

        ''' <summary>
        ''' Four parts that each parse as a byte are used directly. Anything else, such as a host
        ''' name or a part like 300 that makes Byte.Parse throw, goes to asynchronous DNS with the
        ''' state tHostDNS until the callback runs.
        ''' </summary>
        Private Sub GetIPByNameAsync(ByVal sAddr As String)
            Dim bIP(3) As Byte
            Dim tmp() As String = sAddr.Split("."c)
            If tmp.Length = 4 Then
                Try
                    For i As Integer = 0 To tmp.Length - 1
                        bIP(i) = Byte.Parse(tmp(i))
                    Next
                    Dim iip As New System.Net.IPAddress(bIP)
                    SendUDPData(iip)
                    Return
                Catch ex As Exception

                End Try
            End If
            Dim aAddr As New AddrInfo
            aAddr.Addr = sAddr
            aAddr.Port = Me.Port
            mState = e_ConnState.tHostDNS
            mDNSResult = Dns.BeginGetHostEntry(sAddr, AddressOf DNSHostCallback, aAddr)
            Return
        End Sub

        Private Sub DNSHostCallback(ar As IAsyncResult)
            Dim aAddr As AddrInfo = ar.AsyncState
            ' A lookup abandoned by CloseUDP stops here, before mDNSResult is touched.
            If aAddr.IsClose Then Return
            mDNSResult = Nothing
            Dim hip As System.Net.IPAddress = Nothing
            Try
                Dim ihost As IPHostEntry = Dns.EndGetHostEntry(ar)
                ' The socket is IPv4, so the first IPv4 address is taken.
                hip = Array.Find(ihost.AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork)
            Catch se As SocketException
                ' For error code 11004 the text is tried as a literal address. 11001 and any other
                ' code raise an error event and set tConnError.
                Select Case se.ErrorCode
                    Case 11004
                        Try
                            hip = System.Net.IPAddress.Parse(aAddr.Addr)
                        Catch ex As Exception
                            RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, "域名解析失败！")
                            mState = e_ConnState.tConnError
                            Return
                        End Try
                    Case 11001
                        RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, "域名解析失败！")
                        mState = e_ConnState.tConnError
                        Return
                    Case Else
                        RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, se.Message)
                        mState = e_ConnState.tConnError
                        Return
                End Select
            Catch ex As Exception
                RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, ex.Message)
                mState = e_ConnState.tConnError
                Return
            End Try
            ' Only an IPv4 result is accepted, because the socket was created for InterNetwork.
            If hip Is Nothing OrElse hip.AddressFamily <> AddressFamily.InterNetwork Then
                RaiseErrEvent(mEvents, Command.INCommand.e_CommandErrCode.errTCPErr, "域名解析失败！")
                mState = e_ConnState.tConnError
                Return
            End If
            SendUDPData(hip)
        End Sub
        Private Sub SendUDPData(oIP As Net.IPAddress)
            ' Holds the mCommands lock because the worker may dequeue the head command at the same
            ' time.
            SyncLock mCommands
                Dim cInfo As ConnectInfo = mActiveCommand.ConnInfo
                Dim pBuf() As Byte = mActiveCommand.GetPacketBuf
                If pBuf Is Nothing Then
                    mCommands.Remove(mActiveCommand)
                    mActiveCommand = Nothing
                    mState = e_ConnState.tConnConnected
                    Return
                End If  '//有可能没有数据需要发送，则直接发送完毕。
                Dim iep As New System.Net.IPEndPoint(oIP, cInfo.NetPort)
                Dim e As New SocketAsyncEventArgs
                e.RemoteEndPoint = iep
                e.SetBuffer(pBuf, 0, pBuf.Length)
                ' No Completed handler is attached, so the outcome of the send is not observed
                ' here.
                mUDP.SendToAsync(e)
                cInfo = Nothing
                mActiveCommand.BeginSend()
                mSendTime = Date.Now
                ' The event gets a clone carrying the resolved address, so the command's own
                ' ConnInfo keeps its original IP text.
                Dim newInfo As ConnectInfo = mActiveCommand.ConnInfo.Clone
                newInfo.IP = oIP.ToString
                mEvents.RaiseSendEvent(newInfo, pBuf)
                CheckWatchCommand(mActiveCommand)
                pBuf = Nothing
                mState = e_ConnState.tConnSending
                mActiveCommand.RaiseCommandEvent(mEvents)
                ' Once IsCommandOver is True the command is dequeued at once. Otherwise it stays
                ' at the head for the worker's CheckReturn to finish.
                If mActiveCommand.IsCommandOver Then
                    mActiveCommand = Nothing
                    mCommands.RemoveAt(0)
                    mState = e_ConnState.tConnConnected
                Else
                    mActiveCommand = Nothing
                End If
            End SyncLock
        End Sub
    End Class
End Namespace
