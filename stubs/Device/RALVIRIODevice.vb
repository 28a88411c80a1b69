' Stand-in for a RALVIRIO printer (RALVIRIO packet family: a command byte, no SN or password): it
' answers connect, baud rate and print, and takes a file upload (&H90 begin, &H91 offset and data,
' &H92 the file's CRC-16), answering the last with 1 when the CRC of the bytes it kept matches, else 0.
Public Class RALVIRIODevice
    Inherits FamilyDevice

    Private mCommand As Byte
    Private ReadOnly mFile As New List(Of Byte)

    Protected Overrides ReadOnly Property Packets As PacketFamily = PacketFamily.RALVIRIO
    Protected Overrides ReadOnly Property EquptType As Integer = Connect.ConnectInfo.e_EquptType.RALVIRIO
    ''' <summary>Every frame is for the printer; its command byte is the frame's Code.</summary>
    Protected Overrides Function IsBroadcast(p As INPacket) As Boolean
        mCommand = CByte(p.Code And &HFF)
        Return False
    End Function
    Protected Overrides Function IsForMe(p As INPacket) As Boolean
        Return True
    End Function

    Protected Overrides Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Dim bReply As Byte() = Nothing
        Select Case mCommand
            Case &H82 : Store("Printed") = b
            Case &H90 : mFile.Clear()
            Case &H91
                Dim iOffset As Integer = CInt(PacketTool.ReadBE(b, 0, 3))
                Do While mFile.Count < iOffset + b.Length - 3
                    mFile.Add(0)
                Loop
                For i As Integer = 3 To b.Length - 1
                    mFile(iOffset + i - 3) = b(i)
                Next
            Case &H92
                Dim bFile As Byte() = mFile.ToArray
                bReply = {CByte(If(PacketTool.ReadBE(b, 0, 2) = PacketTool.CRC16(bFile, 0, bFile.Length), 1, 0))}
        End Select
        Return {Make(2, 0, 0, bReply)}
    End Function
End Class
