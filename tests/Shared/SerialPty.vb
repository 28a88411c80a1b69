' Test helper standing in for a serial cable: a socat pty pair (as stubs/SerialPty/pair.sh makes it). DIR\COMn is the
' program's end (Mono opens "COMn" relative to the working directory), DevicePath the device's end. Mono's SerialPort
' opens the pty only with stubs/SerialPty/libserialpty.so in LD_PRELOAD (stubs/test.sh sets it).
Public Class SerialPty : Implements IDisposable

    Private Shared ReadOnly Lock As New Object
    Private mSocat As Diagnostics.Process

    Public Property PortNumber As Integer
    Public Property PortName As String
    Public Property PortPath As String
    Public Property DevicePath As String

    ''' <summary>Starts a pair whose COMn link is in dir (default: the working directory), n the first free from 2.</summary>
    Public Shared Function Start(Optional dir As String = Nothing) As SerialPty
        If If(Environment.GetEnvironmentVariable("LD_PRELOAD"), "").Contains("libserialpty") = False Then
            Throw New InvalidOperationException("LD_PRELOAD must name stubs/SerialPty/libserialpty.so (run bash stubs/test.sh)")
        End If
        dir = IO.Path.GetFullPath(If(dir, Environment.CurrentDirectory))
        Dim p As New SerialPty
        SyncLock Lock
            p.PortNumber = 2
            Do While IO.File.Exists(IO.Path.Combine(dir, "COM" & p.PortNumber)) OrElse IO.File.Exists(IO.Path.Combine(dir, "COM" & p.PortNumber & ".dev"))
                p.PortNumber += 1
            Loop
            p.PortName = "COM" & p.PortNumber
            p.PortPath = IO.Path.Combine(dir, p.PortName)
            p.DevicePath = p.PortPath & ".dev"
            p.mSocat = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("socat",
                String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={1}", p.PortPath, p.DevicePath)) With {.UseShellExecute = False})
            For i As Integer = 1 To 50
                If IO.File.Exists(p.PortPath) AndAlso IO.File.Exists(p.DevicePath) Then Exit For
                Threading.Thread.Sleep(100)
            Next
        End SyncLock
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSocat Is Nothing Then Return
        Try
            mSocat.Kill()
            mSocat.WaitForExit(2000)
        Catch ex As InvalidOperationException
        End Try
        ' Killed, socat leaves its links behind.
        IO.File.Delete(PortPath)
        IO.File.Delete(DevicePath)
        mSocat = Nothing
    End Sub

End Class
