' Stand-in for an FC8832 access controller: the FC8900's device (FC8800 packet family) with 101-byte
' cards and its own reads (Reads); its reader list is the one reader SetReaderInfo kept. Its requests
' come typed type + &H40 and its replies go typed type + &H50 (&H21 answers as is); the net-number
' search and set come and go untyped.
Public Class FC8832Device
    Inherits FC8900Device
    Protected Overrides ReadOnly Property CardLen As Integer = 101
    Protected Overrides ReadOnly Property Reads As String = "1.6.0=137 1.7.0=2 1.9.0=18 1.10.129=1 1.14.0=53 1.129.1=1 1.130.1=11 1.130.3=10 2.3.0=2 3.1.0=65"
    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        If d.CmdType < &H40 Then Return MyBase.Answer(d) ' the net-number search and set come untyped, answered as is
        d.CmdType = CByte(d.CmdType - &H40)
        Dim oReplies = If($"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}" = "1.130.2", ReaderList(d), MyBase.Answer(d)).ToList
        For Each r In oReplies.Where(Function(x) x.CmdType <> &H21)
            r.CmdType = CByte(r.CmdType + &H20)
        Next
        Return oReplies
    End Function
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.FC8832

    ''' <summary>All readers (1,130,2): the one SetReaderInfo kept (11 bytes), then the end (par &amp;HF2).</summary>
    Private Function ReaderList(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = Nothing
        Dim oList As New List(Of IMPacketData)
        If Store.TryGetValue("1.130.1", b) Then oList.Add(Reply(d, PacketTool.Fit(b, 11)))
        oList.Add(Reply(d, Nothing, &HF2))
        Return oList
    End Function
End Class
