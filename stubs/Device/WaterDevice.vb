' Stand-in for a Water controller (Normal packet family) as 006 drives it: SN, connection password,
' version, clock, record mode, cards (8 bytes each), two record rings (card records 24 bytes, system
' records 8) and the watch stream. The IC check sector 007 reads is answered in ICCheckDevice.vb.
Partial Public Class WaterDevice
    Private ReadOnly mStore As New RecordRings(2)
    Private mNextCard As UInteger = 1000

    Public Overrides Sub AddRecords(iCount As Integer)
        For i As Integer = 1 To iCount
            mStore.Rings(1).Add(RecordRings.CardRecord(CUInt(i), 24))
        Next
    End Sub

    Protected Overrides Function NextWatchRecord() As IMPacketData
        mNextCard += 1UI
        Dim b As Byte() = RecordRings.CardRecord(mNextCard, 24)
        mStore.Rings(1).Add(b)
        Return Make(0, 1, 0, b)
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Dim oCards = mStore.Cards
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.1.0" : SN = Text.Encoding.ASCII.GetString(b, 0, 16) : Return {Ok()}
            Case "1.3.0" : Password = PacketTool.ToHex(b) : Return {Ok()}
            Case "1.5.0" : Password = "FFFFFFFF" : Return {Ok()}
            Case "1.8.0" : Return {Give("Ver", d, 4, Text.Encoding.ASCII.GetBytes("0102"))}
            Case "1.10.1" : Return {Keep("RecordMode", d)}
            Case "1.10.129" : Return {Give("RecordMode", d, 1)}
            Case "1.11.0", "1.11.16" : WatchOn = True : Return {Ok()}
            Case "1.11.1", "1.11.17" : WatchOn = False : Return {Ok()}
            Case "1.11.2" : Return {Reply(d, {CByte(If(WatchOn, 1, 0))})}
            Case "2.1.0" : Return {Give("Time", d, 7, RecordRings.BCDTime(Date.Now))}
            Case "2.2.0" : Return {Keep("Time", d)}
            Case "7.1.0" : Return {Reply(d, BE(10000, 2).Concat(BE(oCards.Count, 2)).ToArray)}
            Case "7.2.0" : oCards.Clear() : Return {Ok()}
            Case "7.3.0" : Return mStore.CardFrames(2).Select(Function(f) Reply(d, f)).Concat({Reply(d, BE(oCards.Count, 2), &HFF)}).ToList
            Case "7.3.1" : Return {Reply(d, mStore.Card(b, 8))}
            Case "7.4.0" : mStore.WriteCards(b, 5, 0, 8) : Return {Ok()}
            Case "7.5.0" : mStore.DeleteCards(b, 4, 0) : Return {Ok()}
            Case "8.1.0" : Return {Reply(d, mStore.Info(2))}
            Case "8.2.0" : mStore.Clear() : Return {Ok()}
            Case "8.3.0" : mStore.Upload(b(0)) = CInt(PacketTool.ReadBE(b, 1, 2)) : Return {Ok()}
            Case "8.4.0" ' count, first address, the records; then the count
                Dim n As Integer
                Dim bData As Byte() = mStore.RecordData(b(0), PacketTool.ReadBE(b, 1, 2), PacketTool.ReadBE(b, 3, 2), 2, 2, n)
                Return {Reply(d, bData), Reply(d, BE(n, 2), &HFF)}
        End Select
        Return MyBase.Answer(d)
    End Function
End Class
