' Stand-in for a LAN converter V2 (Encryption packet family): the LAN converter's store, its own
' parameter blocks, and an HTTP login password (1,2,0 written, 1,2,1 read) in place of a connection
' password. It pushes no records.
Public Class LANConverterV2Device
    Inherits LANConverterDevice

    Protected Overrides ReadOnly Property ParLen As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer) From {{10, 31}, {11, 92}, {12, 237}, {14, 2}, {15, 65}, {16, 1}, {17, 6}, {18, 9}, {19, 4}}

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.Encryption
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.LANConverterV2

    Protected Overrides Function SetPassword(d As IMPacketData) As IMPacketData
        Return Keep("Password", d)
    End Function
End Class
