' Stand-in for a Bluetooth reader controller (FC8800 packet family): SN, connection password, version,
' clock, record mode, cards (13 bytes, number in bytes 0-3), five record rings (card records 12 bytes)
' and the watch stream, kept in memory. Any other command is acknowledged with &H21/&H01.
Public Class BluetoothReaderDevice
    Inherits FamilyDevice

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.FC8800
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.BluetoothReader
    Protected Overrides ReadOnly Property Records As RecordRings = New RecordRings(5)

    ''' <summary>A card record: card 4, BCD yyMMddHHmmss, reader type 1, spare.</summary>
    Protected Overrides Function CardRecord(iCard As UInteger) As Byte()
        Return RecordRings.CardRecord(iCard, 13).Skip(1).ToArray
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Dim oCards = Records.Cards
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.1.0", "1.1.1" : Return {TakeSN(d)}
            Case "1.2.0" : Return {ReplySN(d)}
            Case "1.3.0" : Password = PacketTool.ToHex(b) : SealWith = Password : Return {Ok()}
            Case "1.4.0" : Return {Reply(d, PacketTool.PasswordBytes(Password, 4))}
            Case "1.5.0" : Password = "FFFFFFFF" : SealWith = Password : Return {Ok()}
            Case "1.8.0" : Return {Version(d)}
            Case "1.9.1" : Return {Keep("RecordMode", d)}
            Case "1.9.0" : Return {Give("RecordMode", d, 1)}
            Case "1.11.0" : WatchOn = True : Return {Ok()}
            Case "1.11.1" : WatchOn = False : Return {Ok()}
            Case "2.1.0" : Return {Give("Time", d, 7, RecordRings.BCDTime(Date.Now))}
            Case "2.2.0" : Return {Keep("Time", d)}
            Case "7.1.0" : Return {Reply(d, BE(10000, 4).Concat(BE(0, 4)).Concat(BE(10000, 4)).Concat(BE(oCards.Count, 4)).ToArray)}
            Case "7.2.0" : oCards.Clear() : Return {Ok()}
            Case "7.3.0" : Return CardList(d, 4)
            Case "7.3.1" : Return {Reply(d, Records.Card(b, 13))}
            Case "7.4.0" : Records.WriteCards(b, 13, 0, 13) : Return {Ok()}
            Case "7.5.0" : Records.DeleteCards(b, 4, 0) : Return {Ok()}
            Case "8.1.0" : Return {Reply(d, Records.Info(4))}
            Case "8.2.0", "8.3.0", "8.4.0" : Return RecordAnswer(d, 4, 2, 4)
        End Select
        Return {Ok()}
    End Function
End Class
