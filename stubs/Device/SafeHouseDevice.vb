' Stand-in for a SafeHouse controller (DES packet family): SN, connection password (8 bytes),
' version, clock, record mode, cards (17 bytes: begin and end card 8 bytes each, type), five record
' rings (card records 16 bytes) and the watch stream, kept in memory. Any other command is
' acknowledged with &H21/&H01.
Public Class SafeHouseDevice
    Inherits FamilyDevice

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.DES
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.SafeHouse
    Protected Overrides ReadOnly Property Records As RecordRings = New RecordRings(5)

    ''' <summary>A card record: card 8 bytes (number in the last 4), BCD yyMMddHHmmss, event 1, spare.</summary>
    Protected Overrides Function CardRecord(iCard As UInteger) As Byte()
        Dim b As Byte() = RecordRings.CardRecord(iCard, 16)
        Return New Byte() {0, 0, 0, 0}.Concat(b.Skip(1).Take(10)).Concat({CByte(1), CByte(0)}).ToArray
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Dim oCards = Records.Cards
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.1.0" : Return {ReplySN(d)}
            Case "1.1.240", "1.1.255" : Return {TakeSN(d)}
            Case "1.2.0" : Password = PacketTool.ToHex(b) : Return {Ok()}
            Case "1.2.1" : Return {Reply(d, PacketTool.PasswordBytes(Password, 8))}
            Case "1.2.2" : Password = "FFFFFFFFFFFFFFFF" : Return {Ok()}
            Case "1.4.0" : Return {Version(d, "01020304")}
            Case "1.6.1" : Return {Keep("RecordMode", d)}
            Case "1.6.0" : Return {Give("RecordMode", d, 1)}
            Case "1.8.0" : WatchOn = True : Return {Ok()}
            Case "1.8.1" : WatchOn = False : Return {Ok()}
            Case "2.1.0" : Return {Give("Time", d, 7, RecordRings.BCDTime(Date.Now))}
            Case "2.2.0" : Return {Keep("Time", d)}
            Case "7.1.0" : Return {Reply(d, BE(10000, 2).Concat(BE(oCards.Count, 2)).ToArray)}
            Case "7.2.0" : oCards.Clear() : Return {Ok()}
            Case "7.3.0" : Return CardList(d, 2)
            Case "7.4.0" : Records.WriteCards(b, 17, 4, 17) : Return {Ok()}
            Case "7.5.0" : Records.DeleteCards(b, 16, 4) : Return {Ok()}
            Case "8.1.0" ' per ring: size, first kept, record pointer, upload pointer (4 bytes each)
                Return {Reply(d, Records.Rings.Keys.SelectMany(Function(i) BE(RecordRings.Size, 4).Concat(BE(0, 4)).Concat(BE(Records.Rings(i).Count, 4)).Concat(BE(Records.Upload(i), 4))).ToArray)}
            Case "8.2.0", "8.3.0", "8.4.0" : Return RecordAnswer(d, 4, 1, 4)
        End Select
        Return {Ok()}
    End Function
End Class
