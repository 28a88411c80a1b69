Imports QuabeRix.Connect

''' <summary>The Bluetooth reader controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_BluetoothReader
    Inherits FamilyControllerTests
    Protected Overrides ReadOnly Property FamilyName As String = "BluetoothReader"
    Protected Overrides ReadOnly Property SN As String = "BLUETOOTH0000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.BluetoothReader
    Protected Overrides ReadOnly Property CardMode As Boolean = True
    ''' <summary>
    ''' This family's card object is built from the number alone.
    ''' </summary>
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New BluetoothReader.BluetoothReaderCard With {.ma = iCard}
    End Function

    <Fact>
    Public Sub ParametersReadFreshAndRoundTrip()
        Using d = Start(), l As New Link
            Dim o = Info(d)
            Assert.Equal(CByte(0), l.Run(o, "GetReaderRange"))
            ' A fresh device reports 0 for both the range and SendTime.
            Assert.Equal(CByte(0), l.Run(o, "GetCardWorkCycle")("SendTime"))
            l.Run(o, "SetReaderRange", CByte(4))
            Assert.Equal(CByte(4), l.Run(o, "GetReaderRange"))
            ' SendTime reads back 20, the second of the two values written.
            l.Run(o, "SetCardWorkCycle", CByte(10), CByte(20))
            Assert.Equal(CByte(20), l.Run(o, "GetCardWorkCycle")("SendTime"))
            l.Run(o, "SetWifi", CByte(2), "net", "pw")
            ' WifiPWD returns the third argument of SetWifi.
            Assert.Equal("pw", l.Run(o, "GetWifi")("WifiPWD"))
            l.Run(o, "SetRegFree", CByte(1), True, True, CByte(3))
            ' GetRegFree takes the same index (1) used in the set, and RegTimeGroup returns the
            ' last value written, 3.
            Assert.Equal(3, CInt(l.Run(o, "GetRegFree", CByte(1))("RegTimeGroup")))
            TimeGroupRoundTrip(l, o, {0}, True)
            ' WorkMode stays 0 after all the writes above.
            Assert.Equal(CByte(0), l.Run(o, "GetWifiStatus")("WorkMode"))
        End Using
    End Sub
End Class
