' Stand-in for a LAN converter (DES packet family): SN, connection password (8 bytes), version and
' its reads (Reads: deadline, relay, state, TCP, WIFI, TCP server list, wireless 485, ...; by
' FamilyDevice's rule each written at the par with its lowest bit flipped, e.g. 1,n,1 written, 1,n,0
' read), kept in memory. Any other command is acknowledged with &H21/&H01. It pushes no records.
Public Class LANConverterDevice
    Inherits FamilyDevice

    Protected Overrides ReadOnly Property Reads As String = "1.3.1=4 1.5.1=8 1.6.0=21 1.10.0=31 1.11.0=92 1.12.0=237 1.13.0=8 1.14.0=5 1.15.0=65 1.16.0=5"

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
        Return Stored(d)
    End Function

    ''' <summary>A net-number search's answer: the SN, the network type (1, LAN) and the LAN TCP block (what
    ''' SetLANTCPInfo kept).</summary>
    Protected Overrides Function SearchData() As Byte()
        Return SNBytes().Concat({CByte(1)}).Concat(Kept("1.10.0", 31)).ToArray
    End Function

    ''' <summary>The connection password the frames carry.</summary>
    Protected Overridable Function SetPassword(d As IMPacketData) As IMPacketData
        Password = PacketTool.ToHex(d.CmdData)
        Return Keep("Password", d)
    End Function
End Class
