''' <summary>
''' Holds a device's weekly time schedule as seven DayTimeGroup objects, each owning TimeSegment
''' begin/end pairs whose count depends on the equipment type. Serialization descends the tree:
''' WeekTimeGroup joins the days in a chosen week order, DayTimeGroup joins its segments, and each
''' TimeSegment writes four bytes, with 255 fill for an empty slot. SetBytes walks the same path in
''' reverse, cutting the buffer into equal chunks. Days are addressed by FirstDayOfWeek values,
''' which GetWeekdayIndex maps to list positions with Monday at 0 and Sunday at 6.
''' </summary>
Public Class WeekTimeGroup
    Implements INData

Protected mDay As New List(Of DayTimeGroup)
Protected mIndex As Integer '設備index

Protected mEquptType As Connect.ConnectInfo.e_EquptType

    Public Sub New(ByVal iType As Connect.ConnectInfo.e_EquptType)
        mEquptType = iType
        Dim oDayInfo(6) As DayTimeGroup
        For i As Integer = 0 To 6
            oDayInfo(i) = New DayTimeGroup(iType)
        Next
        mDay.AddRange(oDayInfo)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mDay.Count
        End Get
    End Property

    ''' <summary>
    ''' Index is a FirstDayOfWeek value (Sunday = 1 through Saturday = 7), not a list position:
    ''' Item(FirstDayOfWeek.Monday) returns mDay(0).
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As DayTimeGroup
        Get
            Return mDay.Item(GetWeekdayIndex(Index))
        End Get
    End Property


    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal Value As Integer)
            mIndex = Value
        End Set
    End Property

    Public ReadOnly Property EquptType() As Connect.ConnectInfo.e_EquptType
        Get
            Return mEquptType
        End Get
    End Property

    ''' <summary>
    ''' Bytes for the whole week are seven days times segments per day times four bytes, so 7 × 4 ×
    ''' 4 = 112 and 7 × 8 × 4 = 224. Types whose days build no segments report 0, and unlisted types
    ''' fall back to 112.
    ''' </summary>
    Public Overridable ReadOnly Property DataLen() As Integer Implements INData.DataLen
        Get
            Select Case mEquptType
                Case Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water
                    Return 112
                Case Connect.ConnectInfo.e_EquptType.FC8832, Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8900
                    Return 224
                Case Connect.ConnectInfo.e_EquptType.SafeHouse
                    Return 0
                Case Connect.ConnectInfo.e_EquptType.LANConverter
                    Return 0
            End Select
            Return 112
        End Get

    End Property

    Public Overridable Function GetBytes() As Byte() Implements INData.GetBytes
        ' The default layout starts with Monday.
        Return GetBytes(FirstDayOfWeek.Monday)
    End Function

    ''' <summary>
    ''' Writes the seven days in week order starting from iFistWeekIndex. For FirstDayOfWeek.Sunday
    ''' the order is Sunday, Monday and on through Saturday.
    ''' </summary>
    Public Function GetBytes(ByVal iFistWeekIndex As Integer) As Byte()
        Dim byData As New List(Of Byte)
        Dim iIndex As Integer
        Dim weeks() As Integer
        weeks = GetWeekList(iFistWeekIndex)
        For iIndex = 0 To 7 - 1
            byData.AddRange(mDay(weeks(iIndex)).GetBytes())
        Next
        Return byData.ToArray
    End Function

    Public Sub SetBytes(ByVal bData() As Byte) Implements INData.SetBytes
        SetBytes(FirstDayOfWeek.Monday, bData)
    End Sub

    Public Overridable Sub SetBytes(ByVal iFistWeekIndex As Integer, ByVal bData() As Byte)
        Dim iStartReadByte As Integer = 0
        Dim bTempData() As Byte
        ' Chunk size per day is the first day's segment count times four bytes. All days share
        ' that count because the constructor builds them alike.
        Dim iReadByteCnt = mDay.Item(0).Count * 4
        Dim weeks() As Integer
        weeks = GetWeekList(iFistWeekIndex)
        ReDim bTempData(iReadByteCnt - 1)
        For iIndex As Integer = 0 To 7 - 1
            ' A buffer too short for the next day ends the read quietly, leaving that day and
            ' later ones unchanged.
            If (iStartReadByte + iReadByteCnt) > bData.Length Then
                Exit Sub
            End If
            ' bTempData is reused for every day. TimeSegment.SetBytes turns each slice into Date
            ' values at once, so the next copy can overwrite the buffer.
            Array.Copy(bData, iStartReadByte, bTempData, 0, iReadByteCnt)
            iStartReadByte += iReadByteCnt
            mDay.Item(weeks(iIndex)).SetBytes(bTempData)
        Next
    End Sub

    ''' <summary>
    ''' Returns the seven list positions in serialization order, rotated to start at the given day.
    ''' For Sunday, tempWeekindex = 6: the first loop sets ReadIndex(0) = 6 and leaves Cnt at 1,
    ''' then the second loop fills positions 1 to 6 with 0 to 5, giving {6,0,1,2,3,4,5}.
    ''' </summary>
    Protected Function GetWeekList(ByVal iFistWeekIndex As Integer) As Integer()
        Dim ReadIndex(6) As Integer
        Dim Cnt As Integer
        Dim newCnt As Integer
        Dim tempWeekindex As Integer = GetWeekdayIndex(iFistWeekIndex)
        For Cnt = 0 To (6 - tempWeekindex)
            ReadIndex(Cnt) = tempWeekindex + Cnt
        Next
        If Not tempWeekindex = 0 Then
            newCnt = 0
            For Cnt = Cnt To 6
                ReadIndex(Cnt) = 0 + newCnt
                newCnt += 1
            Next
        End If
        Return ReadIndex
    End Function

    ''' <summary>取得時間在陣列中的Index</summary>
    ''' <param name="iWeekday">日</param>
    Private Function GetWeekdayIndex(ByVal iWeekday As Integer) As Integer
        ' FirstDayOfWeek runs from System = 0 to Saturday = 7, so 11 slots cover it. Unset slots,
        ' System among them, map to 0 (Monday), and values outside 0 to 10 throw.
        Dim WeekIndex(10) As Integer
        WeekIndex(CInt(FirstDayOfWeek.Monday)) = 0
        WeekIndex(CInt(FirstDayOfWeek.Tuesday)) = 1
        WeekIndex(CInt(FirstDayOfWeek.Wednesday)) = 2
        WeekIndex(CInt(FirstDayOfWeek.Thursday)) = 3
        WeekIndex(CInt(FirstDayOfWeek.Friday)) = 4
        WeekIndex(CInt(FirstDayOfWeek.Saturday)) = 5
        WeekIndex(CInt(FirstDayOfWeek.Sunday)) = 6
        Return WeekIndex(iWeekday)
    End Function

    ''' <summary>
    ''' Copies each segment of each day from oSource by round-tripping through TimeSegment bytes, so
    ''' only hours and minutes carry over. The inner loop uses this group's segment counts, so
    ''' oSource needs at least as many segments per day.
    ''' </summary>
    Public Sub CopyFrom(ByVal oSource As WeekTimeGroup)
        Dim iDayIndex As Integer
        ' Each FirstDayOfWeek value, so each day once.
        For i As Integer = FirstDayOfWeek.Sunday To FirstDayOfWeek.Saturday
            iDayIndex = GetWeekdayIndex(i)
            For j As Integer = 0 To mDay(iDayIndex).Count - 1
                mDay(iDayIndex).Item(j).SetBytes(oSource.Item(i).Item(j).GetBytes)
            Next
        Next
    End Sub

