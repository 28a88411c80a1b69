' One reader work period, made up of a begin time, an end time and an 8-bit work-type mask. It is
' stored as five bytes: BCD begin hour, BCD begin minute, BCD end hour, BCD end minute, then the
' mask byte. GetBytes and SetBytes convert between the properties and this layout.
Namespace FC8900
Public Class ReaderWorkTimeSegment
    Inherits TimeSegment
#Region "字段"
    Private mWortType As BitArray = New BitArray(8, False)
#End Region
#Region "属性"

    Public Property WortType() As BitArray
        Get
            Return mWortType
        End Get
        Set(ByVal value As BitArray)
            mWortType = value
        End Set
    End Property
#End Region

#Region "公开方法"
    Public Overrides Function GetBytes() As Byte()

        Dim bData(4) As Byte
        ' An empty segment is written with &HFF in the four time bytes and a zero mask byte, and
        ' SetBytes reads this back as empty.
        If BeginTime = Nothing And EndTime = Nothing Then
            For i As Integer = 0 To bData.Length - 2
                bData(i) = &HFF
            Next
            Return bData
        End If
        Dim ba(0) As Byte
        mWortType.CopyTo(ba, 0)

        bData(0) = ModTool.ByteToBCDNUM(BeginTime.Hour)
        bData(1) = ModTool.ByteToBCDNUM(BeginTime.Minute)
        bData(2) = ModTool.ByteToBCDNUM(EndTime.Hour)
        bData(3) = ModTool.ByteToBCDNUM(EndTime.Minute)
        bData(4) = ba(0)
        Return bData

    End Function
    Public Overrides Sub SetBytes(ByVal bData() As Byte)

        Dim bIsVlidTime As Boolean = True

        For i As Integer = 0 To 3
            ' 89 is &H59, the largest valid BCD minute. Any larger byte, including the &HFF empty
            ' marker, makes the whole segment empty.
            If bData(i) > 89 Then
                bIsVlidTime = False
                Exit For
            End If
        Next

        If bIsVlidTime Then

            Dim btype(0) As Byte
            btype(0) = bData(4)
            Dim bTime() As Byte = ModTool.BCDToByte(bData)
            BeginTime = TimeSerial(bTime(0), bTime(1), 0)
            EndTime = TimeSerial(bTime(2), bTime(3), 0)
            mWortType = New BitArray(btype)

        Else

            BeginTime = Nothing
            EndTime = Nothing
            mWortType = New BitArray(8, False)

        End If
    End Sub
#End Region

End Class
End Namespace
