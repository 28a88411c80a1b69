Imports QuabeRix.Connect

''' <summary>The SafeHouse controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_SafeHouse
    Inherits FamilyControllerTests
    Protected Overrides ReadOnly Property FamilyName As String = "SafeHouse"
    Protected Overrides ReadOnly Property SN As String = "SAFEHOUSE0000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.SafeHouse
    Protected Overrides ReadOnly Property NewPassword As String = "1122334455667788"
    Protected Overrides ReadOnly Property BlankPassword As String = "FFFFFFFFFFFFFFFF"
    ''' <summary>
    ''' SafeHouse overrides HasGetCard to False, unlike the other controller families.
    ''' </summary>
    Protected Overrides ReadOnly Property HasGetCard As Boolean = False
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        ' The constructor takes the card number directly, unlike the other families, which set it
        ' through an initializer.
        Return New SafeHouse.SafeHouseCard(iCard)
    End Function
    Protected Overrides Function CardNumber(c As Card) As UInteger
        ' The number is read back from BeginCard.
        Return CType(c, SafeHouse.SafeHouseCard).BeginCard
    End Function

    <Fact>
    Public Sub ParametersReadFreshAndRoundTrip()
        Using d = Start(), l As New Link
            Dim o = Info(d)
            ' A fresh device reports zeros for the LED count, alarm time and relay hold time, and
            ' Date.MinValue for its creation time.
            Assert.Equal(CByte(0), l.Run(o, "GetLEDInfo")("Num"))
            Assert.Equal(0, CInt(l.Run(o, "GetOccupyAlarm")("Time")))
            Assert.Equal(Date.MinValue, l.Run(o, "GetCreateTime"))
            Assert.Equal(0, CInt(l.Run(o, "GetRelayInfo", CByte(1))("HoldTime")))
            l.Run(o, "SetLEDInfo", True, CByte(3))
            Assert.Equal(CByte(3), l.Run(o, "GetLEDInfo")("Num"))
            ' Time reads back the second argument, 90.
            l.Run(o, "SetOccupyAlarm", True, 90US, False)
            Assert.Equal(90, CInt(l.Run(o, "GetOccupyAlarm")("Time")))
            ' A creation time with hours, minutes and seconds must return exactly, down to the
            ' second.
            l.Run(o, "SetCreateTime", New Date(2030, 1, 2, 3, 4, 5))
            Assert.Equal(New Date(2030, 1, 2, 3, 4, 5), l.Run(o, "GetCreateTime"))
            ' Relay 1 is used in both the set and the get, and HoldTime returns the third
            ' argument, 15.
            l.Run(o, "SetRelayInfo", CByte(1), CByte(2), 15US)
            Assert.Equal(15, CInt(l.Run(o, "GetRelayInfo", CByte(1))("HoldTime")))
            ' Text written to LED 1 is read back from TextBuf as the same two bytes.
            l.Run(o, "SetLEDText", CByte(1), New Byte() {65, 66})
            Assert.Equal(New Byte() {65, 66}, l.Run(o, "GetLEDText", CByte(1))("TextBuf"))
        End Using
    End Sub
End Class
