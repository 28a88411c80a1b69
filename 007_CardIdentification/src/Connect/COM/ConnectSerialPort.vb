' Drives a COM-port channel inside the polling loop of the base class. ConnectChannel opens the
' port named from mPort, at a baud rate taken from the first queued command or from the channel.
' SendCommand writes the head command's packet once its send interval has passed. ReadBuff passes
' received bytes to the event sink, the head command and the watch checker. All of them share
' mSerialPort, mState, mSendTime and the mCommands queue, whose element 0 is the command being
' sent or awaited. CloseCOM discards the port object, so the next connect builds a fresh
' SerialPort.
Imports System.IO.Ports
Imports CardIdentification.Command

Namespace Connect.COM
''' <summary>
''' 串口通讯通道
''' </summary>
''' <remarks></remarks>
Public Class ConnectSerialPort : Inherits IMConnect

    ''' <summary>
    ''' 串口通讯对象
    ''' </summary>
    ''' <remarks></remarks>
    Private mSerialPort As SerialPort

    Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
        Return ConnectInfo.e_ConnectType.OnComm
    End Function


#Region "建立COM通道连接"
    ''' <summary>
    ''' 建立连接通道
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ConnectChannel(ByVal oEvents As INConnectEvent)
        ' The port object is created only when missing and is reused across reconnects until
        ' CloseCOM sets it to Nothing.
        If mSerialPort Is Nothing Then
            mSerialPort = New SerialPort
        End If

        ' SerialPort does not allow PortName to change while open, so an open port is closed
        ' before it is reconfigured.
        If mSerialPort.IsOpen Then mSerialPort.Close()


        ' A Port of 3 gives the name COM3. The name is assigned only when it differs from the
        ' current one.
        If mSerialPort.PortName <> "COM" & mPort.ToString Then
            mSerialPort.PortName = "COM" & mPort.ToString
        End If
        ' The head command's rate takes priority over the channel's BaudRate property, and zero in
        ' either falls back to 19200. Example: a head command with CommBaudrate 9600 opens at
        ' 9600, and an empty queue with BaudRate 0 opens at 19200.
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
        ' Records the rate actually applied, so that SendCommand can spot a head command that
        ' needs a different rate and reopen the port.
        mBaudRete = mSerialPort.BaudRate
        Try
            ' Open and the state change run under the queue lock, which is the same lock
            ' CheckState holds while it polls.
            SyncLock mCommands
                mSerialPort.Open()
                mState = e_ConnState.tConnConnected
            End SyncLock
        Catch ex As UnauthorizedAccessException
            RaiseErrEvent(oEvents, -100, "串口已被占用")
            CloseCOM()
            ' Set after CloseCOM, which leaves tConnClosed. Because the queue has just been
            ' emptied, CheckState's tConnInvalid branch retries only if a watch reason remains.
            mState = e_ConnState.tConnInvalid
        Catch ex1 As IO.IOException
            RaiseErrEvent(oEvents, -100, "串口无效")
            CloseCOM()
            mState = e_ConnState.tConnInvalid
        End Try
    End Sub
#End Region


#Region "关闭COM通道连接"
    ''' <summary>
    ''' 关闭连接通道
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CloseChannel()
        ' While CheckWatch reports watched devices, the forced-open flag or WebSocket use, an open
        ' port stays open and the state is reset to connected rather than closed.
        With Me

            SyncLock .mCommands
                If mSerialPort Is Nothing Then Exit Sub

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
        End With
    End Sub
    ''' <summary>
    ''' 关闭串口通道连接
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseCOM()

        ' Errors from Close are swallowed, so teardown still ends with the port object discarded
        ' and the channel marked closed.
        Try
            If mSerialPort.IsOpen Then
                mSerialPort.Close()
            End If
        Catch ex As Exception
        End Try
        mSerialPort = Nothing
        mState = e_ConnState.tConnClosed
    End Sub
#End Region

