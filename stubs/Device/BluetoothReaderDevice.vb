' Stand-in for a Bluetooth reader controller (FC8800 packet family): SN, connection password, version,
' clock, record mode, cards (13 bytes, number in bytes 0-3), five record rings (card records 12 bytes)
' and the watch stream, kept in memory. Any other command is acknowledged with &H21/&H01.
Public Class BluetoothReaderDevice
    Inherits FamilyDevice

    Private ReadOnly mStore As New RecordRings(5)
    Private mNextCard As UInteger = 1000

    Protected Overrides Function NewDecompile() As INPacketDecompile
        Return New FC8800Packet.FC8800PacketDecompile
    End Function
    Protected Overrides Function NewPacket() As INPacket
        Return New FC8800Packet.FC8800Packet
    End Function
    Protected Overrides Function NewData() As IMPacketData
        Return New FC8800Packet.FC8800PacketData
    End Function
    Protected Overrides ReadOnly Property EquptType As Integer
        Get
            Return Connect.ConnectInfo.e_EquptType.BluetoothReader
        End Get
    End Property

    ''' <summary>A card record: card 4, BCD yyMMddHHmmss, reader type 1, spare.</summary>
    Private Shared Function CardRecord(iCard As UInteger) As Byte()
        Return RecordRings.CardRecord(iCard, 13).Skip(1).ToArray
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
            Case "1.1.0", "1.1.1" : SN = Text.Encoding.ASCII.GetString(b, 0, 16) : Return {Ok()}
            Case "1.2.0" : Return {Reply(d, PacketTool.Fit(Text.Encoding.ASCII.GetBytes(SN), 16))}
            Case "1.3.0" : Password = PacketTool.ToHex(b) : SealWith = Password : Return {Ok()}
            Case "1.4.0" : Return {Reply(d, PacketTool.PasswordBytes(Password, 4))}
            Case "1.5.0" : Password = "FFFFFFFF" : SealWith = Password : Return {Ok()}
            Case "1.8.0" : Return {Give("Ver", d, 4, Text.Encoding.ASCII.GetBytes("0102"))}
            Case "1.9.1" : Return {Keep("RecordMode", d)}
            Case "1.9.0" : Return {Give("RecordMode", d, 1)}
            Case "1.11.0" : WatchOn = True : Return {Ok()}
            Case "1.11.1" : WatchOn = False : Return {Ok()}
            Case "2.1.0" : Return {Give("Time", d, 7, RecordRings.BCDTime(Date.Now))}
            Case "2.2.0" : Return {Keep("Time", d)}
            Case "7.1.0" : Return {Reply(d, BE(10000, 4).Concat(BE(0, 4)).Concat(BE(10000, 4)).Concat(BE(oCards.Count, 4)).ToArray)}
            Case "7.2.0" : oCards.Clear() : Return {Ok()}
            Case "7.3.0" : Return mStore.CardFrames(4).Select(Function(f) Reply(d, f)).Concat({Reply(d, BE(oCards.Count, 4), &HFF)}).ToList
            Case "7.3.1" : Return {Reply(d, mStore.Card(b, 13))}
            Case "7.4.0" : mStore.WriteCards(b, 13, 0, 13) : Return {Ok()}
            Case "7.5.0" : mStore.DeleteCards(b, 4, 0) : Return {Ok()}
            Case "8.1.0" : Return {Reply(d, mStore.Info(4))}
            Case "8.2.0" : mStore.Clear() : Return {Ok()}
            Case "8.3.0" : mStore.Upload(b(0)) = CInt(PacketTool.ReadBE(b, 1, 4)) : Return {Ok()}
            Case "8.4.0" ' count, first address, the records; then the count
                Dim n As Integer
                Dim bData As Byte() = mStore.RecordData(b(0), PacketTool.ReadBE(b, 1, 4), PacketTool.ReadBE(b, 5, 2), 2, 4, n)
                Return {Reply(d, bData), Reply(d, BE(n, 2), &HFF)}
        End Select
        Return {Ok()}
    End Function
End Class
