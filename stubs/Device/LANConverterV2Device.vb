' Stand-in for a LAN converter V2 (Encryption packet family): the LAN converter's store, its own
' reads (Reads), and an HTTP login password (1,2,0 written, 1,2,1 read) in place of a connection
' password. It pushes no records.
Public Class LANConverterV2Device
    Inherits LANConverterDevice

    Protected Overrides ReadOnly Property Reads As String = "1.5.1=4 1.6.0=17 1.10.0=31 1.11.0=92 1.12.0=237 1.14.0=2 1.15.0=65 1.16.0=1 1.17.0=6 1.18.0=9 1.19.0=4"

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.Encryption
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.LANConverterV2

    ''' <summary>A net-number search's answer: the network type (1, LAN), then the LAN TCP block.</summary>
    Protected Overrides Function SearchData() As Byte()
        Return {CByte(1)}.Concat(Kept("1.10.0", 31)).ToArray
    End Function

    Protected Overrides Function SetPassword(d As IMPacketData) As IMPacketData
        Return Keep("Password", d)
    End Function
End Class
