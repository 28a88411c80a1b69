Imports QuabeRix.Connect

''' <summary>The LAN converters' jobs (V1 and V2) through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_LANConverter
    ''' <summary>
    ''' The same serial is given to the device at start and to ConnectInfo, so ReadSN must return it
    ''' unchanged.
    ''' </summary>
    Private Const SN As String = "LANCONVERTER0001"

    Private Shared Function Start(sFamily As String) As DeviceStandIn
        ' The TCP port is given as 0, and each test reads the port back from d.Port to build its
        ' ConnectInfo.
        Return DeviceStandIn.Start("--family " & sFamily & " --sn " & SN & " --tcp 0")
    End Function

    <Fact>
    Public Sub Identity()
        Using d = Start("LANConverter"), l As New Link
            Dim oInfo = Family.Info(d.Port, SN, ConnectInfo.e_EquptType.LANConverter)
            Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False))("SN"))
            ' Both converter versions report software version 1.02, compared to three decimal
            ' places.
            Assert.Equal(1.02, CDbl(l.Achieved(l.Main.ReadEquptVer(oInfo))("Software")), 3)
            l.Achieved(l.Main.WriteConnPassword(oInfo, "1122334455667788"))
            ' oInfo still holds the old password until this line. The read that follows is sent
            ' with the new one and must return it.
            oInfo.Password = "1122334455667788"
            Assert.Equal("1122334455667788", l.Achieved(l.Main.ReadConnPassword(oInfo, "1122334455667788", False)))
        End Using
    End Sub

    <Fact>
    Public Sub ParameterWriteAndRead()
        Using d = Start("LANConverter"), l As New Link
            Dim oInfo = Family.Info(d.Port, SN, ConnectInfo.e_EquptType.LANConverter)
            Assert.False(l.Run(oInfo, "GetRelayInfo")("Relay1Use"))
            l.Run(oInfo, "GetState")
            ' A fresh device reads its deadline as Date.MinValue; the written date then reads back
            ' exactly.
            Assert.Equal(Date.MinValue, l.Run(oInfo, "ReadEquptDeadline"))
            l.Run(oInfo, "WriteEquptDeadline", New Date(2030, 1, 2))
            Assert.Equal(New Date(2030, 1, 2), l.Run(oInfo, "ReadEquptDeadline"))
            Dim oWifi As New LANConverter.WifiTCP
            ' The 92 bytes valued 0 to 91 go through WifiTCP and the device and must return byte
            ' for byte in the same order.
            Dim bWifi As Byte() = Enumerable.Range(0, 92).Select(Function(i) CByte(i)).ToArray
            oWifi.SetByte(bWifi)
            ' The False argument is passed to both the set and the get.
            l.Run(oInfo, "SetWIFIInfo", oWifi, False)
            Assert.Equal(bWifi, CType(l.Run(oInfo, "GetWIFIInfo", False), LANConverter.WifiTCP).GetBytes)
        End Using
    End Sub

    <Fact>
    Public Sub V2IdentityAndLoginPassword()
        Using d = Start("LANConverterV2"), l As New Link
            Dim oInfo = Family.Info(d.Port, SN, ConnectInfo.e_EquptType.LANConverterV2)
            Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False))("SN"))
            Assert.Equal(1.02, CDbl(l.Achieved(l.Main.ReadEquptVer(oInfo))("Software")), 3)
            ' V2 is tested with the HTTP login password, which the read call takes as an argument.
            l.Run(oInfo, "WriteHttpLoginPassword", "1122334455667788")
            Assert.Equal("1122334455667788", l.Run(oInfo, "ReadHttpLoginPassword", "1122334455667788"))
        End Using
    End Sub

    <Fact>
    Public Sub V2ParameterWriteAndRead()
        Using d = Start("LANConverterV2"), l As New Link
            Dim oInfo = Family.Info(d.Port, SN, ConnectInfo.e_EquptType.LANConverterV2)
            Assert.False(l.Run(oInfo, "GetRelayInfo")("Relay1Use"))
            l.Run(oInfo, "GetState")
            Dim oServer As New LANConverter.ServerTCP
            ' 237 bytes valued 0 to 236 make the server settings, and they must come back through
            ' ServerTCP unchanged.
            Dim bServer As Byte() = Enumerable.Range(0, 237).Select(Function(i) CByte(i)).ToArray
            oServer.SetByte(bServer)
            l.Run(oInfo, "SetTCPServer", oServer)
            Assert.Equal(bServer, CType(l.Run(oInfo, "GetTCPServer"), LANConverter.ServerTCP).GetBytes)
        End Using
    End Sub
End Class
