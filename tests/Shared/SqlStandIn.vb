' Test helper: starts the SQL Server stand-in (stubs/SqlServer/bin/Debug/net48/SqlServer.exe, built through a
' ProjectReference with ReferenceOutputAssembly=false) with Mono on a free port and a fresh temp data folder;
' Dispose stops it and deletes the folder.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class SqlStandIn
    Implements IDisposable

    Private mProcess As Process
    Public Property Port As Integer
    Public Property DataDir As String
    ''' <summary>
    ''' These credentials and the default database form ConnectionString.
    ''' </summary>
    Public ReadOnly Property User As String = "Admin"
    Public ReadOnly Property Password As String = "123"

    Public ReadOnly Property Server As String
        Get
            ' Uses the "host,port" form that SQL Server clients read as a port number.
            Return "127.0.0.1," & Port
        End Get
    End Property

    Public Function ConnectionString(Optional db As String = "Card3500") As String
        Return "server=" & Server & ";database=" & db & ";uid=" & User & ";password=" & Password & ";Connect Timeout=10"
    End Function

    Public Shared Function Start() As SqlStandIn
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs up from the base directory until it reaches the folder that holds
        ' CardSystem.slnx, from which the exe path is built.
        While Not File.Exists(Path.Combine(dir, "CardSystem.slnx"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim exe = Path.Combine(dir, "stubs", "SqlServer", "bin", "Debug", "net48", "SqlServer.exe")
        ' Binding to port 0 takes a free port. The listener is stopped again before the process
        ' starts, so the server process can bind to that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim s As New SqlStandIn With {.Port = CType(l.LocalEndpoint, IPEndPoint).Port,
            .DataDir = Path.Combine(Path.GetTempPath(), "sqlstandin-" & Guid.NewGuid().ToString("N"))}
        l.Stop()
        s.mProcess = Process.Start(New ProcessStartInfo("mono", """" & exe & """ --port " & s.Port & " --data """ & s.DataDir & """") With {.UseShellExecute = False})
        ' Tries to connect every 100 ms and returns once a connection succeeds. It gives up after
        ' 30 seconds, or sooner if the process exits, and then disposes before throwing.
        Dim until = DateTime.Now.AddSeconds(30)
        Do
            Try
                Using c As New TcpClient()
                    c.Connect(IPAddress.Loopback, s.Port)
                End Using
                Return s
            Catch ex As SocketException
                If DateTime.Now > until OrElse s.mProcess.HasExited Then s.Dispose() : Throw New TimeoutException("SQL Server stand-in did not start")
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The process is killed only if it is still running, and the wait caps Dispose at five
            ' seconds.
            If Not mProcess.HasExited Then mProcess.Kill()
            mProcess.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
        Try
            ' An IOException, including a folder that was never created, is ignored so that
            ' Dispose does not fail.
            Directory.Delete(DataDir, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
