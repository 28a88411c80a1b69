' Stand-in for the controllers 007 (CardIdentification) looks for on a serial line: an FC989M (FC8800
' packets), a Water controller (Normal packets) and a POS (DES packets). Each answers its SN, its
' connection password and the IC card check sector (written by SetICCheckPassword, read back by
' GetICCheckPassword; nothing written reads as not in use). Any other command goes by FamilyDevice's
' rule (Stored): a family's own reads, else acknowledged.
' A request to the null SN 0000000000000000 (how 007 searches) is taken as addressed to this device.
Public MustInherit Class ICCheckDevice
    Inherits FamilyDevice

    ''' <summary>Request triples "type.index.par" of ReadSN, ReadConnPassword, SetICCheckPassword, GetICCheckPassword.</summary>
    Protected MustOverride ReadOnly Property Commands As String()
    ''' <summary>Bytes of the connection password and of the IC check sector in the replies.</summary>
    Protected MustOverride ReadOnly Property PasswordLen As Integer
    Protected MustOverride ReadOnly Property ICLen As Integer

    Protected Overrides Function IsForMe(p As INPacket) As Boolean
        Return MyBase.IsForMe(p) OrElse p.SN = "0000000000000000"
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Select Case Array.IndexOf(Commands, $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}")
            Case 0 : Return {ReplySN(d)}
            Case 1 : Return {Reply(d, PacketTool.PasswordBytes(Password, PasswordLen))}
            Case 2 : Return {Keep("IC", d)}
            Case 3 : Return {Give("IC", d, ICLen)}
        End Select
        Return Stored(d)
    End Function
End Class

Public Class FC989MDevice
    Inherits ICCheckDevice
    Protected Overrides ReadOnly Property Commands As String() = {"1.2.0", "1.4.0", "1.17.0", "1.17.1"}
    Protected Overrides ReadOnly Property PasswordLen As Integer = 4
    Protected Overrides ReadOnly Property ICLen As Integer = 15
    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.FC8800
    ''' <summary>007's e_EquptType.FC989M (006 has none).</summary>
    Protected Overrides ReadOnly Property EquptType As Integer = 42
End Class

Public Class WaterDevice
    Inherits ICCheckDevice
    Protected Overrides ReadOnly Property Commands As String() = {"1.2.0", "1.4.0", "1.9.3", "1.9.4"}
    Protected Overrides ReadOnly Property PasswordLen As Integer = 4
    Protected Overrides ReadOnly Property ICLen As Integer = 16
    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.Normal
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.Water
End Class

Public Class POSDevice
    Inherits ICCheckDevice
    Protected Overrides ReadOnly Property Commands As String() = {"1.1.0", "1.2.1", "1.5.2", "1.5.3"}
    Protected Overrides ReadOnly Property PasswordLen As Integer = 8
    Protected Overrides ReadOnly Property ICLen As Integer = 16
    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.DES
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.POS
End Class
