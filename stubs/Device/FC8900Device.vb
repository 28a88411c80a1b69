' Stand-in for an FC8900 access controller (FC8800 packet family): identity, clock, cards, record rings,
' week time groups, the watch stream and a firmware upload (its CRC checked), kept in memory. Its
' other reads (Reads) answer by FamilyDevice's rule: parameters (1,10,p written, 1,10,p+&H80 read), door
' and other settings (par 0 with 1, 2 with 3), and states, zeros until written. Any other command is
' acknowledged with &H21/&H01.
Public Class FC8900Device
    Inherits FamilyDevice

    ''' <summary>Cards (CardLen bytes each) by card number.</summary>
    Private ReadOnly mCards As New SortedDictionary(Of UInteger, Byte())
    ''' <summary>The six record rings (record number 1..6), records by 1-based address.</summary>
    Private ReadOnly mRings As New Dictionary(Of Integer, List(Of Byte()))
    Private ReadOnly mUpload As New Dictionary(Of Integer, UInteger)
    ''' <summary>The firmware file received so far, by the frames' start index.</summary>
    Private ReadOnly mFile As New List(Of Byte)
    Private mClockOffset As TimeSpan
    Private mNextCard As UInteger = 1000
    Public Const RingSize As Integer = 1000
    ''' <summary>Bytes of one card.</summary>
    Protected Overridable ReadOnly Property CardLen As Integer = 33

    Public Sub New()
        For i As Integer = 1 To 6
            mRings(i) = New List(Of Byte())
            mUpload(i) = 0
        Next
    End Sub

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.FC8800
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.FC8900
    Protected Overrides ReadOnly Property TimeGroups As (Type As Integer, Len As Integer, At As Integer, EndLen As Integer)? = (6, 226, 1, 4)
    Protected Overrides ReadOnly Property Reads As String = "1.6.0=137 1.7.0=2 1.9.0=18 1.10.255=92 1.10.129=1 1.10.130=1 " &
        "1.10.132=4 1.10.133=1 1.10.134=1 1.10.135=2 1.10.136=10 1.10.137=1 1.10.138=1 1.10.139=1 1.10.140=40 1.10.142=13 " &
        "1.10.143=1 1.10.144=1 1.10.145=10 1.12.2=1 1.12.18=1 1.14.0=52 1.14.1=2 1.18.1=1 1.18.3=1 1.19.1=1 1.21.1=1 1.23.1=1 " &
        "1.240.1=30 1.240.3=2 2.3.0=2 3.1.0=4 3.2.0=4 3.5.0=281 3.6.0=229 3.7.1=226 3.8.0=3 3.9.0=3 3.10.1=2 3.11.1=7 3.12.0=2 " &
        "3.14.0=5 3.15.0=227 3.16.0=226 3.17.1=4 3.18.3=341 3.19.1=2 3.20.1=2 3.21.1=2 3.21.3=5 3.22.1=3 3.23.1=3 3.24.1=4 " &
        "3.24.3=3+ 3.25.1=25 3.25.3=25 5.1.0=4 10.4.0=1 10.5.0=2"

    ''' <summary>A net-number search's answer: the TCP block (what SetTCPInfo kept).</summary>
    Protected Overrides Function SearchData() As Byte()
        Return Kept("1.6.0", 137)
    End Function

    ''' <summary>Stores a card record (record number 1) of the card, as swiped now.</summary>
    Private Function AddCardRecord(iCard As UInteger) As Byte()
        Dim b As Byte() = New Byte(12) {}
        BE(iCard, 4).CopyTo(b, 1)
        ToBCD(Clock.ToString("yyMMddHHmmss")).CopyTo(b, 5)
        b(11) = 1 : b(12) = 1
        mRings(1).Add(b)
        Return b
    End Function

    Public Overrides Sub AddRecords(iCount As Integer)
        For i As Integer = 1 To iCount
            AddCardRecord(CUInt(i))
        Next
    End Sub

    Private ReadOnly Property Clock As Date
        Get
            Return Date.Now + mClockOffset
        End Get
    End Property

    Protected Overrides Function NextWatchRecord() As IMPacketData
        mNextCard += 1UI
        Return Make(0, 1, 0, AddCardRecord(mNextCard))
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.1.0" : Return {TakeSN(d, 5)}
            Case "1.2.0" : Return {ReplySN(d)}
            Case "1.3.0"
                Password = PacketTool.ToHex(b) : SealWith = Password : Return {Ok()}
            Case "1.4.0" : Return {Reply(d, PacketTool.PasswordBytes(Password, 4))}
            Case "1.5.0" : Password = "FFFFFFFF" : Return {Ok()}
            Case "1.8.0" : Return {Version(d)}
            Case "1.11.0" : WatchOn = True : Return {Ok()}
            Case "1.11.1" : WatchOn = False : Return {Ok()}
            Case "1.11.2" : Return {Reply(d, {CByte(If(WatchOn, 1, 0))})}
            Case "2.1.0"
                If b.Length >= 8 Then ' a firmware data frame: start index, length, then the bytes
                    Dim iAt As Integer = CInt(PacketTool.ReadBE(b, 0, 4))
                    Do While mFile.Count < iAt + b.Length - 8 : mFile.Add(0) : Loop
                    For i As Integer = 8 To b.Length - 1 : mFile(iAt + i - 8) = b(i) : Next
                    Return {Ok()}
                End If
                Dim t As Date = Clock
                Dim bTime As Byte() = ToBCD(t.ToString("ssmmHHddMM") & "0" & Weekday(t, FirstDayOfWeek.Monday) & t.ToString("yy"))
                Return {Reply(d, bTime)}
            Case "2.2.0"
                Dim s As String = PacketTool.ToHex(b)
                Dim t As New Date(2000 + CInt(s.Substring(12, 2)), CInt(s.Substring(8, 2)), CInt(s.Substring(6, 2)),
                                  CInt(s.Substring(4, 2)), CInt(s.Substring(2, 2)), CInt(s.Substring(0, 2)))
                mClockOffset = t - Date.Now
                Return {Ok()}
            Case "7.1.0" : Return {Reply(d, BE(0, 4).Concat(BE(0, 4)).Concat(BE(100000, 4)).Concat(BE(mCards.Count, 4)).ToArray)}
            Case "7.2.0" : mCards.Clear() : Return {Ok()}
            Case "7.3.0" ' the whole list, three cards a packet, then the count
                Dim oReplies As New List(Of IMPacketData)
                For i As Integer = 0 To mCards.Count - 1 Step 3
                    Dim oPart = mCards.Values.Skip(i).Take(3).ToList
                    oReplies.Add(Make(d.CmdType + &H30, 3, 0, BE(oPart.Count, 4).Concat(oPart.SelectMany(Function(c) c)).ToArray))
                Next
                oReplies.Add(Reply(d, BE(mCards.Count, 4), &HFF))
                Return oReplies
            Case "7.3.1"
                Dim bCard As Byte() = Nothing
                If Not mCards.TryGetValue(CUInt(PacketTool.ReadBE(b, 1, 4)), bCard) Then bCard = Enumerable.Repeat(CByte(255), CardLen).ToArray
                Return {Reply(d, bCard)}
            Case "7.4.0"
                For i As Integer = 0 To CInt(PacketTool.ReadBE(b, 0, 4)) - 1
                    mCards(CUInt(PacketTool.ReadBE(b, 5 + i * CardLen, 4))) = PacketTool.Slice(b, 4 + i * CardLen, CardLen)
                Next
                Return {Ok()}
            Case "7.5.0"
                For i As Integer = 0 To CInt(PacketTool.ReadBE(b, 0, 4)) - 1
                    mCards.Remove(CUInt(PacketTool.ReadBE(b, 5 + i * 5, 4)))
                Next
                Return {Ok()}
            Case "8.1.0" ' per ring: size, record pointer, upload pointer, circular flag
                Return {Reply(d, Enumerable.Range(1, 6).SelectMany(Function(i) BE(RingSize, 4).Concat(BE(mRings(i).Count, 4)).Concat(BE(mUpload(i), 4)).Concat({CByte(0)})).ToArray)}
            Case "8.2.0"
                For i As Integer = 1 To 6
                    mRings(i).Clear() : mUpload(i) = 0
                Next
                Return {Ok()}
            Case "8.3.0" : mUpload(b(0)) = CUInt(PacketTool.ReadBE(b, 1, 4)) : Return {Ok()}
            Case "8.4.0" ' records from a 1-based address: count, first address, then number + record each
                Dim oRing = mRings(b(0))
                Dim lBegin As Integer = CInt(PacketTool.ReadBE(b, 1, 4)), iCount As Integer = CInt(PacketTool.ReadBE(b, 5, 4))
                Dim oRecords = Enumerable.Range(lBegin, iCount).Where(Function(a) a <= oRing.Count).ToList
                Dim bData = BE(oRecords.Count, 4).Concat(oRecords.SelectMany(Function(a) BE(a, 4).Concat(oRing(a - 1)))).ToArray
                Return {Make(d.CmdType + &H30, 4, 0, bData), Reply(d, BE(oRecords.Count, 4), &HFF)}
            Case "10.1.0" : mFile.Clear() : Return {Reply(d, {1})} ' firmware upload start: accepted
            Case "3.1.0" ' the upload's closing CRC (GetReaderInfo sends none): 1 when it matches the bytes kept, else 0
                If b.Length = 2 Then Return {Reply(d, {CByte(If(PacketTool.ReadBE(b, 0, 2) = PacketTool.CRC16(mFile.ToArray, 0, mFile.Count), 1, 0))})}
        End Select
        Return Stored(d)
    End Function
End Class
