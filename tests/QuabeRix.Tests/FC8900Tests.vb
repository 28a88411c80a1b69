Imports QuabeRix.Connect

''' <summary>The FC8900 controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FC8900Tests
    Inherits ControllerTests
    ''' <summary>
    ''' A constant, so that the Shared TcpInfo can use it without an instance; SN returns the same
    ''' value.
    ''' </summary>
    Private Const FC8900SN As String = "FC-8900A00000001"
    Protected Overrides ReadOnly Property Family As String = "FC8900"
    Protected Overrides ReadOnly Property SN As String = FC8900SN
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.FC8900
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New FC8900.FC8900Card With {.ma = iCard}
    End Function

    ''' <summary>
    ''' Shared, so ConnectionTests.OfflineFileGathersCommandBytes can get an FC8900 ConnectInfo
    ''' without a test instance.
    ''' </summary>
    Friend Shared Function TcpInfo(iPort As Integer) As ConnectInfo
        Return Global.QuabeRix.Tests.Family.Info(iPort, FC8900SN, ConnectInfo.e_EquptType.FC8900)
    End Function

    <Fact>
    Public Sub WrongPasswordRaisesPasswordError()
        ' The device is started with password 11223344 while Info sends FFFFFFFF, and the first
        ' event must be PasswordError, not Achieve.
        Using d = Start("--password 11223344"), l As New Link
            Assert.True(l.Main.ReadSN(Info(d.Port), False))
            Assert.Equal("PasswordError", l.NextEvent().Item1)
        End Using
    End Sub

    <Fact>
    Public Sub SilentDeviceRaisesCommandTimeout()
        ' The device's SN differs from FC8900SN, which TcpInfo asks for; after the 1000 ms timeout
        ' and 2 restarts set by Family.Info, the event must be Timeout.
        Using d = DeviceStandIn.Start("--family FC8900 --sn FC-8900A99999999 --tcp 0"), l As New Link
            Assert.True(l.Main.ReadSN(TcpInfo(d.Port), False))
            Assert.Equal("Timeout", l.NextEvent().Item1)
        End Using
    End Sub

    <Fact>
    Public Sub ParametersReadFreshAndRoundTrip()
        Using d = Start(), l As New Link
            Dim o = Info(d.Port)
            ' Fresh values come first: zero interval, zero alarm time, a 92-byte system block, 4
            ' zero reader bytes and TCP port 0.
            Assert.Equal(0US, l.Run(o, "ReadReaderIntervalTime"))
            Assert.Equal(0, CInt(l.Run(o, "ReadTheftAlarmPar").AlarmTime))
            Assert.Equal(92, l.Run(o, "ReadSystemPar").Data.Length)
            Assert.Equal(New Byte(3) {}, l.Run(o, "GetReaderInfo"))
            Assert.Equal(0US, l.Run(o, "GetTCPInfo", False).TCPPort)
            l.Run(o, "WriteReaderIntervalTime", 7US)
            Assert.Equal(7US, l.Run(o, "ReadReaderIntervalTime"))
            l.Run(o, "WriteTheftAlarmPar", True, CByte(10), CByte(20), "1234", "5678", 60US)
            Assert.Equal(60, CInt(l.Run(o, "ReadTheftAlarmPar").AlarmTime))
            ' Writes from a raw buffer report their own command.
            Assert.True(l.Main.Command(o, "WriteTheftAlarmParByBuf", New Byte(12) {}))
            ' Item2 is the command code, so the buffer form must report the same code as the typed
            ' write.
            Assert.Equal(CInt(ConnectMain.eCommandCode.cmdWriteTheftAlarmPar), l.NextEvent().Item2)
            Assert.True(l.Main.Command(o, "WriteReadCardSpeakByBuf", New Byte(9) {}))
            Assert.Equal(CInt(ConnectMain.eCommandCode.cmdWriteReadCardSpeak), l.NextEvent().Item2)
            l.Run(o, "WriteEquptDeadline", 300L)
            Assert.Equal(300, CInt(l.Run(o, "ReadEquptDeadline")))
            l.Run(o, "WriteAutoTimeRepair", CByte(1), CByte(5))
            Assert.Equal(CByte(5), l.Run(o, "ReadAutoTimeRepair").RepairTime)
            l.Run(o, "SetKeepAliveInterval", 30US)
            ' 30 comes back as two bytes, high byte first: 0, 30.
            Assert.Equal(New Byte() {0, 30}, l.Run(o, "GetKeepAliveInterval"))
            l.Run(o, "SetRelayHoldTime", CByte(1), 9US)
            Assert.Equal(9, CInt(l.Run(o, "GetRelayHoldTime", CByte(1)).Times))
            ' An empty oAll reads all 64 groups, and bOne False skips reading group 5 alone.
            TimeGroupRoundTrip(l, o, {}, False)
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareUpload()
        Using d = Start(), l As New Link
            ' The stand-in answers 1 only when the CRC matches the bytes it received, the first one included.
            Dim bFile As Byte() = Enumerable.Range(0, 1500).Select(Function(i) CByte((i + 1) And 255)).ToArray
            ' The bytes run 1 to 255, then wrap: i = 255 gives 256 And 255 = 0. So the first byte
            ' is 1, and a dropped first byte changes the CRC.
            Assert.Equal(CByte(1), l.Run(Info(d.Port), "UploadSoftwareFile", bFile))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingDoorPasswordsCountsEachFrameOnce()
        Using d = Start(), l As New Link
            Dim o = Info(d.Port), oProgress As New Concurrent.ConcurrentBag(Of Long)
            ' SendProcess reports progress values, which are collected from whichever thread calls
            ' it.
            o.SendProcess = Sub(i, c, v, m) oProgress.Add(v)
            ' 121 passwords go out as frames of 60, 60 and 1.
            Dim oList = Enumerable.Range(1, 121).Select(Function(i) New DoorPassword With {.Password = CStr(i)}).ToList
            l.Run(o, "DeleteDoorPasswordList", oList)
            Dim sw = Stopwatch.StartNew()
            ' Progress may still arrive after the Achieve, so the test polls up to 5 s for the
            ' final 121.
            Do While Not oProgress.Contains(121L) AndAlso sw.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(20)
            Loop
            ' Sorted and without duplicates, progress must be 0, 60, 120, 121: each of the three
            ' frames is counted once, 60 + 60 + 1.
            Assert.Equal({0L, 60L, 120L, 121L}, oProgress.OrderBy(Function(v) v).Distinct)
        End Using
    End Sub
End Class
