Imports QuabeRix.Connect

''' <summary>The Bluetooth reader controller's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_BluetoothReader
    Inherits FamilyControllerTests
    Protected Overrides ReadOnly Property FamilyName As String = "BluetoothReader"
    Protected Overrides ReadOnly Property SN As String = "BLUETOOTH0000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.BluetoothReader
    Protected Overrides ReadOnly Property CardMode As Boolean = True
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New BluetoothReader.BluetoothReaderCard With {.ma = iCard}
    End Function
End Class