#Region "读取缓冲"
    ''' <summary>
    ''' 读取串口缓冲
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ReadBuff(ByVal oEvents As INConnectEvent)
        Dim bufLen As Integer
        Dim buf() As Byte
        Dim oInfo As ConnectInfo
        Dim bCurCommRemove, bFullPacket As Boolean

        If mSerialPort Is Nothing Then
            mState = e_ConnState.tConnClosed
            Exit Sub
        End If

        If mSerialPort.IsOpen = False Then
            mState = e_ConnState.tConnClosed
            Exit Sub
        End If

        ' Limits reads to one per 5 ms. The first call only stamps the time and returns. Example:
        ' with a stamp at t, a call at t+3 ms returns, and a call at t+6 ms re-stamps and reads.
        If mReadBufTime <> Date.MinValue Then
            If Date.Now.Subtract(mReadBufTime).TotalMilliseconds < 5 Then
                Exit Sub
            Else
                mReadBufTime = Date.Now
            End If
        Else
            mReadBufTime = Date.Now
            Exit Sub
        End If

        ' Takes everything currently buffered in one read. Zero bytes means there is nothing to
        ' do.
        bufLen = mSerialPort.BytesToRead
        If bufLen = 0 Then Exit Sub


        ReDim buf(0 To bufLen - 1)
        mSerialPort.Read(buf, 0, bufLen)


        ' A fresh ConnectInfo describes the channel itself rather than any command, so
        ' data-arrival listeners get the raw bytes with port and baud rate.
        oInfo = New ConnectInfo
        oInfo.ConnType = ConnectInfo.e_ConnectType.OnComm
        oInfo.CommPort = mPort
        oInfo.CommBaudrate = mBaudRete
        oEvents.RaiseDataArrivalEvent(oInfo, buf)

        SyncLock mCommands
            If mCommands.Count > 0 Then


                ' The head command parses the chunk and sets two flags. bCurCommRemove only
                ' restarts the send-interval timer, while bFullPacket means the reply is complete,
                ' so the command is released and dequeued.
                mCommands(0).CheckReturn(buf, 0, buf.Length, oEvents, bCurCommRemove, bFullPacket)
                If bCurCommRemove Then
                    mSendTime = Date.Now
                    mState = e_ConnState.tConnConnected
                End If

                If bFullPacket Then
                    mCommands(0).Release()
                    mCommands.RemoveAt(0)
                    mState = e_ConnState.tConnConnected
                    mSendTime = Date.Now
                End If
            End If
        End SyncLock

        ' Every chunk also reaches the watch checker, even one a command consumed, after the
        ' checker is told which channel it came from.
        mCommandWatch.SetConnectInfo(Me)
        mCommandWatch.CheckIOData(oEvents, buf, 0, buf.Length)

        buf = Nothing

    End Sub
#End Region

#Region "发送命令"
    ''' <summary>
    ''' 发送命令
    ''' </summary>
    ''' <param name="oEvents"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub SendCommand(ByVal oEvents As INConnectEvent)
        Dim buf() As Byte
        Dim oConInfo As ConnectInfo
        Dim oComm As INCommand
        Dim i As Integer

        If mSerialPort Is Nothing Then
            mState = e_ConnState.tConnClosed
            Exit Sub
        End If

        ' A port found closed here is torn down fully, so the next pass reopens it.
        If mSerialPort.IsOpen = False Then
            CloseCOM()
            Exit Sub
        End If


        If mCommands.Count = 0 Then Exit Sub

        oComm = mCommands(0)
        oConInfo = oComm.ConnInfo
        ' The head command's PacketSendInterval (default 50 ms) is the minimum gap since the last
        ' send or completed reply.
        i = oConInfo.PacketSendInterval


        ' On the first send mSendTime is MinValue and the gap check is skipped. Example: with an
        ' interval of 50, a last send 30 ms ago returns and waits, and 60 ms ago sends now.
        If mSendTime <> Date.MinValue Then
            With Date.Now.Subtract(mSendTime)

                If .TotalMilliseconds < i Then
                    mState = e_ConnState.tConnConnected
                    Exit Sub
                Else
                    mSendTime = Date.Now
                End If
            End With
        End If


        ' If the head command needs another rate (0 meaning 19200), the port is reopened at that
        ' rate and the packet goes out on a later pass.
        If mBaudRete <> If(oConInfo.CommBaudrate = 0, 19200, oConInfo.CommBaudrate) Then
            '重新启用指定连接通道
            ConnectChannel(oEvents)
            Exit Sub
        End If

        buf = oComm.GetPacketBuf()
        If buf Is Nothing Then
            mCommands.RemoveAt(0)
            Exit Sub
        End If

        ' Bytes still waiting in the output buffer are dropped so that only this packet goes out.
        mSerialPort.DiscardOutBuffer()
        Try
            mSerialPort.Write(buf, 0, buf.Length)
        Catch ex As IO.IOException
            CloseCOM()
            Exit Sub
        End Try
        ' BeginSend runs only after a successful write. The timestamp then starts the interval for
        ' the next packet.
        oComm.BeginSend()
        mSendTime = Date.Now

        oConInfo = oComm.ConnInfo
        oEvents.RaiseSendEvent(oConInfo, buf)
        ' Adds or removes watch-list entries when the sent command starts or stops watching.
        CheckWatchCommand(oComm)
        buf = Nothing

        ' tConnSending makes CheckState read replies and check the head command's timeout on the
        ' following passes.
        mState = e_ConnState.tConnSending

        oComm.RaiseCommandEvent(oEvents)

        ' A command that reports itself over right after sending is dequeued at once, and the
        ' channel returns to connected.
        If oComm.IsCommandOver() Then
            oComm = Nothing
            mCommands.RemoveAt(0)
            mState = e_ConnState.tConnConnected
            Exit Sub
        End If

        oComm = Nothing
    End Sub
#End Region

End Class
End Namespace
