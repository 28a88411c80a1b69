Namespace LANConverter
''' <summary>
''' A converter setting the device reads and writes as a block of bytes, held as it comes.
''' </summary>
Public MustInherit Class LANSettingBytes
    Private mData As Byte()
    Protected Sub New(ByVal iLen As Integer)
        mData = New Byte(iLen - 1) {}
    End Sub
    Public Sub SetByte(ByVal bData() As Byte)
        mData = bData.Clone
    End Sub
    Public Function GetBytes() As Byte()
        Return mData.Clone
    End Function
End Class

''' <summary>A converter's WIFI settings: 92 bytes.</summary>
Public Class WifiTCP
    Inherits LANSettingBytes
    Public Sub New()
        MyBase.New(92)
    End Sub
End Class

''' <summary>A converter's list of TCP server terminals: 237 bytes.</summary>
Public Class ServerTCP
    Inherits LANSettingBytes
    Public Sub New()
        MyBase.New(237)
    End Sub
End Class

''' <summary>A converter's wireless 485 parameters: 8 bytes.</summary>
Public Class Wireless485
    Inherits LANSettingBytes
    Public Sub New()
        MyBase.New(8)
    End Sub
    Public Sub SetBytes(ByVal bData() As Byte)
        SetByte(bData)
    End Sub
End Class
End Namespace
