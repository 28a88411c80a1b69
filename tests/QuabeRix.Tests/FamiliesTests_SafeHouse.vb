Imports QuabeRix.Connect

''' <summary>The SafeHouse controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_SafeHouse
    Inherits FamilyControllerTests
    Protected Overrides ReadOnly Property FamilyName As String = "SafeHouse"
    Protected Overrides ReadOnly Property SN As String = "SAFEHOUSE0000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.SafeHouse
    Protected Overrides ReadOnly Property NewPassword As String = "1122334455667788"
    Protected Overrides ReadOnly Property HasGetCard As Boolean = False
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New SafeHouse.SafeHouseCard(iCard)
    End Function
    Protected Overrides Function CardNumber(c As Card) As UInteger
        Return CType(c, SafeHouse.SafeHouseCard).BeginCard
    End Function
End Class
