''' <summary>
''' CRC-16/CCITT-FALSE (polynomial &amp;H1021, initial &amp;HFFFF, no reflection, no final XOR) of a
''' whole buffer, the check of an uploaded file.
''' </summary>
Public Class CRC16_C
    Public Shared Function CreateCRC16(ByVal data() As Byte) As UShort
        Return Packet.PacketTool.CRC16(data, 0, data.Length)
    End Function
End Class
