Imports QuabeRix.Connect

' Mono's runtime crashes when test methods compile in parallel: one test at a time in this assembly.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>006's connections against the device stand-in (an FC8900 controller).</summary>
Public Class ConnectionTests
    ''' <summary>
    ''' The serial number the device started by Start reports, and the one every ConnectInfo built
    ''' by Info expects; the ReadSN tests compare the achieved value against it.
    ''' </summary>
    Private Const SN As String = "FC-8900A00000002"

    ''' <summary>Starts the device stand-in (an FC8900 with SN) reached as sHow says, e.g. "--tcp 0".</summary>
    Private Shared Function Start(sHow As String) As DeviceStandIn
        ' Family and SN are fixed here, so callers pass only the transport switch.
        ' DeviceStandIn.Start returns once the process prints READY, and Port is parsed from that
        ' line.
        Return DeviceStandIn.Start("--family FC8900 --sn " & SN & " " & sHow)
    End Function

    ''' <summary>The FC8900 with SN, reached by iType (at iPort where that takes one).</summary>
    Private Shared Function Info(iPort As Integer, iType As ConnectInfo.e_ConnectType) As ConnectInfo
        Dim oInfo = Family.Info(iPort, SN, ConnectInfo.e_EquptType.FC8900)
        oInfo.ConnType = iType
        Return oInfo
    End Function

    <Fact>
    Public Sub SerialLine()
        ' Using disposes its resources in reverse order: the Link releases ConnectMain first, then
        ' the device process is killed, and the pty goes last.
        Using p = SerialPty.Start(), d = Start("--serial " & p.DevicePath), l As New Link
            ' Port 0 is passed because a serial link has no network port; the serial port number
            ' comes from the pty on the next line.
            Dim oInfo = Info(0, ConnectInfo.e_ConnectType.OnComm)
            oInfo.CommPort = p.PortNumber
            ' Achieved asserts that the command was queued, skips any Watch events, and fails
            ' unless the next event is Achieve; it returns that event's value, here the SN string.
            Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False)))
        End Using
    End Sub

    <Fact>
    Public Sub Udp()
        Using d = Start("--udp 0"), l As New Link
            Dim oInfo = Info(d.Port, ConnectInfo.e_ConnectType.OnUDP)
            Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False)))
            ' A host with only an IPv6 address can't be reached on the IPv4 socket: reported, not thrown.
            oInfo.IP = "::1"
            ' ReadSN still returns True because the command is queued. The failure arrives later
            ' as a ConnectError event, not as an exception.
            Assert.True(l.Main.ReadSN(oInfo, False))
            Assert.Equal("ConnectError", l.NextEvent().Item1)
            ' Switching back to IPv4 checks that the same ConnectInfo and ConnectMain still work
            ' after the failed attempt.
            oInfo.IP = "127.0.0.1"
            Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False)))
        End Using
    End Sub

    ''' <summary>
    ''' Binding loopback port 0 lets the OS choose an unused port. The number is read and the
    ''' listener closed, so the caller can bind that port or leave it unanswered.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return iPort
    End Function

    <Fact>
    Public Sub TcpClientByHostNameAnswersCommandsInARow()
        Using d = Start("--tcp 0"), l As New Link
            Dim oInfo = Info(d.Port, ConnectInfo.e_ConnectType.OnTCPClient)
            ' A host name instead of a dotted address makes the client resolve it before
            ' connecting.
            oInfo.IP = "localhost"
            ' Five rounds of two different commands on one ConnectInfo check that replies stay
            ' matched to their commands. Each Achieved must see its Achieve before the next
            ' command is queued.
            For i As Integer = 1 To 5
                Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False)))
                Assert.IsType(Of Date)(l.Achieved(l.Main.ReadTime(oInfo)))
            Next
        End Using
    End Sub

    ''' <summary>The example (a fresh process each run, as a user runs it) against a port where nobody listens.</summary>
    <Fact>
    Public Sub RefusedConnectEndsInConnectErrorEveryTime()
        ' FreePort's listener is already closed, so connects to this port are refused.
        Dim iPort As Integer = FreePort()
        ' RepoPath walks up from the test's base directory to the folder holding CardSystem.slnx
        ' and builds the path from there.
        Dim sExample As String = DeviceStandIn.RepoPath("006_QuabeRix", "example", "bin", "Debug", "net48", "Example.exe")
        ' Sixty separate processes each make a fresh first connect, so an outcome that differs
        ' from run to run fails one of them.
        For i As Integer = 1 To 60
            ' The arguments are host, port and SN. The exe path is quoted so spaces in it survive,
            ' and output is redirected so it can be read back.
            Dim p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", $"""{sExample}"" 127.0.0.1 {iPort} {SN}") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' ReadToEnd blocks until the process closes stdout, so the whole output is checked;
            ' WaitForExit then reaps the process before the next run.
            Assert.StartsWith("connection failed", p.StandardOutput.ReadToEnd())
            p.WaitForExit()
        Next
    End Sub

    <Fact>
    Public Sub RefusedListenThenReleaseClosesTheRest()
        ' Listening on any address holds iBusy, so BeginListen's bind to it fails.
        Dim oBusy As New Net.Sockets.TcpListener(Net.IPAddress.Any, 0)
        oBusy.Start()
        Dim iBusy As Integer = CType(oBusy.LocalEndpoint, Net.IPEndPoint).Port
        ' No Using here, because Dispose must run at a chosen point: before iPort is bound again.
        Dim l As New Link, iPort As Integer = FreePort()
        Assert.True(l.Main.BeginListen(iPort))
        ' A failed bind is reported in two ways: BeginListen returns False and ConnectError is
        ' raised.
        Assert.False(l.Main.BeginListen(iBusy))
        Assert.Equal("ConnectError", l.NextEvent().Item1)
        ' Release must close the listener that succeeded on iPort; if it stays open, the bind of
        ' iPort below throws and the test fails.
        l.Dispose()
        oBusy.Stop()
        Dim oAgain As New Net.Sockets.TcpListener(Net.IPAddress.Any, iPort)
        oAgain.Start()
        oAgain.Stop()
    End Sub

    <Fact>
    Public Sub TcpServerReceivesDevice()
        Using l As New Link
            Dim iPort As Integer = FreePort()
            ' ConnectMain listens as a TCP server, and the device is started with --connect so
            ' that it dials in.
            Assert.True(l.Main.BeginListen(iPort))
            Using d = Start("--connect 127.0.0.1:" & iPort)
                ' The device's connection shows up as a Watch event whose value is Link's
                ' (ConnectInfo, bytes) tuple; that ConnectInfo carries the server connection type.
                Dim e = l.NextEvent()
                Assert.Equal("Watch", e.Item1)
                Assert.Equal(ConnectInfo.e_ConnectType.OnTCPServer, CType(e.Item3, Tuple(Of ConnectInfo, Byte())).Item1.ConnType)
                ' The client is counted while the device is still running, inside its Using;
                ' StopListen runs after the device exits.
                Assert.Equal(1, l.Main.GetClientCount(iPort))
            End Using
            l.Main.StopListen(iPort)
        End Using
    End Sub

    <Fact>
    Public Sub IOCPServerSendsCommandToDevice()
        Using l As New Link
            Dim iPort As Integer = FreePort()
            Assert.True(l.Main.BeginListen_IOCP(New Net.IPEndPoint(Net.IPAddress.Loopback, iPort)))
            ' The verification callback is keyed by the port as a UShort and accepts only when its
            ' third argument equals 16.
            l.Main.RegClientVerificationCallBlack(CUShort(iPort), Function(c, b, n) n = 16)
            Using d = Start("--connect 127.0.0.1:" & iPort)
                Dim e = l.NextEvent()
                Assert.Equal("Watch", e.Item1)
                ' The ClientHandle in the Watch event's ConnectInfo identifies the accepted
                ' socket. Copying it into an IOCPClient ConnectInfo sends ReadSN to that device,
                ' so port 0 is unused.
                Dim oClient As ConnectInfo = CType(e.Item3, Tuple(Of ConnectInfo, Byte())).Item1
                Dim oInfo = Info(0, ConnectInfo.e_ConnectType.OnIOCPClient)
                oInfo.ClientHandle = oClient.ClientHandle
                Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False)))
            End Using
            l.Main.StopListen_IOCP(iPort)
        End Using
    End Sub

    <Fact>
    Public Sub IOCPServerWithoutVerificationCallbackRegistersDevice()
        Using l As New Link
            Dim iPort As Integer = FreePort()
            Assert.True(l.Main.BeginListen_IOCP(New Net.IPEndPoint(Net.IPAddress.Loopback, iPort)))
            Using d = Start("--connect 127.0.0.1:" & iPort)
                ' The device's serial packet alone registers it (event 37), and it is not timed out.
                Dim e = l.NextEvent()
                Assert.Equal(Tuple.Create("Watch", 37), Tuple.Create(e.Item1, e.Item2))
                Dim oInfo = Info(0, ConnectInfo.e_ConnectType.OnIOCPClient)
                ' Without a callback, the handle still arrives in the event and commands can be
                ' sent by it.
                oInfo.ClientHandle = CType(e.Item3, Tuple(Of ConnectInfo, Byte())).Item1.ClientHandle
                Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False)))
            End Using
            l.Main.StopListen_IOCP(iPort)
        End Using
    End Sub

    <Fact>
    Public Sub WebSocketClientAndServerConnect()
        Using l As New Link
            Dim iPort As Integer = FreePort()
            Assert.True(l.Main.BeginListen_IOCP(New Net.IPEndPoint(Net.IPAddress.Loopback, iPort)))
            ' Each side sets its own event from its OnOpen callback, which may run on another
            ' thread; the test waits up to 10 s for each.
            Dim oServerSide As New Threading.ManualResetEvent(False), oClientSide As New Threading.ManualResetEvent(False)
            ' WebSocket handling is turned on for the IOCP listener on this port. The client in
            ' the next line connects to that same listener, so one ConnectMain is both ends.
            l.Main.SetOpenWebSocketServer(CUShort(iPort), True, Sub(w) oServerSide.Set())
            l.Main.WebSocketOpen("127.0.0.1", iPort, New WebSocket.WebSocketConnectCallBlack With {.OnOpen = Sub(w) oClientSide.Set()})
            Assert.True(oServerSide.WaitOne(10000), "server side")
            Assert.True(oClientSide.WaitOne(10000), "client side")
            l.Main.StopListen_IOCP(iPort)
        End Using
    End Sub

    <Fact>
    Public Sub WebSocketServerJoinsAFrameHeaderSplitOverTwoReceives()
        Using l As New Link
            Dim iPort As Integer = FreePort()
            Assert.True(l.Main.BeginListen_IOCP(New Net.IPEndPoint(Net.IPAddress.Loopback, iPort)))
            Dim oMessages As New Concurrent.BlockingCollection(Of String)
            ' OnMessage is attached in the open callback, so it is set on the server-side
            ' connection before any frame is read. Messages go into a blocking collection the test
            ' waits on.
            l.Main.SetOpenWebSocketServer(CUShort(iPort), True, Sub(w) w.OnMessage = Sub(x As WebSocket.WebSocketDetils, ByRef s As String) oMessages.Add(s))
            Using c As New Net.Sockets.TcpClient("127.0.0.1", iPort), st = c.GetStream()
                Dim bHello = Text.Encoding.ASCII.GetBytes("GET / HTTP/1.1" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Sec-WebSocket-Key: dGhlIHNhbXBsZSBub25jZQ==" & vbCrLf & vbCrLf)
                st.Write(bHello, 0, bHello.Length)
                Dim bAnswer(1023) As Byte
                ' The server must answer 101 to the upgrade before any frame is sent; the first
                ' Read is taken as the start of that answer.
                Assert.StartsWith("HTTP/1.1 101", Text.Encoding.ASCII.GetString(bAnswer, 0, st.Read(bAnswer, 0, bAnswer.Length)))
                ' "hi" masked with 1 2 3 4; the first two header bytes arrive alone.
                Dim bFrame As Byte() = {&H81, &H82, 1, 2, 3, 4, AscW("h"c) Xor 1, AscW("i"c) Xor 2}
                ' &H81 marks a final text frame, and &H82 a masked payload of length 2. These two
                ' bytes go alone, so the server's first receive has a header without its mask.
                st.Write(bFrame, 0, 2)
                ' The pause makes the two writes arrive as separate receives instead of being
                ' merged.
                Threading.Thread.Sleep(200)
                st.Write(bFrame, 2, bFrame.Length - 2)
                Dim s As String = Nothing
                ' The server must keep the two header bytes until the rest arrives, then unmask
                ' "h" Xor 1 and "i" Xor 2 back to "hi".
                Assert.True(oMessages.TryTake(s, 10000), "no message")
                Assert.Equal("hi", s)
            End Using
            l.Main.StopListen_IOCP(iPort)
        End Using
    End Sub

    <Fact>
    Public Sub OfflineFileGathersCommandBytes()
        Using l As New Link
            ' With OnFile, commands are gathered into a buffer rather than sent, so no device is
            ' started and port 0 goes unused.
            Dim oInfo = FC8900Tests.TcpInfo(0)
            oInfo.ConnType = ConnectInfo.e_ConnectType.OnFile
            Assert.True(l.Main.WriteRecordMode(oInfo, 5))
            Assert.True(l.Main.WriteConnPassword(oInfo, "0A0B0C0D"))
            ' The buffer holds both commands' data in order: record mode 5, then the hex password
            ' "0A0B0C0D" as the four bytes 0A 0B 0C 0D.
            Assert.Equal(New Byte() {5, &HA, &HB, &HC, &HD}, l.Main.GetFileBuffData())
        End Using
    End Sub

    <Fact>
    Public Sub SendByteDataRoundTrip()
        Using d = Start("--tcp 0"), l As New Link
            Dim oInfo = Info(d.Port, ConnectInfo.e_ConnectType.OnTCPClient)
            ' A request built directly from FC8800PacketData. Its reply must carry the same Code
            ' and have the SN as its data.
            Dim oRequest As New Packet.FC8800Packet.FC8800Packet(oInfo, New Packet.FC8800Packet.FC8800PacketData(1, 2, 0, 0, Nothing))
            Dim oReply As New Concurrent.BlockingCollection(Of Byte())
            ' SendByteData skips the named commands. The callback gets the raw reply as count
            ' bytes of b from offset; setting bOver ends the exchange, and bSendNew and bNew are
            ' left untouched.
            l.Main.SendByteData(oInfo, oRequest.PacketData,
                Sub(b As Byte(), offset As Integer, count As Integer, ByRef bSendNew As Boolean, ByRef bOver As Boolean, ByRef bNew As Byte())
                    ' Only count bytes of b from offset belong to this reply, so just that slice
                    ' is copied.
                    oReply.Add(b.Skip(offset).Take(count).ToArray)
                    bOver = True
                End Sub)
            Dim bReply As Byte() = Nothing
            Assert.True(oReply.TryTake(bReply, 10000))
            Dim oList As New List(Of Packet.INPacket)
            Assert.True(New Packet.FC8800Packet.FC8800PacketDecompile().DeCompile(bReply, 0, bReply.Length, oList, Nothing))
            Assert.Equal(oRequest.Code, oList(0).Code)
            Assert.Equal(SN, Text.Encoding.ASCII.GetString(oList(0).Data.CmdData))
        End Using
    End Sub
End Class
