' DES packet family (POS, SafeHouse, LANConverter): the frame of IMPacket.vb with every field.
'   Head &HA5 | SN 16 | Password 4 | Code 4 | CmdType | CmdIndex | CmdPar | Flag | DataLen 4 | Data | CRC-32 4
' Data is DES encrypted with the password (Flag bit 0) unless the command's DataEncrypt is False.
' A broadcast frame carries Code &HFF00FF00 and an empty password.
Namespace Packet.DESPacket
    Public Class DESPacketData
        Inherits IMPacketData
        Public Sub New()
        End Sub
        Public Sub New(iCmdType As Integer, iCmdIndex As Integer, iCmdPar As Integer, iDataLen As Integer, bDatas As Byte())
            MyBase.New(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
        End Sub
    End Class

    Public Class DESPacket
        Inherits IMPacket
        Public Shared ReadOnly Layout As New PacketLayout With {.Head = &HA5, .HasFlag = True, .CheckKind = 4, .CheckLen = 4}
        Public Sub New()
            MyBase.New(Layout)
        End Sub
        Public Sub New(oInfo As Connect.ConnectInfo, oData As IMPacketData)
            MyBase.New(Layout)
            CreatePacket(oInfo, oData)
        End Sub
        Protected Overrides Function NewData() As IMPacketData
            Return New DESPacketData
        End Function
    End Class

    Public Class DESPacketDecompile
        Inherits IMPacketDecompile(Of DESPacket)
    End Class
End Namespace
