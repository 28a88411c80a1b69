' Drives one serial port as a channel for the IMConnect state machine. ConnectChannel opens the
' port named COM plus the port number, at a baud rate taken from the head command or from the
' channel. SendCommand writes the head command's packet once the send interval has passed.
' ReadBuff drains the received bytes, raises the raw data event and passes the bytes to the head
' command and to the command watch. All of them share mSerialPort, mState, mSendTime and the base
' class queue mCommands, and CloseChannel keeps the port open while the channel is watched. The
' open failures it catches and write IO errors drop the SerialPort object, so the next connect
' builds a new one.
Imports System.IO.Ports
Imports QuabeRix.Connect

Namespace Connect.COM
    ''' <summary>串口通道类</summary>
    Public Class ConnectSerialPort
        Inherits IMConnect

        ''' <summary>
        ''' Nothing until the first ConnectChannel and again after every CloseCOM, so each override
        ''' checks it before touching the port.
        ''' </summary>
        Private mSerialPort As SerialPort
        Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
            Return ConnectInfo.e_ConnectType.OnComm
        End Function

        ''' <summary>连接通道</summary>
        ''' <param name="oEvents">连接事件处理器</param>
        Protected Overrides Sub ConnectChannel(ByVal oEvents As INConnectEvent)
            If mSerialPort Is Nothing Then mSerialPort = New SerialPort()
            ' SerialPort refuses to change PortName while open, so an open port is closed first
            ' and reopened below at the chosen rate.
            If mSerialPort.IsOpen Then
                mSerialPort.Close()
            End If
            ' The name is built from the channel's port number, for example mPort 3 gives COM3,
            ' and it is assigned only when it differs.
            If mSerialPort.PortName <> "COM" + mPort.ToString Then
                mSerialPort.PortName = "COM" + mPort.ToString
            End If

            ' The head command's ConnInfo wins over the channel's BaudRate, and zero in either
            ' means 19200. A head command asking 9600 opens at 9600, while an empty queue with
            ' BaudRate 0 opens at 19200.
            If mCommands.Count > 0 Then
                If mCommands(0).ConnInfo.CommBaudrate = 0 Then
                    mSerialPort.BaudRate = 19200
                Else
                    mSerialPort.BaudRate = mCommands(0).ConnInfo.CommBaudrate
                End If
            Else
                If Me.BaudRate = 0 Then
                    mSerialPort.BaudRate = 19200
                Else
                    mSerialPort.BaudRate = Me.BaudRate
                End If
            End If
            ' Records the rate actually applied; SendCommand compares each head command's rate
            ' with it to decide whether to reopen.
            Me.mBaudRete = mSerialPort.BaudRate

            Try
                ' Opening and marking connected happen under the same mCommands lock that
                ' CheckState, AddCommand and ReadBuff take.
                SyncLock mCommands
                    mSerialPort.Open()
                    mState = e_ConnState.tConnConnected
                End SyncLock
            Catch ex As UnauthorizedAccessException
                ' Access denied, typically because another process holds the port, and an invalid
                ' port both fail every queued command through RaiseErrEvent and drop the port. The
                ' state is left invalid, so CheckState retries only while commands are queued or
                ' the channel is watched.
                RaiseErrEvent(oEvents, Command.INCommand.e_CommandErrCode.errPort, "串口已被占用")
                CloseCOM()
                mState = e_ConnState.tConnInvalid
            Catch ex As System.IO.IOException
                RaiseErrEvent(oEvents, Command.INCommand.e_CommandErrCode.errPort, "串口无效")
                CloseCOM()
                mState = e_ConnState.tConnInvalid
            End Try
        End Sub

        ''' <summary>关闭通道</summary>
        Protected Overrides Sub CloseChannel()
            ' While the channel is watched, an open port stays open and the state returns to
            ' connected, so CheckState keeps calling ReadBuff; otherwise the port is closed and
            ' released.
            SyncLock mCommands
                If mSerialPort Is Nothing Then
                    Return
                End If
                If mSerialPort.IsOpen Then
                    If CheckWatch() Then
                        mState = e_ConnState.tConnConnected
                    Else
                        CloseCOM()
                    End If
                Else
                    mState = e_ConnState.tConnClosed
                End If
            End SyncLock
        End Sub

        ''' <summary>关闭串口</summary>
        Private Sub CloseCOM()
            ' Close errors are ignored and the reference is dropped either way, so the next
            ' ConnectChannel builds a fresh SerialPort; a Nothing port only raises inside the Try.
            Try
                If mSerialPort.IsOpen Then mSerialPort.Close()
            Catch ex As Exception
            End Try
            mSerialPort = Nothing
            mState = e_ConnState.tConnClosed
        End Sub

        ''' <summary>读取通道的数据缓冲</summary>
        ''' <param name="oEvents">连接通知事件处理器</param>
        Protected Overrides Sub ReadBuff(ByVal oEvents As INConnectEvent)
            ' A missing or closed port only marks the channel closed, letting the closed branch of
            ' CheckState reconnect.
            If mSerialPort Is Nothing Then
                mState = e_ConnState.tConnClosed
                Return
            End If
            If mSerialPort.IsOpen = False Then
                mState = e_ConnState.tConnClosed
                Return
            End If
            ' Only bytes already buffered are read, so the call never waits; with none it returns
            ' before any event fires.
            Dim iLength As Integer = mSerialPort.BytesToRead '等待字节数
            If iLength = 0 Then Return
            Dim buf As Byte() = New Byte(iLength - 1) {}
            mSerialPort.Read(buf, 0, iLength)
            Dim oInfo As New ConnectInfo()    '初始时连接没有序列号，但如果是创建的则有序列号
            oInfo.ConnType = ConnectInfo.e_ConnectType.OnComm
            oInfo.CommPort = mPort
            oInfo.CommBaudrate = Me.mBaudRete
            '触发接收原始数据事件
            oEvents.RaiseDataArrivalEvent(oInfo, buf)

            ' Both flags start False and are read after CheckReturn. bRemove restarts the interval
            ' timer, and bRecv releases and dequeues the head command because it has its reply.
            Dim bRecv As Boolean
            Dim bRemove As Boolean
            SyncLock mCommands
                ' Only the head command is offered the bytes; with an empty queue they still reach
                ' the command watch below.
                If mCommands.Count > 0 Then
                    With mCommands(0)
                        .CheckReturn(buf, 0, buf.Length, oEvents, bRemove, bRecv)  '检查返回包
                    End With
                    If bRemove = True Then
                        mSendTime = Date.Now
                        mState = e_ConnState.tConnConnected
                    End If
                    If bRecv = True Then '该命令已返回
                        With mCommands(0)
                            .Release()
                        End With
                        mCommands.RemoveAt(0)
                        mState = e_ConnState.tConnConnected
                        mSendTime = Date.Now
                    End If
                End If '无命令时，我们要检查是不是其他命令不对的返回的通道，是否要自动开始上传实时恢复的操作数据
            End SyncLock
            ' Every received chunk goes to the command watch, whether or not a command took it.
            mCommandWatch.SetConnectInfo(Me)
            mCommandWatch.CheckIOData(oEvents, buf, 0, buf.Length)
            buf = Nothing
        End Sub

        ''' <summary>向通道发送一个命令</summary>
        ''' <param name="oEvents">通知事件处理器</param>
        Protected Overrides Sub SendCommand(ByVal oEvents As INConnectEvent)
            If mSerialPort Is Nothing Then
                mState = e_ConnState.tConnClosed
                Return
            End If
            If mSerialPort.IsOpen = False Then
                ' A port object that exists but is closed is dropped too, so the closed state
                ' leads to a fresh open.
                CloseCOM()
                Return
            End If

            If mCommands.Count = 0 Then Return
            Dim oComm As Command.INCommand = mCommands(0)
            Dim oInfo As ConnectInfo = oComm.ConnInfo

            '检查命令包发送间隔时间
            If mSendTime <> Date.MinValue Then
                ' mSendTime at MinValue means nothing was sent yet. Otherwise sending waits
                ' PacketSendInterval milliseconds after the last send or reply: with 50 and 30 ms
                ' elapsed it returns still connected, and the next CheckState tries again.
                If Date.Now.Subtract(mSendTime).TotalMilliseconds < oInfo.PacketSendInterval Then
                    mState = e_ConnState.tConnConnected
                    Return
                End If
                mSendTime = Date.Now
            End If
            ' A head command whose rate differs from the open one reopens the port and sends
            ' nothing this time. With the port open at 19200 and a command asking 9600, the port
            ' reopens at 9600 and the next call sends.
            If Me.mBaudRete <> If(oInfo.CommBaudrate = 0, 19200, oInfo.CommBaudrate) Then
                Me.ConnectChannel(oEvents)
                Return
            End If

            Dim buf As Byte() = oComm.GetPacketBuf()
            ' A command that yields no packet is dequeued and nothing is written.
            If buf Is Nothing Then
                mCommands.RemoveAt(0)
                Return
            End If

            '将命令向通道写入，一般有命令后通道才启动
            mSerialPort.DiscardOutBuffer()
            ' A write IOException closes the port but leaves the command queued, so it is sent
            ' again after reconnecting.
            Try
                mSerialPort.Write(buf, 0, buf.Length)
            Catch ex As System.IO.IOException
                CloseCOM()
                Return
            End Try
            oComm.BeginSend()
            mSendTime = Date.Now
            '触发发送原始数据事件
            oEvents.RaiseSendEvent(oInfo, buf)
            Me.CheckWatchCommand(oComm) '检查命令管理
            buf = Nothing
            ' The sending state makes CheckState read replies and check the head command's
            ' timeout.
            mState = e_ConnState.tConnSending

            oComm.RaiseCommandEvent(oEvents)

            ' A command that reports itself over once its event is raised leaves the queue now;
            ' otherwise it stays at the head awaiting a reply.
            If oComm.IsCommandOver() Then
                oComm = Nothing
                mCommands.RemoveAt(0)
                mState = e_ConnState.tConnConnected
            Else
                oComm = Nothing
            End If
        End Sub

    End Class
End Namespace
