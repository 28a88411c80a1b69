' Converts between TCPInfo fields and a 31-byte LAN settings block: MAC at 0-5, auto-IP flag at 6,
' addresses and ports at 7-22, and the two DNS addresses at 23-30.
Namespace LANConverter
''' <summary>
'''   一体机TCP信息
''' </summary>
Public Class LANTCP
    Inherits TCPInfo

    Public Overrides Sub SetByte(ByVal bData() As Byte)
        mSetData = bData.Clone
        mMAC = copyOfRange(bData, 0, 6)
        mAutoIP = bData(6) = &H1
        mIP = copyOfRange(bData, 7, 4)
        mIPMask = copyOfRange(bData, 11, 4)
        mIPGateway = copyOfRange(bData, 15, 4)
        mTCPPort = ModTool.ByteToInt16(bData, 19)
        mUDPPort = ModTool.ByteToInt16(bData, 21)
        mDNS = ModTool.copyOfRange(bData, 23, 4)
        mDNSBackup = ModTool.copyOfRange(bData, 27, 4)
    End Sub

    Public Overrides Function GetBytes() As Byte()
        Dim bData(30) As Byte
        Array.Copy(mMAC, 0, bData, 0, 6)
        Dim bIP() As Byte = GetByte_IPInfo()
        ' The first 17 bytes of GetByte_IPInfo fill offsets 6-22, which SetByte reads back as the
        ' flag, addresses and ports.
        Array.Copy(bIP, 0, bData, 6, 17)
        Array.Copy(mDNS, 0, bData, 23, 4)
        Array.Copy(mDNSBackup, 0, bData, 27, 4)
        Return bData
    End Function

End Class
End Namespace
