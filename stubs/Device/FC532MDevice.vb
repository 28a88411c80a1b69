' Stand-in for an FC-532M card reader (Reader packet family, addressed by --addr): its address,
' version and parameters (1,n written, 1,n+&H80 read), and one IC card lying on it: 40 sectors of
' 16-byte blocks kept in memory (IC_WriteData stores, IC_ReadData returns), its card number pushed
' as a card-seen record every --watch-ms. Any other command is acknowledged with &H21/&H01.
Public Class FC532MDevice
    Inherits FamilyDevice

    ''' <summary>The card's blocks by "sector.block".</summary>
    Private ReadOnly mBlocks As New Dictionary(Of String, Byte())
    ''' <summary>Reply lengths of the parameter reads 1,&amp;H84..&amp;H89.</summary>
    Private Shared ReadOnly ParLen As New Dictionary(Of Integer, Integer) From {{4, 3}, {5, 2}, {6, 2}, {7, 29}, {8, 12}, {9, 5}}
    Public CardNumber As UInteger = 12345678

    Public Sub New()
        WatchOn = True
    End Sub

    Protected Overrides Function NewDecompile() As INPacketDecompile
        Return New ReaderPacket.ReaderPacketDecompile
    End Function
    Protected Overrides Function NewPacket() As INPacket
        Return New ReaderPacket.ReaderPacket
    End Function
    Protected Overrides Function NewData() As IMPacketData
        Return New ReaderPacket.ReaderPacketData
    End Function
    Protected Overrides ReadOnly Property EquptType As Integer
        Get
            Return Connect.ConnectInfo.e_EquptType.FC532M
        End Get
    End Property
    Protected Overrides Function IsForMe(p As INPacket) As Boolean
        Return p.Code = Addr
    End Function
    Protected Overrides Function IsBroadcast(p As INPacket) As Boolean
        Return p.Code = &HFFFF
    End Function

    ''' <summary>The card seen: card type 1, 4 data bytes (the card number).</summary>
    Protected Overrides Function NextWatchRecord() As IMPacketData
        Return Make(0, 1, 0, New Byte() {1, 4}.Concat(BE(CardNumber, 4)).ToArray)
    End Function

    Private Function Block(iSector As Integer, iBlock As Integer) As Byte()
        Dim b As Byte() = Nothing
        If Not mBlocks.TryGetValue(iSector & "." & iBlock, b) Then b = New Byte(15) {}
        Return b
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Select Case $"{d.CmdType}.{d.CmdIndex}"
            Case "1.1" : Return {Reply(d, {CByte(Addr)})}
            Case "1.241" : Addr = b(0) : Return {Ok()}
            Case "1.3" : Return {Give("Ver", d, 4, Text.Encoding.ASCII.GetBytes("0102"))}
            Case "2.0" ' selected, card type, data length, 8 data bytes (number in the last 4), 2 spare
                Return {Reply(d, New Byte() {1, 1, 8, 0, 0, 0, 0}.Concat(BE(CardNumber, 4)).Concat({CByte(0), CByte(0)}).ToArray)}
            Case "2.1" ' sector, block, byte count: read from the blocks
                Dim bData As Byte() = Enumerable.Range(b(1), (b(2) + 15) \ 16).SelectMany(Function(i) Block(b(0), i)).Take(b(2)).ToArray
                Return {Reply(d, New Byte() {1, b(0), b(1), b(2)}.Concat(bData).ToArray)}
            Case "2.2" ' sector, block, block count, key type, key 6, the blocks' data
                For i As Integer = 0 To b(2) - 1
                    mBlocks(b(0) & "." & (b(1) + i)) = PacketTool.Slice(b, 10 + i * 16, 16)
                Next
                Return {Reply(d, New Byte() {1, b(0), b(1), b(2)})}
        End Select
        If d.CmdType = 1 AndAlso ParLen.ContainsKey(d.CmdIndex) Then Return {Keep("Par" & d.CmdIndex, d)}
        If d.CmdType = 1 AndAlso ParLen.ContainsKey(d.CmdIndex - &H80) Then Return {Give("Par" & (d.CmdIndex - &H80), d, ParLen(d.CmdIndex - &H80))}
        Return {Ok()}
    End Function
End Class
