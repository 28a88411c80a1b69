''' <summary>
''' Converts fixed-length device byte records to and from objects. It covers POS reservations (8
''' bytes), subsidies (16 bytes), a weekly reservation timetable and five kinds of safe-house log
''' record. Each class pairs SetBytes, which parses a buffer, with DataLen, which gives its size;
''' the POS types also have GetBytes, which writes the same layout back. The timetable cuts its
''' buffer into one slice per day, and each day cuts its slice into 7-byte segments. Log records
''' keep a copy of the raw bytes and run the base null check before decoding. They then map the
''' event byte to an event value through a shared 256-entry table that each record class builds on
''' first use.
''' </summary>
Public Class POSReservationList
  Implements IComparable(Of POSReservationList), INData
  Protected mCard As UInt32
  Protected mReservation As Date
  ''' <summary>
  ''' GetBytes copies these bits into a single byte, so it is expected to hold at most eight bits;
  ''' bit 0 becomes the least significant bit of that byte.
  ''' </summary>
  Protected mTimeGroup As BitArray
  Public Sub New(ByVal iCard As UInt32, ByVal bReservation As DateTime, ByVal bTimeGroup As BitArray)
    mCard = iCard
    mReservation = bReservation
    mTimeGroup = bTimeGroup
  End Sub
  ''' <summary>
  ''' Without a date or time group, the reservation defaults to the current moment and eight cleared
  ''' time-group bits.
  ''' </summary>
  Public Sub New(ByVal iCard As UInt32)
    mCard = iCard
    mReservation = Now
    mTimeGroup = New BitArray(8)
  End Sub
  Public Sub New()
    mCard = 0
    mReservation = Now
    mTimeGroup = New BitArray(8)
  End Sub
  Public Property Card() As UInt32
    Get
      Return mCard
    End Get
    Set(ByVal Value As UInt32)
      mCard = Value
    End Set
  End Property
  Public Property Reservation() As Date
    Get
      Return mReservation
    End Get
    Set(ByVal Value As Date)
      mReservation = Value
    End Set
  End Property
  Public Property TimeGroup() As BitArray
    Get
      Return mTimeGroup
    End Get
    Set(ByVal Value As BitArray)
      mTimeGroup = Value
    End Set
  End Property
  ''' <summary>
  ''' 8 = 4 card bytes + 3 date bytes + 1 time-group byte, the layout used by SetBytes and GetBytes.
  ''' </summary>
  Public ReadOnly Property DataLen() As Integer Implements INData.DataLen
    Get
      Return 8
    End Get
  End Property
  ''' <summary>
  ''' Expects at least 8 bytes: card in 0-3, date in 4-6, time-group bits in byte 7.
  ''' </summary>
  Public Sub SetBytes(ByVal bData() As Byte) Implements INData.SetBytes
    mCard = ByteToInt32(bData, 0, 4)
    mReservation = ByteToDate(copyOfRange(bData, 4, 3))
    mTimeGroup = New BitArray(New Byte() {bData(7)})
  End Sub

  Public Function GetBytes() As Byte() Implements INData.GetBytes
    Dim temp As New List(Of Byte)(8)
    temp.AddRange(Int32ToByte(mCard))
    ' Only year, month and day are written, so the time of day is lost on a round trip. CByte
    ' throws unless the year is 2000-2255.
    temp.AddRange(ByteToBCDNUM(New Byte() {CByte(mReservation.Year - 2000), CByte(mReservation.Month), CByte(mReservation.Day)}))
    Dim b(0) As Byte
    mTimeGroup.CopyTo(b, 0)
    temp.Add(b(0))
    Return temp.ToArray
  End Function

  ''' <summary>
  ''' Orders by card number only, so two reservations for the same card compare equal; a Nothing
  ''' argument sorts before any instance.
  ''' </summary>
  Public Function CompareTo(ByVal other As POSReservationList) As Integer Implements IComparable(Of POSReservationList).CompareTo
    If other Is Nothing Then Return 1
    Dim iresult As Integer = mCard.CompareTo(other.mCard)
    Return iresult
  End Function
End Class

''' <summary>
''' A subsidy record of 16 bytes: card (4), status flag plus money (3), date (4), paid money (3),
''' type (1), ID (1).
''' </summary>
Public Class POSSubsidy : Implements IComparable(Of POSSubsidy), INData
  Protected mCard As UInt32
  ''' <summary>
  ''' Carried in the top bit of the first money byte rather than in a byte of its own.
  ''' </summary>
  Protected mStatus As Byte
  Protected mMoney As UInt32
  Protected mSubsidyDate As DateTime
  Protected mPayMoney As UInt32
  Protected mSubsidyID As Byte
  Protected mSubsidyType As Byte
  Public Sub New()
  End Sub
  Public Property Card() As UInt32
    Get
      Return mCard
    End Get
    Set(ByVal Value As UInt32)
      mCard = Value
    End Set
  End Property
  Public Property Money() As UInt32
    Get
      Return mMoney
    End Get
    Set(ByVal Value As UInt32)
      mMoney = Value
    End Set
  End Property
  Public Property SubsidyDate() As Date
    Get
      Return mSubsidyDate
    End Get
    Set(ByVal Value As Date)
      mSubsidyDate = Value
    End Set
  End Property
  Public Property Status() As Byte
    Get
      Return mStatus
    End Get
    Set(ByVal Value As Byte)
      mStatus = Value
    End Set
  End Property
  Public Property PayMoney() As UInt32
    Get
      Return mPayMoney
    End Get
    Set(ByVal Value As UInt32)
      mPayMoney = Value
    End Set
  End Property
  Public Property SubsidyType() As Byte
    Get
      Return mSubsidyType
    End Get
    Set(ByVal Value As Byte)
      mSubsidyType = Value
    End Set
  End Property
  Public Property SubsidyID() As Byte
    Get
      Return mSubsidyID
    End Get
    Set(ByVal Value As Byte)
      mSubsidyID = Value
    End Set
  End Property
  Public ReadOnly Property DataLen() As Integer Implements INData.DataLen
    Get
      Return 16
    End Get
  End Property

  ''' <summary>
  ''' Orders by card, then by subsidy date when the cards match.
  ''' </summary>
  Public Function CompareTo(ByVal other As POSSubsidy) As Integer Implements IComparable(Of POSSubsidy).CompareTo
    Dim iresult As Integer = mCard.CompareTo(other.mCard)
    If iresult = 0 Then
      Return mSubsidyDate.CompareTo(other.mSubsidyDate)
    End If
    Return iresult
  End Function

  Public Sub SetBytes(ByVal bData() As Byte) Implements INData.SetBytes
    mCard = bData.ToInt32(0, 4)
    Dim btemp() As Byte = bData.Copy(4, 3)

    ' Isolates bit 7 of byte 4, so Status is always 0 or 1 after parsing. For example, &H85 gives
    ' Status 1.
    Status = (btemp(0) And &H80) >> 7
    ' Clears the flag so it is not counted as money; &H85 becomes &H05 before the three bytes are
    ' combined.
    btemp(0) = btemp(0) And &H7F
    mMoney = btemp.ToInt32
    ' The date takes four bytes, 7-10, decoded by BitToDateTime; paid money follows in bytes
    ' 11-13.
    mSubsidyDate = BitToDateTime(bData.Copy(7, 4))
    btemp = bData.Copy(11, 3)
    mPayMoney = btemp.ToInt32
    mSubsidyType = bData(14)
    mSubsidyID = bData(15)
  End Sub

  ''' <summary>
  ''' Mirror of SetBytes, producing the same 16-byte order.
  ''' </summary>
  Public Function GetBytes() As Byte() Implements INData.GetBytes
    Dim temp As New List(Of Byte)(16)
    temp.AddRange(Int32ToByte(mCard))
    Dim topnum() As Byte = Int32To3Byte(mMoney)
    ' Only Status = 1 sets the flag; any other value is written as 0. Money must fit in 23 bits,
    ' or its top bit would be read back as the flag.
    If Status = 1 Then
      topnum(0) = topnum(0) Or &H80
    End If
    temp.AddRange(topnum)
    temp.AddRange(DateTimeToBit(mSubsidyDate))
    temp.AddRange(Int32To3Byte(mPayMoney))
    temp.Add(mSubsidyType)
    temp.Add(mSubsidyID)
    Return temp.ToArray
  End Function

End Class


Public Class ReservationTimeGroup
  Inherits WeekTimeGroup
  ''' <summary>
  ''' Replaces the base class day list with seven reservation day groups, one per week day.
  ''' </summary>
  Public Sub New()
    MyBase.New(Connect.ConnectInfo.e_EquptType.POS)
    mDay = New List(Of DayTimeGroup)
    Dim t(6) As ReservationWorkDayTimeGroup
    For i As Integer = 0 To 6
      t(i) = New ReservationWorkDayTimeGroup
    Next
    mDay.AddRange(t)
  End Sub
  ''' <summary>
  ''' 392 = 7 days × 8 segments × 7 bytes per segment.
  ''' </summary>
  Public Overrides ReadOnly Property DataLen() As Integer
    Get
      Return 392
    End Get
  End Property


  ''' <summary>
  ''' GetWeekList gives the order of day indexes for the chosen first week day: the j-th block of
  ''' the buffer goes to day aa(j).
  ''' </summary>
  Public Overrides Sub SetBytes(ByVal iFistWeekIndex As Integer, ByVal bData() As Byte)
    Dim bTemp() As Byte
    Dim i As Integer = 0

    Dim aa As Integer() = GetWeekList(iFistWeekIndex)
    ' Block length is day 0's count times 7; with 8 segments that is 56 bytes per day.
    Dim tlen As Integer = mDay(0).Count * 7
    ReDim bTemp(tlen - 1)
    For j As Integer = 0 To 6
      ' A short buffer ends parsing at the first incomplete block, leaving the remaining days
      ' unchanged.
      If i + tlen > bData.Length Then
        Return
      End If
      ' bTemp is reused for every day; this works because the day group copies each segment's
      ' bytes into its own buffer.
      Array.Copy(bData, i, bTemp, 0, tlen)
      i += tlen
      mDay(aa(j)).SetBytes(bTemp)
    Next
  End Sub
End Class


Public Class ReservationWorkDayTimeGroup
  Inherits DayTimeGroup

  Public Sub New()
    MyBase.New(Connect.ConnectInfo.e_EquptType.POS)
  End Sub

  ''' <summary>
  ''' The argument is not used: the list is always rebuilt with exactly eight segments, numbered 1
  ''' to 8.
  ''' </summary>
  Public Overrides Sub SetSegmentCount(ByVal iTimeSegmentCount As Byte)
    Dim t(7) As ReservationTimeSegment
    For i As Integer = 0 To 7
      t(i) = New ReservationTimeSegment(CByte(i + 1))

    Next
    mSegment.Clear()
    mSegment.AddRange(t)
  End Sub


  ''' <summary>
  ''' Hands consecutive 7-byte slices to the segments in list order; a trailing partial slice is
  ''' ignored, as are segments beyond the data.
  ''' </summary>
  Public Overrides Sub SetBytes(ByVal bData() As Byte)
    Dim bTemp(6) As Byte
    Dim i As Integer = 0
    Dim itemplen As Integer = 7
    For j As Integer = 0 To mSegment.Count - 1
      If i + itemplen > bData.Length Then
        Return
      End If

      Array.Copy(bData, i, bTemp, 0, itemplen)
      i += itemplen
      mSegment(j).SetBytes(bTemp)
    Next
  End Sub
End Class


''' <summary>
''' A 7-byte slot: ID, begin hour, begin minute, end hour, end minute, week day, fixed number.
''' </summary>
Public Class ReservationTimeSegment
  Inherits TimeSegment
  Private mID As Byte
  Private mReservationWeekDay As Byte
  Private mReservationFixedNum As Byte

  Public Sub New(ByVal iID As Byte)
    mID = iID
  End Sub

  Public ReadOnly Property ID() As Byte
    Get
      Return mID
    End Get
  End Property
  Public Property ReservationWeekDay() As Byte
    Get
      Return mReservationWeekDay
    End Get
    Set(ByVal Value As Byte)
      ' Values outside 0-7 are silently ignored; Byte is never negative, so only the upper bound
      ' matters.
      If Value >= 0 And Value <= 7 Then
        mReservationWeekDay = Value
      End If
    End Set
  End Property
  Public Property ReservationFixedNum() As Byte
    Get
      Return mReservationFixedNum
    End Get
    Set(ByVal Value As Byte)
      ' Values above 8 are silently ignored.
      If Value >= 0 And Value <= 8 Then
        mReservationFixedNum = Value
     End If
    End Set
  End Property

  Public Overrides Function GetBytes() As Byte()
    Dim bData(6) As Byte
    bData(0) = mID

    ' A slot with both times at MinValue is written as empty: bytes 1-4 are &HFF, and bytes 5-6
    ' stay 0 whatever the week day and fixed number hold.
    If BeginTime = Date.MinValue And EndTime = DateTime.MinValue Then
      For i As Integer = 1 To 4
        bData(i) = &HFF
      Next
      Return bData
    End If
    ' Each hour and minute passes through ByteToBCDNUM separately; SetBytes reverses this with
    ' BCDToByte.
    bData(1) = ByteToBCDNUM(CByte(BeginTime.Hour))
    bData(2) = ByteToBCDNUM(CByte(BeginTime.Minute))
    bData(3) = ByteToBCDNUM(CByte(EndTime.Hour))
    bData(4) = ByteToBCDNUM(CByte(EndTime.Minute))
    bData(5) = mReservationWeekDay
    bData(6) = mReservationFixedNum
    Return bData
  End Function


  Public Overrides Sub SetBytes(ByVal bData() As Byte)
    Dim bCanBCDToByte As Boolean = True
    mID = bData(0)
    ' Reset first so an empty or invalid slot leaves week day and fixed number at 0.
    mReservationWeekDay = 0
    mReservationFixedNum = 0
    ' Any time byte above 89, such as the &HFF filler from GetBytes, marks the slot as having no
    ' times.
    For i As Integer = 1 To 4
      If Not bData(i) <= 89 Then
        bCanBCDToByte = False
        Exit For
      End If
    Next
    If bCanBCDToByte Then
      mReservationWeekDay = bData(5)
      mReservationFixedNum = bData(6)
      ' Converts the whole 7-byte buffer; only entries 1-4 are used for the times.
      Dim btemp() As Byte = BCDToByte(bData)
      BeginTime = TimeSerial(btemp(1), btemp(2), 0)
      EndTime = TimeSerial(btemp(3), btemp(4), 0)
      Return
    End If
    ' Nothing for a Date is Date.MinValue, so this is the state that GetBytes writes back as an
    ' empty slot.
    BeginTime = Nothing
    EndTime = Nothing
  End Sub
End Class



Public Class SafeHouseRecord_CardRecord
  Inherits Record
  ''' <summary>
  ''' Shared by all card records and indexed by the raw event byte (0-255).
  ''' </summary>
  Private Shared mCodeList(255) As Record.eRecordEvent
  Public Sub New()
  End Sub
  ''' <summary>
  ''' The table is built lazily: entry 255 is 0 (Nothing) until IniCode runs and sets it to -255, so
  ''' the build runs once.
  ''' </summary>
  Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
    If mCodeList(mCodeList.Length - 1) = Nothing Then
      IniCode()
    End If
    Return mCodeList(iIndex)
  End Function
  Private Shared Sub IniCode()
    For i As Integer = 0 To mCodeList.Length - 1
      ' Unmapped codes store the negated raw byte, e.g. raw 4 becomes -4, so unknown events stay
      ' distinguishable; entry 0 stays 0.
      mCodeList(i) = i * -1
    Next
    mCodeList(1) = eRecordEvent.eCardOpen
    mCodeList(2) = eRecordEvent.eCardInvalid
    mCodeList(3) = eRecordEvent.eCardBlacklist
    mCodeList(5) = eRecordEvent.SafeHouseUseCard
    mCodeList(6) = eRecordEvent.eControlInvalid_Card
    mCodeList(7) = eRecordEvent.eCardLocked
    mCodeList(8) = eRecordEvent.SafeHouseSuspensionCard
  End Sub

  ''' <summary>
  ''' The raw bytes are cloned before the null check, so even an empty record keeps its original
  ''' data.
  ''' </summary>
  Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
    mRecordData = TryCast(bData.Clone(), Byte())
    RecordType = iType
    CheckNull(bData)
    If IsNULL() Then Return

    ' The first 8 bytes are kept as the card bytes, while the card number itself comes from bytes
    ' 4-7.
    Dim tempbyte(7) As Byte
    Array.Copy(bData, tempbyte, 8)
    Card = ByteToInt32(tempbyte, 4, 4)
    mCardByte = tempbyte
    ' Bytes 8-13 hold the date and byte 14 the event code; the door is always 1 because these
    ' records carry no door byte.
    EventDate = ByteToDateTime(copyOfRange(bData, 8, 6))
    DoorNum = 1
    EventCode = GetCode(bData(14))
  End Sub

  Public Overrides ReadOnly Property DataLen() As Integer
    Get
      Return 16
    End Get
  End Property
End Class

''' <summary>
''' An 8-byte event log record: date in bytes 0-5, event code in 6, door number in 7.
''' </summary>
Public Class SafeHouseRecord_EventRecord : Inherits Record
  Private Shared mCodeList(255) As eRecordEvent

  Public Sub New()
  End Sub
  ''' <summary>
  ''' Same lazy build as in the other record classes: the table is filled on the first lookup.
  ''' </summary>
  Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
    If mCodeList(mCodeList.Length - 1) = Nothing Then
      IniCode()
    End If
    Return mCodeList(iIndex)
  End Function
  Private Shared Sub IniCode()
    ' Codes without a mapping become their negated value.
    For i As Integer = 0 To mCodeList.Length - 1
      mCodeList(i) = i * -1
    Next
    mCodeList(1) = eRecordEvent.eButtonEntry
    mCodeList(2) = eRecordEvent.eButton
    mCodeList(3) = eRecordEvent.eButtonSafety
    mCodeList(4) = eRecordEvent.eButtonLocked
    mCodeList(5) = eRecordEvent.eEntry
    mCodeList(6) = eRecordEvent.eExit
    mCodeList(7) = eRecordEvent.eSoftwareOpen
    mCodeList(8) = eRecordEvent.eSoftwareClose
    mCodeList(9) = eRecordEvent.eSoftwareHoldOpen
    mCodeList(10) = eRecordEvent.eSoftwareLocked
    mCodeList(11) = eRecordEvent.eSoftwareUnlocked
    mCodeList(12) = eRecordEvent.eSoftwareAutoHoldOpen
    mCodeList(13) = eRecordEvent.eSoftwareAutoClosed
    mCodeList(14) = eRecordEvent.eMuchEntry
  End Sub

  Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
    mRecordData = TryCast(bData.Clone(), Byte())
    RecordType = iType
    CheckNull(bData)

    If IsNULL() Then Return

    EventDate = ByteToDateTime(copyOfRange(bData, 0, 6))
    EventCode = GetCode(bData(6))
    DoorNum = bData(7)
  End Sub

  Public Overrides ReadOnly Property DataLen() As Integer
    Get
      Return 8
    End Get
  End Property

End Class


''' <summary>
''' An 8-byte door-state record, with the same layout as the event record but its own code table.
''' </summary>
Public Class SafeHouseRecord_DoorStateRecord : Inherits Record
  Private Shared mCodeList(255) As eRecordEvent

  Public Sub New()
  End Sub
  Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
    If mCodeList(mCodeList.Length - 1) = Nothing Then
      IniCode()
    End If
    Return mCodeList(iIndex)
  End Function
  Private Shared Sub IniCode()
    For i As Integer = 0 To mCodeList.Length - 1
      mCodeList(i) = i * -1
    Next
    mCodeList(1) = eRecordEvent.eOpenedState
    mCodeList(2) = eRecordEvent.eClosedState
    ' Only codes 1-3 have named states; all others map to their negated value.
    mCodeList(3) = eRecordEvent.eNoClosed
  End Sub

  Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
    mRecordData = TryCast(bData.Clone(), Byte())
    RecordType = iType
    CheckNull(bData)

    If IsNULL() Then Return

    EventDate = ByteToDateTime(copyOfRange(bData, 0, 6))
    EventCode = GetCode(bData(6))
    DoorNum = bData(7)
  End Sub

  Public Overrides ReadOnly Property DataLen() As Integer
    Get
      Return 8
    End Get
  End Property

End Class


''' <summary>
''' An 8-byte alarm record laid out like the event record.
''' </summary>
Public Class SafeHouseRecord_AlarmRecord : Inherits Record
  Private Shared mCodeList(255) As eRecordEvent

  Public Sub New()
  End Sub
  Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
    If mCodeList(mCodeList.Length - 1) = Nothing Then
      IniCode()
    End If
    Return mCodeList(iIndex)
  End Function
  Private Shared Sub IniCode()
    For i As Integer = 0 To mCodeList.Length - 1
      mCodeList(i) = i * -1
    Next
    mCodeList(&H1) = eRecordEvent.eAlarmshock
    mCodeList(&H2) = eRecordEvent.eAlarmDoorcloserSteal

    mCodeList(&H3) = eRecordEvent.eAlarmGlass
    mCodeList(&H4) = eRecordEvent.eAlarmCameraSteal
    mCodeList(&H5) = eRecordEvent.eAlarmCPUHigh
    mCodeList(&H6) = eRecordEvent.eAlarmCPULow
    mCodeList(&H7) = eRecordEvent.eAlarmTemperatureHigh
    mCodeList(&H8) = eRecordEvent.eAlarmTemperatureLow
    mCodeList(&H9) = eRecordEvent.eAlarmVoltageHigh
    mCodeList(&HA) = eRecordEvent.eAlarmVoltageLow
    mCodeList(&HB) = eRecordEvent.eAlarmLockPicking
    mCodeList(&HC) = eRecordEvent.eAlarmLockSteal
    mCodeList(&HD) = eRecordEvent.eAlarmHoldUse
    mCodeList(&HE) = eRecordEvent.eAlarmUrgent
    mCodeList(&HF) = eRecordEvent.eAlarmBalcklist
    mCodeList(&H10) = eRecordEvent.eAlarmTumble

    ' Each closing code is its opening code with bit 7 set: &H05 is eAlarmCPUHigh and &H85 is
    ' eAlarmCPUHighClose.
    mCodeList(&H81) = eRecordEvent.eAlarmshockClose
    mCodeList(&H82) = eRecordEvent.eAlarmDoorcloserStealClose
    mCodeList(&H83) = eRecordEvent.eAlarmGlassClose
    mCodeList(&H84) = eRecordEvent.eAlarmCameraStealClose
    mCodeList(&H85) = eRecordEvent.eAlarmCPUHighClose
    mCodeList(&H86) = eRecordEvent.eAlarmCPULowClose
    mCodeList(&H87) = eRecordEvent.eAlarmTemperatureHighClose
    mCodeList(&H88) = eRecordEvent.eAlarmTemperatureLowClose
    mCodeList(&H89) = eRecordEvent.eAlarmVoltageHighClose
    mCodeList(&H8A) = eRecordEvent.eAlarmVoltageLowClose
    mCodeList(&H8B) = eRecordEvent.eAlarmLockPickingClose
    mCodeList(&H8C) = eRecordEvent.eAlarmLockStealClose
    mCodeList(&H8D) = eRecordEvent.eAlarmHoldUseClose
    mCodeList(&H8E) = eRecordEvent.eAlarmUrgentClose
    mCodeList(&H8F) = eRecordEvent.eAlarmBalcklistClose
    mCodeList(&H90) = eRecordEvent.eAlarmTumbleClose
  End Sub
  Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
    mRecordData = TryCast(bData.Clone(), Byte())
    RecordType = iType
    CheckNull(bData)
    If IsNULL() Then Return
    EventDate = ByteToDateTime(copyOfRange(bData, 0, 6))
    EventCode = GetCode(bData(6))
    DoorNum = bData(7)
  End Sub
  Public Overrides ReadOnly Property DataLen() As Integer
    Get
      Return 8
    End Get
  End Property
End Class


''' <summary>
''' An 8-byte system record: date in bytes 0-5 and event code in byte 6.
''' </summary>
Public Class SafeHouseRecord_SystemRecord : Inherits Record
  Private Shared mCodeList(255) As eRecordEvent

  Public Sub New()
  End Sub
  Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
    If mCodeList(mCodeList.Length - 1) = Nothing Then
      IniCode()
    End If
    Return mCodeList(iIndex)
  End Function
  Private Shared Sub IniCode()
    For i As Integer = 0 To mCodeList.Length - 1
      mCodeList(i) = i * -1
    Next
    mCodeList(1) = eRecordEvent.eSystemRun
    mCodeList(2) = eRecordEvent.eSystemRestart
    mCodeList(3) = eRecordEvent.eSystemFormat
    mCodeList(4) = eRecordEvent.eSystemResetButton
    mCodeList(5) = eRecordEvent.eSystemWorkVIP
    mCodeList(6) = eRecordEvent.eSystemWorkNormal
    mCodeList(7) = eRecordEvent.eSystemSuspension
    mCodeList(8) = eRecordEvent.eSystemBusiness
  End Sub


  Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
    mRecordData = TryCast(bData.Clone(), Byte())
    RecordType = iType
    CheckNull(bData)

    If IsNULL() Then Return

    ' Unlike the other 8-byte records, no door number is read; byte 7 is left unused.
    EventDate = ByteToDateTime(copyOfRange(bData, 0, 6))
    EventCode = GetCode(bData(6))
  End Sub

  Public Overrides ReadOnly Property DataLen() As Integer
    Get
      Return 8
    End Get
  End Property
End Class
