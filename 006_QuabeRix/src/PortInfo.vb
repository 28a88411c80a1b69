''' <summary>
''' Keeps one byte per port in an array sized once by the constructor. A port count of 0 gives an
''' empty array, and the zero-based indexer reads and writes entries in place.
''' </summary>
Public Class PortInfo

    Private mValue() As Byte

    Public Sub New(ByVal iPortCount As Short)
        ReDim mValue(iPortCount - 1)
    End Sub

    Public ReadOnly Property Count() As Long
        Get
            Return mValue.Count
        End Get
    End Property

    Default Public Property Item(ByVal iIndex As Integer) As Byte
        Get
            Return mValue(iIndex)
        End Get
        Set(ByVal value As Byte)
            mValue(iIndex) = value
        End Set
    End Property

End Class
