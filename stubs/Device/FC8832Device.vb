' Stand-in for an FC8832 access controller: the FC8900's device (FC8800 packet family) with 101-byte
' cards. Its requests come typed type + &H40 and its replies go typed type + &H50 (&H21 answers as is).
Public Class FC8832Device
    Inherits FC8900Device
    Protected Overrides ReadOnly Property CardLen As Integer = 101
    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        d.CmdType = CByte(d.CmdType - &H40)
        Dim oReplies = MyBase.Answer(d).ToList
        For Each r In oReplies.Where(Function(x) x.CmdType <> &H21)
            r.CmdType = CByte(r.CmdType + &H20)
        Next
        Return oReplies
    End Function
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.FC8832
End Class
