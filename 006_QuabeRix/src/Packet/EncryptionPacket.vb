' Encryption packet family (LANConverterV2): the frame of IMPacket.vb without the Password field; the
' password is only the key of the data, so a frame encrypted with another password fails to decrypt
' (its Code prefix differs) and the device answers &H21/&H02 in clear.
'   Head &HA6 | SN 16 | Code 4 | CmdType | CmdIndex | CmdPar | Flag | DataLen 4 | Data | CRC-32 4
' Data is DES encrypted (Flag bit 0) when the connection's CommandIsEncrypt was set for the command.
Namespace Packet.Encryption
    Public Class EncryptionPacketData
        Inherits IMPacketData
        Public Sub New()
        End Sub
        Public Sub New(iCmdType As Integer, iCmdIndex As Integer, iCmdPar As Integer, iDataLen As Integer, bDatas As Byte())
            MyBase.New(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
        End Sub
    End Class

    Public Class EncryptionPacket
        Inherits IMPacket
        Public Shared ReadOnly Layout As New PacketLayout With {.Head = &HA6, .PwdLen = 0, .HasFlag = True, .CheckKind = 4, .CheckLen = 4}
        Public Sub New()
            MyBase.New(Layout)
        End Sub
        Public Sub New(oInfo As Connect.ConnectInfo, oData As IMPacketData)
            MyBase.New(Layout)
            CreatePacket(oInfo, oData)
        End Sub
        Protected Overrides Function NewData() As IMPacketData
            Return New EncryptionPacketData
        End Function
    End Class

    Public Class EncryptionPacketDecompile
        Inherits IMPacketDecompile(Of EncryptionPacket)
    End Class
End Namespace
