' Normal packet family (Water): the frame of IMPacket.vb without Flag, data in clear.
'   Head &H6E | SN 16 | Password 4 | Code 4 | CmdType | CmdIndex | CmdPar | DataLen 4 | Data | byte sum 2
' (the 16-bit sum of every byte after Head up to the end of Data).
Namespace Packet.NormalPacket
    Public Class NormalData
        Inherits IMPacketData
        Public Sub New()
        End Sub
        Public Sub New(iCmdType As Integer, iCmdIndex As Integer, iCmdPar As Integer, iDataLen As Integer, bDatas As Byte())
            MyBase.New(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
        End Sub
    End Class

    Public Class NormalPacket
        Inherits IMPacket
        Public Shared ReadOnly Layout As New PacketLayout With {.Head = &H6E, .CheckKind = 2, .CheckLen = 2}
        Public Sub New()
            MyBase.New(Layout)
        End Sub
        Public Sub New(oInfo As Connect.ConnectInfo, oData As IMPacketData)
            MyBase.New(Layout)
            CreatePacket(oInfo, oData)
        End Sub
        Protected Overrides Function NewData() As IMPacketData
            Return New NormalData
        End Function
    End Class

    Public Class NormalPacketDecompile
        Inherits IMPacketDecompile(Of NormalPacket)
    End Class
End Namespace
