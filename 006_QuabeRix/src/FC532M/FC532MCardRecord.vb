Namespace FC532M
''' <summary>
''' A card the FC-532M reader saw, as it pushes it: card type, card data length, then the card
''' data; the card number is the data's last 4 bytes.
''' </summary>
Public Class FC532MCardRecord
    Inherits Record

    Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
        mRecordData = bData.Clone
        RecordType = iType
        mCardByte = bData.Copy(2, bData(1))
        mCard = mCardByte.Copy(Math.Max(0, mCardByte.Length - 4), Math.Min(4, mCardByte.Length)).ToInt32
    End Sub

    Public Overrides ReadOnly Property DataLen As Integer
        Get
            Return If(mRecordData Is Nothing, 0, mRecordData.Length)
        End Get
    End Property
End Class
End Namespace
