Imports QuabeRix.Connect

''' <summary>The Water controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_Water
    Inherits FamilyControllerTests
    Protected Overrides ReadOnly Property FamilyName As String = "Water"
    Protected Overrides ReadOnly Property SN As String = "WATER00000000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.Water
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New Card(iCard)
    End Function
End Class
