''' <summary>
''' The constructor creates 64 WeekTimeGroup objects for one equipment type and numbers their Index
''' from 1 to 64. The indexer is zero-based, so position i holds the group whose Index is i + 1.
''' </summary>
Public Class TimeGroupList
    Private mWeekTimeGroup As New List(Of WeekTimeGroup)
    Private mEquptType As QuabeRix.Connect.ConnectInfo.e_EquptType
    Public Sub New(ByVal iType As QuabeRix.Connect.ConnectInfo.e_EquptType)
        Dim aTemp(-1 + 64) As WeekTimeGroup

        mEquptType = iType
        For iLoop As Integer = 0 To 63
            aTemp(iLoop) = New WeekTimeGroup(iType)
            aTemp(iLoop).Index = iLoop + 1
        Next
        mWeekTimeGroup.AddRange(aTemp)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mWeekTimeGroup.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As WeekTimeGroup
        Get
            Return mWeekTimeGroup(Index)
        End Get
    End Property

    Public ReadOnly Property EquptType() As QuabeRix.Connect.ConnectInfo.e_EquptType
        Get
            Return mEquptType
        End Get
    End Property

End Class
