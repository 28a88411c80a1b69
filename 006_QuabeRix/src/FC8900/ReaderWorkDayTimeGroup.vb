' Holds one day of FC8900 reader work settings as eight ReaderWorkTimeSegment entries. It loads
' them from consecutive 5-byte blocks, with segment i taking bytes 5*i to 5*i+4.
Imports QuabeRix.Connect

Namespace FC8900
Public Class ReaderWorkDayTimeGroup
    Inherits DayTimeGroup

#Region "公开方法"

    Public Sub New()
        MyBase.New(ConnectInfo.e_EquptType.FC8900)

        mSegment = New List(Of TimeSegment)
        SetSegmentCount(8)
    End Sub

    Public Overrides Sub SetSegmentCount(ByVal iTimeSegmentCount As Byte)
        Dim aReaderWork(iTimeSegmentCount - 1) As ReaderWorkTimeSegment

        For i As Integer = 0 To iTimeSegmentCount - 1
            aReaderWork(i) = New ReaderWorkTimeSegment
        Next
        mSegment.Clear()
        mSegment.AddRange(aReaderWork)
    End Sub

    Public Overrides Sub SetBytes(ByVal bData() As Byte)

        Dim WorkBytes(4) As Byte
        Dim StartIndex As Integer = 0
        For i As Integer = 0 To mSegment.Count - 1
            ' A short buffer stops loading quietly and leaves later segments unchanged; for
            ' example, 38 bytes fill only the first seven segments.
            If StartIndex + 5 > bData.Length Then Exit Sub
            Array.Copy(bData, StartIndex, WorkBytes, 0, 5)
            StartIndex = StartIndex + 5
            mSegment(i).SetBytes(WorkBytes)
        Next
    End Sub

#End Region


End Class
End Namespace
