Imports QuabeRix.Connect

''' <summary>The FC8900 controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FC8900Tests
    Inherits ControllerTests
    Private Const FC8900SN As String = "FC-8900A00000001"
    Protected Overrides ReadOnly Property Family As String = "FC8900"
    Protected Overrides ReadOnly Property SN As String = FC8900SN
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.FC8900
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New FC8900.FC8900Card With {.ma = iCard}
    End Function

    Friend Shared Function TcpInfo(iPort As Integer) As ConnectInfo
        Return Global.QuabeRix.Tests.Family.Info(iPort, FC8900SN, ConnectInfo.e_EquptType.FC8900)
    End Function

    <Fact>
    Public Sub WrongPasswordRaisesPasswordError()
        Using d = Start("--password 11223344"), l As New Link
            Assert.True(l.Main.ReadSN(Info(d.Port), False))
            Assert.Equal("PasswordError", l.NextEvent().Item1)
        End Using
    End Sub

    <Fact>
    Public Sub SilentDeviceRaisesCommandTimeout()
        Using d = DeviceStandIn.Start("--family FC8900 --sn FC-8900A99999999 --tcp 0"), l As New Link
            Assert.True(l.Main.ReadSN(TcpInfo(d.Port), False))
            Assert.Equal("Timeout", l.NextEvent().Item1)
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareUpload()
        Using d = Start(), l As New Link
            Dim bFile As Byte() = Enumerable.Range(0, 1500).Select(Function(i) CByte(i And 255)).ToArray
            Assert.Equal(CByte(1), l.Achieved(l.Main.Command(Info(d.Port), "UploadSoftwareFile", bFile)))
        End Using
    End Sub
End Class
