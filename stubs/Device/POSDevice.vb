' Stand-in for a POS (DES packet family) as 006 drives it: SN, connection password (8 bytes, blank
' FFFFFFFFFFFFFFFF), version, clock, record mode, its lists (cards 8 bytes, menus 64, subsidies 16,
' reservations 8, each item keyed by its first 4 bytes; card types 8, keyed by the first), week time
' groups, two record rings (card records 35 bytes) and the watch stream. Its other reads (Reads) answer
' by FamilyDevice's rule (par 0 with 1, 2 with 3, ...). The IC check sector 007 reads is answered in
' ICCheckDevice.vb.
Partial Public Class POSDevice
    Protected Overrides ReadOnly Property Records As RecordRings = New RecordRings(2)
    ''' <summary>The lists by command type: 5 cards, 6 menus, 7 subsidies, 8 card types, 10 reservations.</summary>
    Private ReadOnly mLists As New Dictionary(Of Integer, SortedDictionary(Of String, Byte()))
    Private Shared ReadOnly ItemLen As New Dictionary(Of Integer, Integer) From {{5, 8}, {6, 64}, {7, 16}, {8, 8}, {10, 8}}
    Protected Overrides ReadOnly Property TimeGroups As (Type As Integer, Len As Integer, At As Integer, EndLen As Integer)? = (4, 113, 0, 1)
    Protected Overrides ReadOnly Property Reads As String = "1.3.1=4 1.5.1=7 1.6.0=135 1.7.1=7 1.8.1=4 1.9.1=20 1.9.3=30 " &
        "1.9.5=100 1.9.7=60 1.9.9=5 1.9.11=1 1.11.1=2 1.12.1=13 1.13.1=2 1.13.3=198 1.14.1=6 1.14.3=2 1.15.1=4 1.17.0=86 " &
        "1.18.1=1 1.19.1=64 1.20.1=4 1.21.1=2 1.22.1=1 1.23.1=3 1.240.1=30 2.3.0=2 3.1.1=1 3.2.1=200 3.3.1=18 3.4.1=5 " &
        "3.5.1=2 3.6.1=2 3.7.1=2 3.8.1=3 3.9.1=5 3.10.1=17 3.11.1=3 3.12.0=392 8.1.0=4 8.3.1=8 13.1.1=4 14.1.0=1 14.2.0=1 14.3.0=16"

    Public Sub New()
        Password = "FFFFFFFFFFFFFFFF"
        For Each i In ItemLen.Keys
            mLists(i) = New SortedDictionary(Of String, Byte())
        Next
    End Sub

    ''' <summary>A net-number search's answer: the SN, then the TCP block (what SetTCPInfo kept).</summary>
    Protected Overrides Function SearchData() As Byte()
        Return SNBytes().Concat(Kept("1.6.0", 135)).ToArray
    End Function

    ''' <summary>A card record: serial 3, card 8 (number in the last 4), POS type, card type, event 1,
    ''' time 4 (bit fields, little-endian), then zeros to 35 bytes.</summary>
    Protected Overrides Function CardRecord(iCard As UInteger) As Byte()
        Dim t As Date = Date.Now
        Dim lTime As UInteger = CUInt(t.Year - 2000) Or CUInt(t.Month) << 6 Or CUInt(t.Day) << 10 Or CUInt(t.Hour) << 15 Or CUInt(t.Minute) << 20 Or CUInt(t.Second) << 26
        Dim b As Byte() = New Byte(34) {}
        BE(iCard, 4).CopyTo(b, 7)
        b(11) = 1 : b(12) = 1 : b(13) = 1
        BitConverter.GetBytes(lTime).CopyTo(b, 14)
        Return b
    End Function

    ''' <summary>The next card swiped: its record, after the ring's record count.</summary>
    Protected Overrides Function NextWatchRecord() As IMPacketData
        Dim b As Byte() = NextCardRecord()
        Return Make(0, 1, 0, BE(Records.Rings(1).Count, 4).Concat(b).ToArray)
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.2.0" : Password = PacketTool.ToHex(b) : Return {Ok()}
            Case "1.2.2" : Password = "FFFFFFFFFFFFFFFF" : Return {Ok()}
            Case "1.4.0" : Return {Version(d)}
            Case "1.10.1" : Return {Keep("RecordMode", d)}
            Case "1.10.129" : Return {Give("RecordMode", d, 1)}
            Case "1.16.0" : WatchOn = True : Return {Ok()}
            Case "1.16.1" : WatchOn = False : Return {Ok()}
            Case "2.1.0" : Return {Give("Time", d, 7, RecordRings.BCDTime(Date.Now))}
            Case "2.2.0" : Return {Keep("Time", d)}
            Case "9.1.0" ' per ring: size, first kept, record pointer, upload pointer (4 bytes each)
                Return {Reply(d, Records.Rings.Keys.SelectMany(Function(i) BE(RecordRings.Size, 4).Concat(BE(0, 4)).Concat(BE(Records.Rings(i).Count, 4)).Concat(BE(Records.Upload(i), 4))).ToArray)}
            Case "9.2.0", "9.3.0", "9.4.0" : Return RecordAnswer(d, 4, 1, 4)
        End Select
        If ItemLen.ContainsKey(d.CmdType) Then Return ListAnswer(d, mLists(d.CmdType), ItemLen(d.CmdType))
        Return MyBase.Answer(d)
    End Function

    ''' <summary>A list's commands: 1 count, 2 clear, 3.0 the list, 3.1 one item, 4 write (4.0 items, or for
    ''' subsidies and reservations 4.0 begin a new list, 4.1 items, 4.2 end), 5 delete by key (k bytes).</summary>
    Private Function ListAnswer(d As IMPacketData, oList As SortedDictionary(Of String, Byte()), iLen As Integer) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Dim bReplace As Boolean = d.CmdType = 7 OrElse d.CmdType = 10
        Dim k As Integer = If(d.CmdType = 8, 1, 4)
        Select Case $"{d.CmdIndex}.{d.CmdPar}"
            Case "1.0" : Return {Reply(d, BE(10000, 2).Concat(BE(oList.Count, 2)).ToArray)}
            Case "2.0" : oList.Clear() : Return {Ok()}
            Case "3.0" ' ten items a frame, then the count
                Dim oReplies As New List(Of IMPacketData)
                For i As Integer = 0 To oList.Count - 1 Step 10
                    Dim oPart = oList.Values.Skip(i).Take(10).ToList
                    oReplies.Add(Reply(d, BE(oPart.Count, 2).Concat(oPart.SelectMany(Function(c) c)).ToArray))
                Next
                oReplies.Add(Reply(d, BE(oList.Count, 2), &HFF))
                Return oReplies
            Case "3.1"
                Dim bItem As Byte() = Nothing
                If Not oList.TryGetValue(PacketTool.ToHex(PacketTool.Slice(b, 0, k)), bItem) Then bItem = Enumerable.Repeat(CByte(255), iLen).ToArray
                Return {Reply(d, bItem)}
            Case "4.0", "4.1"
                If bReplace AndAlso d.CmdPar = 0 Then oList.Clear() : Return {Ok()}
                For i As Integer = 0 To b(0) - 1
                    oList(PacketTool.ToHex(PacketTool.Slice(b, 1 + i * iLen, k))) = PacketTool.Slice(b, 1 + i * iLen, iLen)
                Next
                Return {Ok()}
            Case "5.0"
                For i As Integer = 0 To b(0) - 1
                    oList.Remove(PacketTool.ToHex(PacketTool.Slice(b, 1 + i * k, k)))
                Next
                Return {Ok()}
        End Select
        Return {Ok()}
    End Function
End Class
