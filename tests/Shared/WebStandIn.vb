' Test helper: starts the web-service stand-in (stubs/WebService, built beside this repository's solution) with mono
' on a free port and waits until it answers; Dispose stops it. Link it with <Compile Include="..\Shared\WebStandIn.vb" />.
Public Class WebStandIn : Implements IDisposable

    Private mProcess As Diagnostics.Process

    Public Property Port As Integer

    ''' <summary>"http://127.0.0.1:port/"; a part's APIs are under BaseUrl &amp; "002/" and so on.</summary>
    Public ReadOnly Property BaseUrl As String
        Get
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    Public Shared Function Start() As WebStandIn
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(dir, "CardSystem.slnx"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Dim exe = IO.Path.Combine(dir, "stubs", "WebService", "bin", "Debug", "net48", "WebService.exe")
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim w As New WebStandIn With {.Port = CType(free.LocalEndpoint, Net.IPEndPoint).Port}
        free.Stop()
        w.mProcess = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & exe & """ --port " & w.Port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        w.mProcess.BeginOutputReadLine()
        For i As Integer = 1 To 100
            Try
                Using c As New Net.WebClient()
                    c.DownloadString(w.BaseUrl & "received")
                End Using
                Return w
            Catch ex As Net.WebException
                Threading.Thread.Sleep(100)
            End Try
        Next
        w.Dispose()
        Throw New InvalidOperationException("the web stand-in did not answer on port " & w.Port)
    End Function

    ''' <summary>What the stand-in has received so far, one line per request.</summary>
    Public Function Received() As String
        Using c As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            Return c.DownloadString(BaseUrl & "received")
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mProcess Is Nothing Then Return
        Try
            mProcess.Kill()
            mProcess.WaitForExit(2000)
        Catch ex As InvalidOperationException
        End Try
        mProcess = Nothing
    End Sub

End Class
