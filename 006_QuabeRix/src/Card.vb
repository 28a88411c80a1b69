' Stores a 32-bit card number with a type flag. Cards are ordered by number alone and are packed
' into a fixed 5-byte record through INData.
Imports QuabeRix.Command

Public Class Card
    Implements IComparable(Of Card)
    Implements INData
    Public Enum eCardType
        eNormal
        eBlacklist
        eLose
    End Enum
    Protected mCard As UInt32
    Protected mCardType As eCardType
    Public Sub New(ByVal iCard As UInt32, ByVal iType As eCardType)
        mCard = iCard : mCardType = iType
    End Sub
    Public Sub New(ByVal iCard As UInt32)
        ' With no type given, a card gets the blacklist type, not the normal type.
        mCard = iCard : mCardType = eCardType.eBlacklist
    End Sub
    Public Sub New()
        mCard = 0 : mCardType = eCardType.eBlacklist
    End Sub

    Public Property ma As UInt32
        Get
            Return mCard
        End Get
        Set(value As UInt32)
            mCard = value
        End Set
    End Property
    Public Property CardType As eCardType
        Get
            Return mCardType
        End Get
        Set(value As eCardType)
            mCardType = value
        End Set
    End Property
    Public Overridable Function GetBytes() As Byte() Implements INData.GetBytes
        ' Bounds 0 to 4 give five bytes: four for the number, then one for the type, matching
        ' DataLen.
        Dim bData(4) As Byte
        Array.Copy(Int32ToByte(mCard), bData, 4)
        bData(4) = CType(mCardType, Byte)
        Return bData
    End Function
    Public Overridable Sub SetBytes(bData() As Byte) Implements INData.SetBytes
        mCard = ByteToInt32(bData, 0, 4)
        ' Reads the same layout that GetBytes writes, so the buffer needs at least five bytes from
        ' index 0.
        mCardType = CType(bData(4), eCardType)
    End Sub

    Public Function CompareTo(other As Card) As Integer Implements IComparable(Of Card).CompareTo
        If other Is Nothing Then Return 1
        ' The type is ignored, so two cards with the same number but different types compare
        ' equal. A Nothing other sorts before this card.
        Return mCard.CompareTo(other.ma)
    End Function

    Public Overridable ReadOnly Property DataLen As Integer Implements INData.DataLen
        Get
            Return 5
        End Get
    End Property
End Class