End Class

Public Class DayTimeGroup
    Protected mSegment As New List(Of TimeSegment)

    ''' <summary>
    ''' Four segments for POS and Water, and eight for FC8832, BluetoothReader and FC8900. Any other
    ''' type leaves the list empty.
    ''' </summary>
    Public Sub New(ByVal iType As Connect.ConnectInfo.e_EquptType)
        Select Case iType
            Case Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.Water
                SetSegmentCount(4)
            Case Connect.ConnectInfo.e_EquptType.FC8832, Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8900
                SetSegmentCount(8)
            Case Connect.ConnectInfo.e_EquptType.SafeHouse
            Case Connect.ConnectInfo.e_EquptType.LANConverter
        End Select
    End Sub

    ''' <summary>
    ''' Replaces all existing segments with fresh empty ones. A count of 0 yields an empty list.
    ''' </summary>
    Public Overridable Sub SetSegmentCount(ByVal iTimeSegmentCount As Byte)
        Dim mTimeSegment(iTimeSegmentCount - 1) As TimeSegment
        For i As Integer = 0 To iTimeSegmentCount - 1
            mTimeSegment(i) = New TimeSegment
        Next
        mSegment.Clear()
        mSegment.AddRange(mTimeSegment)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mSegment.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As TimeSegment
        Get
            Return mSegment.Item(Index)
        End Get
    End Property

    Public Function GetBytes() As Byte()
        Dim byData As New List(Of Byte)
        For Each oTimeSegment As TimeSegment In mSegment
            byData.AddRange(oTimeSegment.GetBytes)
        Next
        Return byData.ToArray
    End Function

    Public Overridable Sub SetBytes(ByVal bData() As Byte)
        Dim bTempData(3) As Byte
        Dim iStartReadByte As Integer = 0
        For i As Integer = 0 To mSegment.Count - 1
            ' Stops at the first incomplete four-byte group, leaving the remaining segments as
            ' they were.
            If (iStartReadByte + 4) > bData.Length Then
                Exit Sub
            End If
            Array.Copy(bData, iStartReadByte, bTempData, 0, 4)
            iStartReadByte += 4
            mSegment.Item(i).SetBytes(bTempData)
        Next
    End Sub
End Class

Public Class TimeSegment
    ''' <summary>
    ''' Nothing here is midnight of January 1, year 1, which is also what TimeSerial(0, 0, 0)
    ''' returns. So a segment set to 00:00 - 00:00 counts as empty.
    ''' </summary>
    Private mBeginTime As Date = Nothing
    Private mEndTime As Date = Nothing

    Public Property BeginTime() As Date
        Get
            Return mBeginTime
        End Get
        Set(ByVal Value As Date)
            ' Keeps only hour and minute; TimeSerial drops the calendar date and the seconds.
            mBeginTime = TimeSerial(Value.Hour, Value.Minute, 0)
        End Set
    End Property

    Public Property EndTime() As Date
        Get
            Return mEndTime
        End Get
        Set(ByVal Value As Date)
            mEndTime = TimeSerial(Value.Hour, Value.Minute, 0)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Format(mBeginTime, "HH:mm") & " - " & Format(mEndTime, "HH:mm")
    End Function

    Public Overridable Function GetBytes() As Byte()
        Dim byData(3) As Byte
        ' The slot is written as four 255 bytes only when both ends are empty. SetBytes reads
        ' those bytes back as empty.
        If (mBeginTime = Nothing) And (mEndTime = Nothing) Then
            For i As Integer = 0 To byData.Length - 1
                byData(i) = 255
            Next
            Return byData
        End If
        byData(0) = CType(BeginTime.Hour, Byte)
        byData(1) = CType(BeginTime.Minute, Byte)
        byData(2) = CType(EndTime.Hour, Byte)
        byData(3) = CType(EndTime.Minute, Byte)
        Return ModTool.ByteToBCDNUM(byData)
    End Function

    Public Overridable Sub SetBytes(ByVal bData() As Byte)
        Dim isDefault As Boolean = True
        For i As Integer = 0 To bData.Length - 1
            ' Any byte above &H59, such as the 255 fill from GetBytes, marks the slot empty.
            ' isDefault stays True only when every byte passes.
            If bData(i) > &H59 Then
                isDefault = False
                Exit For
            End If
        Next
        If isDefault Then
            Dim byTempBtye() As Byte = ModTool.BCDToByte(bData)
            mBeginTime = TimeSerial(byTempBtye(0), byTempBtye(1), 0)
            mEndTime = TimeSerial(byTempBtye(2), byTempBtye(3), 0)
        Else
            mBeginTime = Nothing
            mEndTime = Nothing
        End If
    End Sub

End Class
