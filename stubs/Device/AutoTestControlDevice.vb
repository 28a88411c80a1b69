' Stand-in for an auto test control board (Reader packet family, addressed by --addr): its address,
' version, clock (1,&H16 written, 1,&H15 read), its settings (each read index n, written at n+1) and
' one record ring of 16-byte test records, kept in memory. Any other command is acknowledged with
' &H21/&H01. It pushes no records.
Public Class AutoTestControlDevice
    Inherits ReaderDevice

    Private ReadOnly mStore As New RecordRings(1)
    ''' <summary>Reply lengths of the setting reads: controller code, SN title, SN series, MAC series, download time, work status.</summary>
    Private Shared ReadOnly ParLen As New Dictionary(Of Integer, Integer) From {{13, 1}, {15, 8}, {17, 10}, {19, 9}, {23, 2}, {25, 1}}

    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.AutoTestControl

    ''' <summary>A test record: SN 8 ASCII, MAC number 3, time 4, event 1.</summary>
    Public Overrides Sub AddRecords(iCount As Integer)
        For i As Integer = 1 To iCount
            mStore.Rings(1).Add(Text.Encoding.ASCII.GetBytes("AT" & i.ToString("000000")).Concat(BE(i, 3)).Concat({CByte(0), CByte(0), CByte(0), CByte(0), CByte(1)}).ToArray)
        Next
    End Sub

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Select Case $"{d.CmdType}.{d.CmdIndex}"
            Case "1.21" : Return {Give("Time", d, 7, ToBCD(Date.Now.ToString("yyyyMMddHHmmss")))}
            Case "1.22" : Return {Keep("Time", d)}
            Case "4.1" : Return {Reply(d, BE(RecordRings.Size, 4).Concat(BE(0, 4)).Concat(BE(mStore.Rings(1).Count, 4)).Concat(BE(mStore.Upload(1), 4)).ToArray)}
            Case "4.2" : mStore.Clear() : Return {Ok()}
            Case "4.5" : mStore.Upload(1) = CInt(PacketTool.ReadBE(b, 0, 4)) : Return {Ok()}
            Case "4.8" ' count, first address, the records; then the count (index &H88)
                Dim n As Integer
                Dim bData As Byte() = mStore.RecordData(1, PacketTool.ReadBE(b, 0, 4), PacketTool.ReadBE(b, 4, 2), 1, 4, n)
                Return {Reply(d, bData), Make(d.CmdType + &H30, &H88, 0, BE(n, 2))}
        End Select
        If d.CmdType = 1 AndAlso ParLen.ContainsKey(d.CmdIndex) Then Return {Give("Par" & d.CmdIndex, d, ParLen(d.CmdIndex))}
        If d.CmdType = 1 AndAlso ParLen.ContainsKey(d.CmdIndex - 1) Then Return {Keep("Par" & (d.CmdIndex - 1), d)}
        Return MyBase.Answer(d)
    End Function
End Class
