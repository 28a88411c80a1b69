' Reader packet family (FC532M, AutoTestControl): a short frame addressed to a reader, no SN, password, CmdPar or Flag.
'   Head &H02 | Code 2 (the reader's address, &HFFFF for every reader) | CmdType | CmdIndex | DataLen 2 | Data | XOR 1
' (the XOR of every byte after Head up to the end of Data). A reply carries its request's address.
' A pushed record (CmdType &H19) comes from an FC532M: CmdIndex is the record code, Data the card seen.
Namespace Packet.ReaderPacket
    Public Class ReaderPacketData
        Inherits IMPacketData
        Public Sub New()
        End Sub
        Public Sub New(iCmdType As Integer, iCmdIndex As Integer)
            MyBase.New(iCmdType, iCmdIndex, 0, 0, Nothing)
        End Sub
        Public Sub New(iCmdType As Integer, iCmdIndex As Integer, iDataLen As Integer, bDatas As Byte())
            MyBase.New(iCmdType, iCmdIndex, 0, iDataLen, bDatas)
        End Sub
    End Class

    Public Class ReaderPacket
        Inherits IMPacket
        Public Shared ReadOnly Layout As New PacketLayout With {.Head = &H2, .SNLen = 0, .PwdLen = 0, .CodeLen = 2, .HasPar = False, .LenLen = 2, .CheckKind = 1, .CheckLen = 1}
        Public Sub New()
            MyBase.New(Layout)
        End Sub
        Public Sub New(oInfo As Connect.ConnectInfo, oData As IMPacketData)
            MyBase.New(Layout)
            CreatePacket(oInfo, oData)
        End Sub
        ''' <summary>A reader is addressed by its address, not by a transaction code.</summary>
        Public Overrides Sub CreatePacket(oInfo As Connect.ConnectInfo, oData As IMPacketData)
            CreatePacket(CUInt(oInfo.Addr And &HFFFF), oInfo, oData)
        End Sub
        Protected Overrides Function NewData() As IMPacketData
            Return New ReaderPacketData
        End Function
        Public Overrides Function WatchEquptType() As Connect.ConnectInfo.e_EquptType
            Return Connect.ConnectInfo.e_EquptType.FC532M
        End Function
    End Class

    Public Class ReaderPacketDecompile
        Inherits IMPacketDecompile(Of ReaderPacket)
    End Class
End Namespace
