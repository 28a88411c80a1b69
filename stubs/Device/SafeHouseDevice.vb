' Stand-in for a SafeHouse controller (DES packet family): SN, connection password (8 bytes),
' version, clock, record mode, cards (17 bytes: begin and end card 8 bytes each, type), five record
' rings (card records 16 bytes) and the watch stream, kept in memory. Any other command is
' acknowledged with &H21/&H01.
Public Class SafeHouseDevice
    Inherits FamilyDevice

    Private ReadOnly mStore As New RecordRings(5)
    Private mNextCard As UInteger = 1000

    Protected Overrides Function NewDecompile() As INPacketDecompile
        Return New DESPacket.DESPacketDecompile
    End Function
    Protected Overrides Function NewPacket() As INPacket
        Return New DESPacket.DESPacket
    End Function
    Protected Overrides Function NewData() As IMPacketData
        Return New DESPacket.DESPacketData
    End Function
    Protected Overrides ReadOnly Property EquptType As Integer
        Get
            Return Connect.ConnectInfo.e_EquptType.SafeHouse
        End Get
    End Property

    ''' <summary>A card record: card 8 bytes (number in the last 4), BCD yyMMddHHmmss, event 1, spare.</summary>
    Private Function CardRecord(iCard As UInteger) As Byte()
        Dim b As Byte() = RecordRings.CardRecord(iCard, 16)
        Return New Byte() {0, 0, 0, 0}.Concat(b.Skip(1).Take(10)).Concat({CByte(1), CByte(0)}).ToArray
    End Function

    Public Overrides Sub AddRecords(iCount As Integer)
        For i As Integer = 1 To iCount
            mStore.Rings(1).Add(CardRecord(CUInt(i)))
        Next
    End Sub

    Protected Overrides Function NextWatchRecord() As IMPacketData
        mNextCard += 1UI
        Dim b As Byte() = CardRecord(mNextCard)
        mStore.Rings(1).Add(b)
        Return Make(0, 1, 0, b)
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Dim oCards = mStore.Cards
        Select Case $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}"
            Case "1.1.0" : Return {Reply(d, PacketTool.Fit(Text.Encoding.ASCII.GetBytes(SN), 16))}
            Case "1.1.240", "1.1.255" : SN = Text.Encoding.ASCII.GetString(b, 0, 16) : Return {Ok()}
            Case "1.2.0" : Password = PacketTool.ToHex(b) : Return {Ok()}
            Case "1.2.1" : Return {Reply(d, PacketTool.PasswordBytes(Password, 8))}
            Case "1.2.2" : Password = "FFFFFFFFFFFFFFFF" : Return {Ok()}
            Case "1.4.0" : Return {Give("Ver", d, 8, Text.Encoding.ASCII.GetBytes("01020304"))}
            Case "1.6.1" : Return {Keep("RecordMode", d)}
            Case "1.6.0" : Return {Give("RecordMode", d, 1)}
            Case "1.8.0" : WatchOn = True : Return {Ok()}
            Case "1.8.1" : WatchOn = False : Return {Ok()}
            Case "2.1.0" : Return {Give("Time", d, 7, RecordRings.BCDTime(Date.Now))}
            Case "2.2.0" : Return {Keep("Time", d)}
            Case "7.1.0" : Return {Reply(d, BE(10000, 2).Concat(BE(oCards.Count, 2)).ToArray)}
            Case "7.2.0" : oCards.Clear() : Return {Ok()}
            Case "7.3.0" : Return mStore.CardFrames(2).Select(Function(f) Reply(d, f)).Concat({Reply(d, BE(oCards.Count, 2), &HFF)}).ToList
            Case "7.4.0" : mStore.WriteCards(b, 17, 4, 17) : Return {Ok()}
            Case "7.5.0" : mStore.DeleteCards(b, 16, 4) : Return {Ok()}
            Case "8.1.0" ' per ring: size, first kept, record pointer, upload pointer (4 bytes each)
                Return {Reply(d, mStore.Rings.Keys.SelectMany(Function(i) BE(RecordRings.Size, 4).Concat(BE(0, 4)).Concat(BE(mStore.Rings(i).Count, 4)).Concat(BE(mStore.Upload(i), 4))).ToArray)}
            Case "8.2.0" : mStore.Clear() : Return {Ok()}
            Case "8.3.0" : mStore.Upload(b(0)) = CInt(PacketTool.ReadBE(b, 1, 4)) : Return {Ok()}
            Case "8.4.0" ' count, first address, the records; then the count
                Dim n As Integer
                Dim bData As Byte() = mStore.RecordData(b(0), PacketTool.ReadBE(b, 1, 4), PacketTool.ReadBE(b, 5, 2), 1, 4, n)
                Return {Reply(d, bData), Reply(d, BE(n, 2), &HFF)}
        End Select
        Return {Ok()}
    End Function
End Class
