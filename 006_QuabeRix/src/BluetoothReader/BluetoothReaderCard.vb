Namespace BluetoothReader
''' <summary>
''' A card of the Bluetooth reader's list: 13 bytes, the card number in bytes 0-3; the other bytes
''' are kept as the device gave them.
''' </summary>
Public Class BluetoothReaderCard
    Inherits Card
    Private mData As Byte() = New Byte(12) {}

    Public Overrides Function GetBytes() As Byte()
        Dim bData() As Byte = mData.Clone
        Array.Copy(Int32ToByte(mCard), bData, 4)
        Return bData
    End Function

    Public Overrides Sub SetBytes(ByVal bData() As Byte)
        Array.Copy(bData, mData, Math.Min(bData.Length, 13))
        mCard = ByteToInt32(bData, 0, 4)
    End Sub

    Public Overrides ReadOnly Property DataLen As Integer
        Get
            Return 13
        End Get
    End Property
End Class
End Namespace
