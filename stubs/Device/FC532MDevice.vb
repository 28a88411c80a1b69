' Stand-in for an FC-532M card reader (Reader packet family, addressed by --addr): its address, version
' and parameters (Reads, by FamilyDevice's rule: 1,n written, 1,n+&H80 read), and one IC card lying on
' it: 40 sectors of 16-byte blocks kept in memory (IC_WriteData stores, IC_ReadData returns, each with
' the key its sector trailer holds), its card number pushed as a card-seen record every --watch-ms. Any
' other command is acknowledged with &H21/&H01.
Public Class FC532MDevice
    Inherits ReaderDevice

    ''' <summary>The card's blocks by "sector.block".</summary>
    Private ReadOnly mBlocks As New Dictionary(Of String, Byte())
    ''' <summary>The parameter reads 1,&amp;H84..&amp;H89.</summary>
    Protected Overrides ReadOnly Property Reads As String = "1.132.0=3 1.133.0=2 1.134.0=2 1.135.0=29 1.136.0=12 1.137.0=5"
    Protected Overrides Function ReadsOf(t As Integer, i As Integer, p As Integer) As String()
        Return {$"{t}.{i + &H80}.0"}
    End Function
    Public CardNumber As UInteger = 12345678

    Public Sub New()
        WatchOn = True
    End Sub

    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.FC532M

    ''' <summary>The card seen: card type 1, 4 data bytes (the card number).</summary>
    Protected Overrides Function NextWatchRecord() As IMPacketData
        Return Make(0, 1, 0, New Byte() {1, 4}.Concat(BE(CardNumber, 4)).ToArray)
    End Function

    Private Function Block(iSector As Integer, iBlock As Integer) As Byte()
        Dim b As Byte() = Nothing
        If Not mBlocks.TryGetValue(iSector & "." & iBlock, b) Then b = New Byte(15) {}
        ' An unwritten sector trailer (block 3; 15 above sector 31) holds the blank keys FFFFFFFFFFFF and access bits FF078069.
        If Not mBlocks.ContainsKey(iSector & "." & iBlock) AndAlso iBlock = If(iSector < 32, 3, 15) Then b = {255, 255, 255, 255, 255, 255, 255, 7, 128, 105, 255, 255, 255, 255, 255, 255}
        Return b
    End Function

    ''' <summary>Whether the request's key (key type b(3): 1 key A, 2 key B; key b(4..9)) opens sector b(0), as its trailer says.</summary>
    Private Function KeyOk(b As Byte()) As Boolean
        Dim t As Byte() = Block(b(0), If(b(0) < 32, 3, 15))
        Return PacketTool.Slice(b, 4, 6).SequenceEqual(PacketTool.Slice(t, If(b(3) = 2, 10, 0), 6))
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        ' Reading or writing blocks with a key the sector's trailer doesn't hold: result 2 (wrong key).
        If d.CmdType = 2 AndAlso (d.CmdIndex = 1 OrElse d.CmdIndex = 2) AndAlso Not KeyOk(b) Then Return {Reply(d, New Byte() {2, b(0), b(1), b(2)})}
        Select Case $"{d.CmdType}.{d.CmdIndex}"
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
        Return MyBase.Answer(d)
    End Function
End Class
