' Stand-in for a LAN converter (DES packet family): SN, connection password (8 bytes), version and
' its parameter blocks (1,n,1 written, 1,n,0 read: TCP, WIFI, TCP server list, wireless 485, ...),
' kept in memory. Any other command is acknowledged with &H21/&H01. It pushes no records.
Public Class LANConverterDevice
    Inherits FamilyDevice

    ''' <summary>Reply lengths of the parameter reads 1,n,0.</summary>
    Protected Overridable ReadOnly Property ParLen As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer) From {{10, 31}, {11, 92}, {12, 237}, {13, 8}, {14, 5}, {15, 65}, {16, 5}}

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.DES
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.LANConverter

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.1.0" : Return {ReplySN(d)}
            Case "1.1.240", "1.1.255" : Return {TakeSN(d)}
            Case "1.2.0" : Return {SetPassword(d)}
            Case "1.2.1" : Return {Give("Password", d, 8, PacketTool.PasswordBytes(Password, 8))}
            Case "1.4.0" : Return {Version(d)}
            Case "1.9.0" : Return {Keep("Memory", d)}
            Case "1.9.1" : Return {Give("Memory", d, 30)}
        End Select
        If d.CmdType = 1 AndAlso ParLen.ContainsKey(d.CmdIndex) Then
            If d.CmdPar = 1 Then Return {Keep("Par" & d.CmdIndex, d)}
            If d.CmdPar = 0 Then Return {Give("Par" & d.CmdIndex, d, ParLen(d.CmdIndex))}
        End If
        Return {Ok()}
    End Function

    ''' <summary>The connection password the frames carry.</summary>
    Protected Overridable Function SetPassword(d As IMPacketData) As IMPacketData
        Password = PacketTool.ToHex(d.CmdData)
        Return Keep("Password", d)
    End Function
End Class
