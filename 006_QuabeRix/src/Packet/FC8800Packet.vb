' FC8800 packet family (FC8832, FC8900, BluetoothReader): the frame of IMPacket.vb without Flag, data in clear.
'   Head &H7E | SN 16 | Password 4 | Code 4 | CmdType | CmdIndex | CmdPar | DataLen 4 | Data | CRC-16/CCITT-FALSE 2
' A broadcast frame carries Code BroadcastCode and the password "FFFFFFFF".
Namespace Packet.FC8800Packet
    Public Class FC8800PacketData
        Inherits IMPacketData
        Public Sub New()
        End Sub
        Public Sub New(iCmdType As Integer, iCmdIndex As Integer, iCmdPar As Integer, iDataLen As Integer, bDatas As Byte())
            MyBase.New(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
        End Sub
    End Class

    Public Class FC8800Packet
        Inherits IMPacket
        Public Const BroadcastCode As UInt32 = &HFFFFFFFFUI
        Public Shared ReadOnly Layout As New PacketLayout With {.Head = &H7E, .CheckKind = 3, .CheckLen = 2}
        Public Sub New()
            MyBase.New(Layout)
        End Sub
        Public Sub New(oInfo As Connect.ConnectInfo, oData As IMPacketData)
            MyBase.New(Layout)
            CreatePacket(oInfo, oData)
        End Sub
        Protected Overrides Function NewData() As IMPacketData
            Return New FC8800PacketData
        End Function
    End Class

    Public Class FC8800PacketDecompile
        Inherits IMPacketDecompile(Of FC8800Packet)
    End Class
End Namespace
