Imports QuabeRix.Connect

''' <summary>The Water controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_Water
    Inherits FamilyControllerTests
    Protected Overrides ReadOnly Property FamilyName As String = "Water"
    Protected Overrides ReadOnly Property SN As String = "WATER00000000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.Water
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        ' Water uses the base Card type for its cards.
        Return New Card(iCard)
    End Function

    <Fact>
    Public Sub ParametersReadFreshAndRoundTrip()
        Using d = Start(), l As New Link
            Dim o = Info(d)
            ' A fresh device reports WaterML 0 and Section 0.
            Assert.Equal(0, CInt(l.Run(o, "GetPrice")("WaterML")))
            Assert.Equal(CByte(0), l.Run(o, "GetICPar")("Section"))
            ' SetPrice takes ten values, and WaterML reads back the second one, 500.
            l.Run(o, "SetPrice", 1, 500, 2.5, 30, True, False, True, 10.0, 20.0, 5)
            Assert.Equal(500, CInt(l.Run(o, "GetPrice")("WaterML")))
            ' A price whose cents are not exact in binary keeps them.
            l.Run(o, "SetPrice", 1, 500, 1.15, 30, True, False, True, 10.0, 20.0, 5)
            ' Price is compared to two decimal places, so 1.15 must not come back as 1.14.
            Assert.Equal(1.15, CDbl(l.Run(o, "GetPrice")("Price")), 2)
            l.Run(o, "SetICPar", 3, "112233445566")
            ' The IC password is written as 12 hex digits and reads back as the same string.
            Assert.Equal("112233445566", l.Run(o, "GetICPar")("Password"))
            ' For Water, the deadline is written as a Long and reads back as 300. The LAN
            ' converter writes its deadline as a Date instead.
            l.Run(o, "WriteEquptDeadline", 300L)
            Assert.Equal(300, CInt(l.Run(o, "ReadEquptDeadline")))
            TimeGroupRoundTrip(l, o, {0}, True)
        End Using
    End Sub
End Class
