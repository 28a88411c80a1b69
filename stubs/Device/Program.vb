' Stand-in for a device on the wire (no controller or reader can be had here): plays one device of a
' family over TCP (listening), UDP, a serial line (the device's end of a socat pty pair) or a TCP
' connection out to a server (announcing its SN first), and pushes records while watch is on.
'   Device.exe --family FC8900 --sn SN [--password P] [--addr N] [--records N] [--watch-ms N]
'              (--tcp PORT | --udp PORT | --serial PATH | --connect HOST:PORT)
' Port 0 takes a free port; the first line printed is "READY <port>" once the device listens.
' The password is by default the family's blank one (FFFFFFFFFFFFFFFF for POS and SafeHouse, else FFFFFFFF).
Imports System.Net
Imports System.Net.Sockets

Module Program
    Private mDevice As FamilyDevice
    Private mSend As Action(Of Byte())

    Function Main(args As String()) As Integer
        Dim a As New Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 2 Step 2
            a(args(i).TrimStart("-"c).ToLowerInvariant) = args(i + 1)
        Next
        mDevice = NewDevice(If(a.ContainsKey("family"), a("family"), "FC8900"))
        If mDevice Is Nothing Then Console.Error.WriteLine("unknown family") : Return 2
        If a.ContainsKey("sn") Then mDevice.SN = a("sn")
        If a.ContainsKey("password") Then mDevice.Password = a("password")
        If a.ContainsKey("addr") Then mDevice.Addr = CInt(a("addr"))
        If a.ContainsKey("records") Then mDevice.AddRecords(CInt(a("records")))
        Dim iWatchMs As Integer = If(a.ContainsKey("watch-ms"), CInt(a("watch-ms")), 1000)
        Dim oWatch As New Threading.Thread(Sub() WatchLoop(iWatchMs)) With {.IsBackground = True}
        oWatch.Start()

        If a.ContainsKey("tcp") Then
            Dim oListener As New TcpListener(IPAddress.Loopback, CInt(a("tcp")))
            oListener.Start()
            Ready(CType(oListener.LocalEndpoint, IPEndPoint).Port)
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                Dim t As New Threading.Thread(Sub() Serve(oClient.GetStream())) With {.IsBackground = True}
                t.Start()
            Loop
        ElseIf a.ContainsKey("connect") Then
            Dim s As String() = a("connect").Split(":"c)
            Dim oClient As New TcpClient(s(0), CInt(s(1)))
            ' A device connecting to a server first announces its 16-byte SN.
            oClient.GetStream().Write(Text.Encoding.ASCII.GetBytes(mDevice.SN), 0, mDevice.SN.Length)
            Ready(CType(oClient.Client.LocalEndPoint, IPEndPoint).Port)
            Serve(oClient.GetStream())
        ElseIf a.ContainsKey("udp") Then
            Dim oUdp As New UdpClient(New IPEndPoint(IPAddress.Loopback, CInt(a("udp"))))
            Ready(CType(oUdp.Client.LocalEndPoint, IPEndPoint).Port)
            Do
                Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
                Dim b As Byte() = oUdp.Receive(oFrom)
                Dim oPeer As IPEndPoint = oFrom
                mSend = Sub(r) oUdp.Send(r, r.Length, oPeer)
                Answer(b, b.Length)
            Loop
        ElseIf a.ContainsKey("serial") Then
            Using oPort As New IO.FileStream(a("serial"), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite, 1)
                Ready(0)
                Serve(oPort)
            End Using
        End If
        Return 0
    End Function

    ''' <summary>The device of a family. Add a family here with its class.</summary>
    Private Function NewDevice(sFamily As String) As FamilyDevice
        Select Case sFamily.ToUpperInvariant
            Case "FC8900" : Return New FC8900Device
            Case "FC8832" : Return New FC8832Device
            Case "FC989M" : Return New FC989MDevice
            Case "WATER" : Return New WaterDevice
            Case "POS" : Return New POSDevice
            Case "FC532M" : Return New FC532MDevice
            Case "SAFEHOUSE" : Return New SafeHouseDevice
            Case "LANCONVERTER" : Return New LANConverterDevice
            Case "LANCONVERTERV2" : Return New LANConverterV2Device
            Case "AUTOTESTCONTROL" : Return New AutoTestControlDevice
            Case "RALVIRIO" : Return New RALVIRIODevice
            Case "BLUETOOTHREADER" : Return New BluetoothReaderDevice
        End Select
        Return Nothing
    End Function

    Private Sub Ready(iPort As Integer)
        Console.WriteLine("READY " & iPort)
        Console.Out.Flush()
    End Sub

    Private Sub Serve(oStream As IO.Stream)
        Dim oLock As New Object
        mSend = Sub(r)
                    SyncLock oLock
                        oStream.Write(r, 0, r.Length)
                        oStream.Flush()
                    End SyncLock
                End Sub
        Dim b As Byte() = New Byte(4095) {}
        Try
            Do
                Dim n As Integer = oStream.Read(b, 0, b.Length)
                If n <= 0 Then Exit Do
                Answer(b, n)
            Loop
        Catch ex As IO.IOException
        End Try
    End Sub

    ''' <summary>Answers received bytes; a pushed record waits until the replies are out.</summary>
    Private Sub Answer(b As Byte(), n As Integer)
        SyncLock mDevice
            For Each r In mDevice.Receive(b, n)
                mSend(r)
            Next
        End SyncLock
    End Sub

    Private Sub WatchLoop(iMs As Integer)
        Do
            Threading.Thread.Sleep(iMs)
            SyncLock mDevice
                Dim oSend As Action(Of Byte()) = mSend
                Dim r As Byte() = mDevice.WatchFrame()
                If r IsNot Nothing AndAlso oSend IsNot Nothing Then
                    Try
                        oSend(r)
                    Catch ex As Exception
                    End Try
                End If
            End SyncLock
        Loop
    End Sub
End Module
