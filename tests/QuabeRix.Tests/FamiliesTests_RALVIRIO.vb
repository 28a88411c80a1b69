Imports QuabeRix.Connect

''' <summary>The RALVIRIO printer's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_RALVIRIO
    Private Const SN As String = "RALVIRIO00000001"

    ''' <summary>
    ''' The serial and type are fixed here, and the port comes from the running device.
    ''' </summary>
    Private Shared Function Info(d As DeviceStandIn) As ConnectInfo
        Return Family.Info(d.Port, SN, ConnectInfo.e_EquptType.RALVIRIO)
    End Function

    <Fact>
    Public Sub ConnectBaudRateAndPrint()
        ' Unlike the LAN converters, the device is started without a --sn argument.
        Using d = DeviceStandIn.Start("--family RALVIRIO --tcp 0"), l As New Link
            l.Run(Info(d), "Connect")
            l.Run(Info(d), "SetBaudRate", CByte(1))
            ' The test makes no asserts; connecting, setting the baud rate and printing a
            ' non-ASCII string only have to complete.
            l.Run(Info(d), "PrintString", "打印")
        End Using
    End Sub

    <Fact>
    Public Sub FileUploadEndsWithItsCRC()
        Using d = DeviceStandIn.Start("--family RALVIRIO --tcp 0"), l As New Link
            ' The 600 bytes repeat every 251. For example, index 251 gives 0 and index 599 gives
            ' 97 (599 - 502).
            Dim bFile As Byte() = Enumerable.Range(0, 600).Select(Function(i) CByte(i Mod 251)).ToArray
            Assert.True(l.Main.Command(Info(d), "UploadFile", bFile))
            Dim e = l.NextEvent()
            ' Events before the first "Achieve" are skipped. If NextEvent returns Nothing, the
            ' loop stops and the NotNull below fails.
            Do While e IsNot Nothing AndAlso e.Item1 <> "Achieve"
                e = l.NextEvent()
            Loop
            Assert.NotNull(e)
            ' The third item of the "Achieve" event must be 1.
            Assert.Equal(CByte(1), e.Item3)
        End Using
    End Sub
End Class
