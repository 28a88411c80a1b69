' Part of the device stand-in (stubs/Device) that the Reader packet family's devices share: each is
' addressed by --addr (a frame's Code; &HFFFF is for all) and answers its address (1,1 read, 1,&HF1
' written) and version (1,3). Any other command goes by FamilyDevice's rule (Stored; a Reader frame's
' par is 0): the family's reads, else acknowledged with &H21/&H01.
Public MustInherit Class ReaderDevice
    Inherits FamilyDevice

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.Reader
    Protected Overrides Function IsForMe(p As INPacket) As Boolean
        Return p.Code = Addr
    End Function
    Protected Overrides Function IsBroadcast(p As INPacket) As Boolean
        Return p.Code = &HFFFF
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Select Case $"{d.CmdType}.{d.CmdIndex}"
            Case "1.1" : Return {Reply(d, {CByte(Addr)})}
            Case "1.241" : Addr = d.CmdData(0) : Return {Ok()}
            Case "1.3" : Return {Version(d)}
        End Select
        Return Stored(d)
    End Function
End Class
