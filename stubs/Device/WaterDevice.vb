' Stand-in for a Water controller (Normal packet family) as 006 drives it: SN, connection password,
' version, clock, record mode, cards (8 bytes each), two record rings (card records 24 bytes, system
' records 8), week time groups and the watch stream. Its other reads (Reads) answer by FamilyDevice's
' rule (par 0 with 1, and SetICPar's 1,9,1 with 1,9,2). The IC check sector 007 reads is answered in
' ICCheckDevice.vb.
Partial Public Class WaterDevice
    Protected Overrides ReadOnly Property Records As RecordRings = New RecordRings(2)
    Protected Overrides ReadOnly Property TimeGroups As (Type As Integer, Len As Integer, At As Integer, EndLen As Integer)? = (6, 113, 0, 1)
    Protected Overrides ReadOnly Property Reads As String = "1.7.0=2 1.9.2=7 1.14.0=11 1.16.1=1 1.32.3=21 1.240.1=30 2.3.0=2"
    Protected Overrides Function ReadsOf(t As Integer, i As Integer, p As Integer) As String()
        Return If($"{t}.{i}.{p}" = "1.9.1", {"1.9.2"}, MyBase.ReadsOf(t, i, p))
    End Function

    Protected Overrides Function CardRecord(iCard As UInteger) As Byte()
        Return RecordRings.CardRecord(iCard, 24)
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Dim oCards = Records.Cards
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.1.0" : Return {TakeSN(d)}
            Case "1.3.0" : Password = PacketTool.ToHex(b) : Return {Ok()}
            Case "1.5.0" : Password = "FFFFFFFF" : Return {Ok()}
            Case "1.8.0" : Return {Version(d)}
            Case "1.10.1" : Return {Keep("RecordMode", d)}
            Case "1.10.129" : Return {Give("RecordMode", d, 1)}
            Case "1.11.0", "1.11.16" : WatchOn = True : Return {Ok()}
            Case "1.11.1", "1.11.17" : WatchOn = False : Return {Ok()}
            Case "1.11.2" : Return {Reply(d, {CByte(If(WatchOn, 1, 0))})}
            Case "2.1.0" : Return {Give("Time", d, 7, RecordRings.BCDTime(Date.Now))}
            Case "2.2.0" : Return {Keep("Time", d)}
            Case "7.1.0" : Return {Reply(d, BE(10000, 2).Concat(BE(oCards.Count, 2)).ToArray)}
            Case "7.2.0" : oCards.Clear() : Return {Ok()}
            Case "7.3.0" : Return CardList(d, 2)
            Case "7.3.1" : Return {Reply(d, Records.Card(b, 8))}
            Case "7.4.0" : Records.WriteCards(b, 5, 0, 8) : Return {Ok()}
            Case "7.5.0" : Records.DeleteCards(b, 4, 0) : Return {Ok()}
            Case "8.1.0" : Return {Reply(d, Records.Info(2))}
            Case "8.2.0", "8.3.0", "8.4.0" : Return RecordAnswer(d, 2, 2, 2)
        End Select
        Return MyBase.Answer(d)
    End Function
End Class
