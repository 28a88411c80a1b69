' Stand-in for a SafeHouse controller (DES packet family): SN, connection password (8 bytes, blank
' FFFFFFFFFFFFFFFF), version, clock, record mode, cards (17 bytes: begin and end card 8 bytes each,
' type), five record rings (card records 16 bytes) and the watch stream, kept in memory. Its other
' reads (Reads) answer by FamilyDevice's rule (par 0 with 1, 2 with 3, &H82 with 2, ...). Any other
' command is acknowledged with &H21/&H01.
Public Class SafeHouseDevice
    Inherits FamilyDevice

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.DES
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.SafeHouse
    Protected Overrides ReadOnly Property Records As RecordRings = New RecordRings(5)
    Protected Overrides ReadOnly Property Reads As String = "1.3.1=2 1.4.2=7 1.5.0=135 1.7.0=36 1.9.0=2 1.9.2=2+ 1.10.0=32 " &
        "1.11.0=1 1.11.2=4 1.11.4=2 1.11.6=2 1.11.8=4 1.14.130=1 1.14.131=3 1.240.1=30 2.3.0=2 3.1.0=1 3.2.0=4 3.5.0=8"

    Public Sub New()
        Password = "FFFFFFFFFFFFFFFF"
    End Sub

    ''' <summary>A net-number search's answer: the SN, then the TCP block (what SetTCPInfo kept).</summary>
    Protected Overrides Function SearchData() As Byte()
        Return SNBytes().Concat(Kept("1.5.0", 135)).ToArray
    End Function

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
        Return Stored(d)
    End Function
End Class
