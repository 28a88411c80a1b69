' Builds a week of seven ReaderWorkDayTimeGroup days for the FC8900. It loads them from one buffer
' of 7 days x 8 segments x 5 bytes = 280 bytes, which matches DataLen.
Imports QuabeRix.Connect
Namespace FC8900

Public Class ReaderWorkWeekTimeGroup
    Inherits WeekTimeGroup
#Region "公开方法"

    Public Sub New()
        MyBase.New(ConnectInfo.e_EquptType.FC8900)
        mDay = New List(Of DayTimeGroup)
        mEquptType = ConnectInfo.e_EquptType.FC8900
        Dim aReaderWork(6) As ReaderWorkDayTimeGroup

        For i As Integer = 0 To 6
            aReaderWork(i) = New ReaderWorkDayTimeGroup
        Next
        mDay.AddRange(aReaderWork)


    End Sub
#End Region
#Region "受保护属性或方法"
    Public Overrides ReadOnly Property DataLen() As Integer
        Get
             Return 7 * (1 * (5 * 8))
        End Get
    End Property

    Public Overrides Sub SetBytes(ByVal iFistWeekIndex As Integer, ByVal bData() As Byte)

        Dim WorkBytes() As Byte
        Dim StartIndex As Integer = 0
        Dim len As Integer
        ' Block j is stored in day aWeekIndex(j), following the order GetWeekList returns for
        ' iFistWeekIndex.
        Dim aWeekIndex() As Integer = GetWeekList(iFistWeekIndex)
        ' The per-day block size comes from the first day's count. With eight segments per day
        ' this is 40 bytes.
        len = mDay(0).Count * 5
        ReDim WorkBytes(len - 1)


        For j As Integer = 0 To 6
            If StartIndex + len > bData.Length Then Exit Sub
            Array.Copy(bData, StartIndex, WorkBytes, 0, len)
            StartIndex = StartIndex + len
            mDay(aWeekIndex(j)).SetBytes(WorkBytes)
        Next

    End Sub

#End Region

End Class
End Namespace
