' Stand-in for an auto test control board (Reader packet family, addressed by --addr): its address,
' version, clock (1,&H16 written, 1,&H15 read), its settings and checks (Reads, by FamilyDevice's
' rule: each type 1 read index n, written at n+1) and one record ring of 16-byte test records, kept
' in memory. Any other command is acknowledged with &H21/&H01. It pushes no records.
Public Class AutoTestControlDevice
    Inherits ReaderDevice

    Private ReadOnly mStore As New RecordRings(1)
    ''' <summary>Controller code, SN title, SN series, MAC series, download time, work status; voltage,
    ''' temperature, reader power, relay and LED states; a UDP packet's answer.</summary>
    Protected Overrides ReadOnly Property Reads As String = "1.13.0=1 1.15.0=8 1.17.0=10 1.19.0=9 1.23.0=2 1.25.0=1 2.1.0=7 2.2.0=10 2.4.0=8 2.6.0=1 2.7.0=1 3.4.0=3"
    Protected Overrides Function ReadsOf(t As Integer, i As Integer, p As Integer) As String()
        Return If(t = 1, {$"1.{i - 1}.0"}, {})
    End Function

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
        Return MyBase.Answer(d)
    End Function
End Class
