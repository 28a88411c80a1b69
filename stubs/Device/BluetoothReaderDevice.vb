' Stand-in for a Bluetooth reader controller (FC8800 packet family): SN, connection password, version,
' clock, record mode, cards (13 bytes, number in bytes 0-3), five record rings (card records 12 bytes),
' week time groups and the watch stream, kept in memory. Its other reads (Reads) answer by
' FamilyDevice's rule (par 0 with 1, 2 with 3, ..., and SetRegFree's 3,17,2 with 3,17,1). Any other
' command is acknowledged with &H21/&H01.
Public Class BluetoothReaderDevice
    Inherits FamilyDevice

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.FC8800
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.BluetoothReader
    Protected Overrides ReadOnly Property Records As RecordRings = New RecordRings(5)
    Protected Overrides ReadOnly Property TimeGroups As (Type As Integer, Len As Integer, At As Integer, EndLen As Integer)? = (6, 225, 0, 1)
    Protected Overrides ReadOnly Property Reads As String = "1.6.0=135 1.6.5=106 1.6.17=1+ 1.6.18=46 1.7.0=2 1.10.0=1 1.10.3=1 1.10.4=10 " &
        "1.10.6=2 1.10.8=1 1.10.10=1 1.14.0=32 1.240.1=30 2.3.0=2 3.2.0=2 3.8.0=3 3.10.1=2 3.10.3=2 3.17.1=4"
    Protected Overrides Function ReadsOf(t As Integer, i As Integer, p As Integer) As String()
        Return If($"{t}.{i}.{p}" = "3.17.2", {"3.17.1"}, MyBase.ReadsOf(t, i, p))
    End Function

    ''' <summary>A net-number search's answer: the TCP block (what SetTCPInfo kept).</summary>
    Protected Overrides Function SearchData() As Byte()
        Return Kept("1.6.0", 135)
    End Function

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
        Return Stored(d)
    End Function
End Class
