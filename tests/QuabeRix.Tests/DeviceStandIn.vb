' Test helper: starts the device stand-in (stubs/Device) on a free port and stops it on Dispose.
Public Class DeviceStandIn : Implements IDisposable
    Private mProcess As Diagnostics.Process
    Public Property Port As Integer

    ''' <summary>args e.g. "--family FC8900 --sn ... --tcp 0"; returns once the device reports READY.</summary>
    Public Shared Function Start(args As String) As DeviceStandIn
        Dim sExe As String = RepoPath("stubs", "Device", "bin", "Debug", "net48", "Device.exe")
        Dim d As New DeviceStandIn
        d.mProcess = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & sExe & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim sLine As String = d.mProcess.StandardOutput.ReadLine()
        If sLine Is Nothing OrElse Not sLine.StartsWith("READY") Then Throw New InvalidOperationException("device stand-in did not start")
        d.Port = CInt(sLine.Substring(6))
        Return d
    End Function

    ''' <summary>A path in the repository (the folder holding CardSystem.slnx).</summary>
    Public Shared Function RepoPath(ParamArray sParts() As String) As String
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(sDir, "CardSystem.slnx"))
            sDir = IO.Path.GetDirectoryName(sDir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Return IO.Path.Combine({sDir}.Concat(sParts).ToArray)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            mProcess.Kill()
            mProcess.WaitForExit(2000)
        Catch ex As InvalidOperationException
        End Try
    End Sub
End Class

''' <summary>A ConnectMain whose events are queued so a test can wait for the next one.</summary>
Public Class Link : Implements IDisposable
    Public ReadOnly Main As New ConnectMain
    Private ReadOnly mEvents As New Concurrent.BlockingCollection(Of Tuple(Of String, Integer, Object))

    Public Sub New()
        AddHandler Main.CommandAchieve, Sub(i, c, v) mEvents.Add(Tuple.Create("Achieve", c, v))
        AddHandler Main.CommandTimeout, Sub(i, c, s, v) mEvents.Add(Tuple.Create("Timeout", c, v))
        AddHandler Main.PasswordError, Sub(i, c, v) mEvents.Add(Tuple.Create("PasswordError", c, v))
        AddHandler Main.ConnectError, Sub(i, c, v) mEvents.Add(Tuple.Create("ConnectError", c, v))
        AddHandler Main.WatchEvent, Sub(i, c, b) mEvents.Add(Tuple.Create("Watch", c, CObj(Tuple.Create(i, b))))
    End Sub

    ''' <summary>The next event (kind, command code, value), Nothing after iMs.</summary>
    Public Function NextEvent(Optional iMs As Integer = 15000) As Tuple(Of String, Integer, Object)
        Dim e As Tuple(Of String, Integer, Object) = Nothing
        mEvents.TryTake(e, iMs)
        Return e
    End Function

    ''' <summary>Waits for the command's achieve event (records a device pushes meanwhile are passed over) and returns its value.</summary>
    Public Function Achieved(bQueued As Boolean) As Object
        Assert.True(bQueued, "command not queued")
        Dim e = NextEvent()
        Do While e IsNot Nothing AndAlso e.Item1 = "Watch"
            e = NextEvent()
        Loop
        Assert.NotNull(e)
        Assert.True(e.Item1 = "Achieve", e.Item1 & " of command " & e.Item2 & ": " & Convert.ToString(e.Item3))
        Return e.Item3
    End Function

    ''' <summary>Runs a command by its name (ConnectMain.Command) and returns its achieved value.</summary>
    Public Function Run(oInfo As Connect.ConnectInfo, sCommand As String, ParamArray oPar() As Object) As Object
        Return Achieved(Main.Command(oInfo, sCommand, oPar))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Main.Release()
    End Sub
End Class
