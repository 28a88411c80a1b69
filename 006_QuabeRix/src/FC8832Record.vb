''' <summary>
''' Card swipe record, 13 bytes: card number at 1-4, event time at 5-10, door at 11 and event
''' code at 12. Byte 0 is not read.
''' </summary>
Public Class FC8832Record_CardRecord
    Inherits Record

    ''' <summary>
    ''' The table has 256 entries, one per possible code byte, so any byte value is a valid
    ''' index.
    ''' </summary>
    Private Shared mCodeList(255) As Record.eRecordEvent

    ''' <summary>
    ''' The constructor does no work, so a record has no content until SetBytes fills it.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Turns a raw event code byte into the shared event enum. Each record class keeps its own
    ''' Shared table, so the same number means different events in different classes: code 1 is
    ''' eCardOpen here but eButton in the button record. Callers pass a Byte widened to Integer, so
    ''' iIndex always falls in 0-255 and indexes the 256-entry table.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        ' Index 0 is never mapped and stays 255 after IniCode, so this zero check runs IniCode
        ' only on first use.
        If mCodeList(0) = 0 Then IniCode()
        ' Example: a byte 12 of 8 returns eCardRepeat, while 0 or any value from 46 to 255 returns
        ' the 255 fallback.
        Return mCodeList(iIndex)
    End Function

    ''' <summary>
    ''' Runs once per class, on the first GetCode call. The filled table is then shared by every
    ''' instance of this class.
    ''' </summary>
    Private Shared Sub IniCode()
        ' Codes without a mapping resolve to 255 rather than to the enum's zero value.
        For i As Integer = 0 To mCodeList.Length - 1
            ' Filling every slot first, index 0 included, is what makes the zero test in GetCode
            ' false from then on, since no later line assigns index 0.
            mCodeList(i) = CType(255, Record.eRecordEvent)
        Next
        ' Card codes run without gaps from 1 to 45, and each code maps to a different event.
        mCodeList(1) = Record.eRecordEvent.eCardOpen
        mCodeList(2) = Record.eRecordEvent.ePasswordOpen
        mCodeList(3) = Record.eRecordEvent.eCardAndPasswordOpen
        mCodeList(4) = Record.eRecordEvent.eInputCardOpen
        mCodeList(5) = Record.eRecordEvent.eFirstCardOpen
        mCodeList(6) = Record.eRecordEvent.eCardHoldOpen
        mCodeList(7) = Record.eRecordEvent.eMuchCardOpen
        mCodeList(8) = Record.eRecordEvent.eCardRepeat
        mCodeList(9) = Record.eRecordEvent.eCardExpire
        mCodeList(10) = Record.eRecordEvent.eCardTimeGroupExpire
        mCodeList(11) = Record.eRecordEvent.eHolidayInvalid
        mCodeList(12) = Record.eRecordEvent.eCardInvalid
        mCodeList(13) = Record.eRecordEvent.ePatrolCard
        mCodeList(14) = Record.eRecordEvent.eProbeLocked
        mCodeList(15) = Record.eRecordEvent.eCardOpenCountInvalid
        mCodeList(16) = Record.eRecordEvent.eSlipInto
        mCodeList(17) = Record.eRecordEvent.ePasswordError
        mCodeList(18) = Record.eRecordEvent.eCardPasswordError
        mCodeList(19) = Record.eRecordEvent.eCardLocked
        mCodeList(20) = Record.eRecordEvent.eLockedPassword
        mCodeList(21) = Record.eRecordEvent.eFirstCardInvalid
        mCodeList(22) = Record.eRecordEvent.eCardLose
        mCodeList(23) = Record.eRecordEvent.eCardBlacklist
        mCodeList(24) = Record.eRecordEvent.ePeopleFull
        mCodeList(25) = Record.eRecordEvent.eOpenAntiTheft_Card
        mCodeList(26) = Record.eRecordEvent.eCloseAntiTheft_Card
        mCodeList(27) = Record.eRecordEvent.eOpenAntiTheft_PWD
        mCodeList(28) = Record.eRecordEvent.eCloseAntiTheft_PWD
        mCodeList(29) = Record.eRecordEvent.eInterlockCardInvalid
        mCodeList(30) = Record.eRecordEvent.eInterlockPasswordInvalid
        mCodeList(31) = Record.eRecordEvent.eCardRegFree
        mCodeList(32) = Record.eRecordEvent.eMuchCardWait
        mCodeList(33) = Record.eRecordEvent.eMuchCardError
        mCodeList(34) = Record.eRecordEvent.eMuchCard
        mCodeList(35) = Record.eRecordEvent.eFirstCardTimeInvalid
        mCodeList(36) = Record.eRecordEvent.eForbidCard
        mCodeList(37) = Record.eRecordEvent.eForbidPassword
        mCodeList(38) = Record.eRecordEvent.eWaitEnterRequest
        mCodeList(39) = Record.eRecordEvent.eWaitExitRequest
        mCodeList(40) = Record.eRecordEvent.eWaitManager
        mCodeList(41) = Record.eRecordEvent.eWaitCustomer
        mCodeList(42) = Record.eRecordEvent.eFirstCardPasswordInvalid
        mCodeList(43) = Record.eRecordEvent.eControlInvalid_Card
        mCodeList(44) = Record.eRecordEvent.eControlInvalid_PWD
        mCodeList(45) = Record.eRecordEvent.eCardImminentInvalid
    End Sub

    ''' <summary>
    ''' bData must not be Nothing, because Clone is called on it before any check. A non-empty
    ''' record must hold at least 13 bytes, since byte 12 is read.
    ''' </summary>
    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        ' The raw bytes and type are stored before the empty check, so even an empty record
        ' keeps them.
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType
        CheckNull(bData)
        ' For an empty record, card, time, door and event code are left unset.
        If IsNULL() Then Return
        ' Reads the four bytes from index 1 through 4 as the card number, in whatever byte order
        ' ModTool.ByteToInt32 uses.
        Me.Card = ModTool.ByteToInt32(bData, 1, 4)
        ' The time spans bytes 5 to 10, so the second argument acts as a count of six bytes, as in
        ' the 1, 6 calls of the 8-byte records.
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 5, 6))
        DoorNum = bData(11)
        ' The code comes from the last byte. On the first card record, GetCode builds the table at
        ' this step.
        EventCode = GetCode(bData(12))
    End Sub

    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            ' 13 is one past the highest index read, byte 12.
            Return 13
        End Get
    End Property
End Class

''' <summary>
''' Button record, 8 bytes: door at 0, event time at 1-6 and event code at 7.
''' </summary>
Public Class FC8832Record_ButtonRecord
    Inherits Record

    ''' <summary>
    ''' This table is separate from the card record's table of the same name, because Shared fields
    ''' belong to their own class.
    ''' </summary>
    Private Shared mCodeList(255) As Record.eRecordEvent

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Uses the same lazy lookup as the card record. Only codes 1-5 are mapped, so for example code
    ''' 6 or 0 returns 255.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        If mCodeList(0) = 0 Then IniCode()
        Return mCodeList(iIndex)
    End Function

    ''' <summary>
    ''' Every slot except 1-5 keeps the 255 fallback.
    ''' </summary>
    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = CType(255, Record.eRecordEvent)
        Next
        mCodeList(1) = Record.eRecordEvent.eButton
        mCodeList(2) = Record.eRecordEvent.eButtonTimeInvalid
        mCodeList(3) = Record.eRecordEvent.eButtonLocked
        mCodeList(4) = Record.eRecordEvent.eButtonControlExpire
        ' Code 5 is a card-related event, but it is still decoded through the button table.
        mCodeList(5) = Record.eRecordEvent.eLoseCard
    End Sub

    ''' <summary>
    ''' Door comes first at byte 0, time at 1-6 and code at 7. The card record, by contrast, leaves
    ''' byte 0 unread.
    ''' </summary>
    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType
        CheckNull(bData)
        If IsNULL() Then Return
        DoorNum = bData(0)
        ' Uses the same six-byte time decoding as the card record, starting one byte earlier.
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))
        EventCode = GetCode(bData(7))
    End Sub

    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            ' 8 is one past byte 7, the event code.
            Return 8
        End Get
    End Property
End Class

''' <summary>
''' Door state record, using the same 8-byte layout as the button record. Codes 48-52 are
''' cabinet events, and codes 6-47 are unmapped.
''' </summary>
Public Class FC8832Record_DoorStateRecord
    Inherits Record

    Private Shared mCodeList(255) As Record.eRecordEvent

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Example: a byte 7 of 50 yields eCabinetError and 5 yields eNoClosed, while 47 or 53 yields
    ''' 255.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        If mCodeList(0) = 0 Then IniCode()
        Return mCodeList(iIndex)
    End Function

    ''' <summary>
    ''' Codes 1-5 and 48-52 are mapped, and everything else stays at 255.
    ''' </summary>
    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = CType(255, Record.eRecordEvent)
        Next
        mCodeList(1) = Record.eRecordEvent.eOpenedState
        mCodeList(2) = Record.eRecordEvent.eClosedState
        mCodeList(3) = Record.eRecordEvent.eOpenAntiLockPicking
        mCodeList(4) = Record.eRecordEvent.eCloseAntiLockPicking
        mCodeList(5) = Record.eRecordEvent.eNoClosed
        ' The cabinet codes begin at 48 and leave the gap after 5 at the fallback.
        mCodeList(48) = Record.eRecordEvent.eCabinetDeposit
        mCodeList(49) = Record.eRecordEvent.eCabinetRemove
        mCodeList(50) = Record.eRecordEvent.eCabinetError
        mCodeList(51) = Record.eRecordEvent.eCabinetOnline
        mCodeList(52) = Record.eRecordEvent.eCabinetOFFline
    End Sub

    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        ' Same order as the other records: the raw copy and type are kept even when the record
        ' turns out empty.
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType
        CheckNull(bData)
        If IsNULL() Then Return
        ' Here byte 0 is the door, as in the button record.
        DoorNum = bData(0)
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))
        EventCode = GetCode(bData(7))
    End Sub

    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            Return 8
        End Get
    End Property
End Class

''' <summary>
''' Software record, using the same 8-byte layout as the button record.
''' </summary>
Public Class FC8832Record_SoftwareRecord
    Inherits Record

    Private Shared mCodeList(255) As Record.eRecordEvent

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Example: a byte 7 of 4 gives eSoftwareAutoHoldOpen, and any value from 14 up gives 255.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        If mCodeList(0) = 0 Then IniCode()
        Return mCodeList(iIndex)
    End Function

    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = CType(255, Record.eRecordEvent)
        Next
        ' Codes 1 to 13 form one run with no gaps.
        mCodeList(1) = Record.eRecordEvent.eSoftwareOpen
        mCodeList(2) = Record.eRecordEvent.eSoftwareClose
        mCodeList(3) = Record.eRecordEvent.eSoftwareHoldOpen
        mCodeList(4) = Record.eRecordEvent.eSoftwareAutoHoldOpen
        mCodeList(5) = Record.eRecordEvent.eSoftwareAutoClosed
        ' Codes 6 and 7 are button hold events, yet they arrive in software records and are
        ' decoded from this table, not the button table.
        mCodeList(6) = Record.eRecordEvent.eButtonHoldOpen
        mCodeList(7) = Record.eRecordEvent.eButtonHoldClose
        mCodeList(8) = Record.eRecordEvent.eSoftwareLocked
        mCodeList(9) = Record.eRecordEvent.eSoftwareUnlocked
        mCodeList(10) = Record.eRecordEvent.eSoftwareAutoLocked
        mCodeList(11) = Record.eRecordEvent.eSoftwareAutoUnlocked
        mCodeList(12) = Record.eRecordEvent.eAlarmLocked
        mCodeList(13) = Record.eRecordEvent.eAlarmUnlocked
    End Sub

    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        ' The stored copy keeps the whole record, including bytes the decoding never looks at.
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType
        CheckNull(bData)
        If IsNULL() Then Return
        DoorNum = bData(0)
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))
        EventCode = GetCode(bData(7))
    End Sub

    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            Return 8
        End Get
    End Property
End Class

''' <summary>
''' Alarm record, using the same 8-byte layout as the button record.
''' </summary>
Public Class FC8832Record_AlarmRecord
    Inherits Record

    Private Shared mCodeList(255) As Record.eRecordEvent

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Example: a byte 7 of 19 gives eAlarmFireClose, and 22 gives 255.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        If mCodeList(0) = 0 Then IniCode()
        Return mCodeList(iIndex)
    End Function

    ''' <summary>
    ''' The mapped codes are 1-10, 17-21, 23-26, 33-37 and 39-42. Everything else, such as 11-16 or
    ''' 43 and above, stays at 255.
    ''' </summary>
    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = CType(255, Record.eRecordEvent)
        Next
        ' Each alarm kind n from 1 to 10 uses n+16 for its close event and n+32 for its
        ' software close; fire is 3, 19 and 35. Code 6 has no close codes in this table.
        mCodeList(1) = Record.eRecordEvent.eAlarmLockPicking
        mCodeList(17) = Record.eRecordEvent.eAlarmLockPickingClose
        mCodeList(33) = Record.eRecordEvent.eAlarmLockPickingSoftwortClose
        mCodeList(2) = Record.eRecordEvent.eAlarmBandit
        mCodeList(18) = Record.eRecordEvent.eAlarmBanditClose
        mCodeList(34) = Record.eRecordEvent.eAlarmBanditSoftwortClose
        mCodeList(3) = Record.eRecordEvent.eAlarmFire
        mCodeList(19) = Record.eRecordEvent.eAlarmFireClose
        mCodeList(35) = Record.eRecordEvent.eAlarmFireSoftwortClose
        mCodeList(4) = Record.eRecordEvent.eAlarmInvalidCard
        mCodeList(20) = Record.eRecordEvent.eAlarmInvalidCardClose
        mCodeList(36) = Record.eRecordEvent.eAlarmInvalidCardSoftwortClose
        mCodeList(5) = Record.eRecordEvent.eAlarmKidnap
        mCodeList(21) = Record.eRecordEvent.eAlarmKidnapClose
        mCodeList(37) = Record.eRecordEvent.eAlarmKidnapSoftwortClose
        ' Because code 6 has no close pair, 22 and 38 stay at the fallback, which leaves holes in
        ' the otherwise regular close ranges.
        mCodeList(6) = Record.eRecordEvent.eAlarmFireSoftwort
        mCodeList(7) = Record.eRecordEvent.eAlarmSmog
        mCodeList(23) = Record.eRecordEvent.eAlarmSmogClose
        mCodeList(39) = Record.eRecordEvent.eAlarmSmogSoftwortClose
        mCodeList(8) = Record.eRecordEvent.eAlarmTheft
        mCodeList(24) = Record.eRecordEvent.eAlarmTheftClose
        mCodeList(40) = Record.eRecordEvent.eAlarmTheftSoftwortClose
        mCodeList(9) = Record.eRecordEvent.eAlarmBalcklist
        mCodeList(25) = Record.eRecordEvent.eAlarmBalcklistClose
        mCodeList(41) = Record.eRecordEvent.eAlarmBalcklistSoftwortClose
        mCodeList(10) = Record.eRecordEvent.eAlarmNoClosed
        mCodeList(26) = Record.eRecordEvent.eAlarmNoClosedClose
        mCodeList(42) = Record.eRecordEvent.eAlarmNoClosedSoftwortClose
    End Sub

    ''' <summary>
    ''' Same layout and order as the button record. The only addition is the ReaderType assignment.
    ''' </summary>
    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType
        CheckNull(bData)
        If IsNULL() Then Return
        DoorNum = bData(0)
        ' Byte 0 sets both DoorNum and ReaderType.
        ReaderType = bData(0)
        ' Time decoding is the same as in the other 8-byte records.
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))
        EventCode = GetCode(bData(7))
    End Sub

    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            Return 8
        End Get
    End Property
End Class

''' <summary>
''' System record: event code at byte 0 and time at 1-6, with no door number. Byte 7 is not
''' read.
''' </summary>
Public Class FC8832Record_SystemRecord
    Inherits Record

    ''' <summary>
    ''' This is an independent table, so code 1 here decodes as eSystemRun.
    ''' </summary>
    Private Shared mCodeList(255) As Record.eRecordEvent

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Example: a byte 0 of 12 gives eSystemVRecover, and 13 or 0 gives 255.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        If mCodeList(0) = 0 Then IniCode()
        Return mCodeList(iIndex)
    End Function

    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = CType(255, Record.eRecordEvent)
        Next
        ' System codes 1 to 12 are mapped without gaps.
        mCodeList(1) = Record.eRecordEvent.eSystemRun
        mCodeList(2) = Record.eRecordEvent.eSystemRestart
        mCodeList(3) = Record.eRecordEvent.eSystemFormat
        mCodeList(4) = Record.eRecordEvent.eSystemTemperatureHigh
        mCodeList(5) = Record.eRecordEvent.eSystemUPS
        mCodeList(6) = Record.eRecordEvent.eSystemTemperatureFault
        mCodeList(7) = Record.eRecordEvent.eSystemVoltageLow
        mCodeList(8) = Record.eRecordEvent.eSystemVHigh
        mCodeList(9) = Record.eRecordEvent.eSystemReaderLineReverse
        mCodeList(10) = Record.eRecordEvent.eSystemReaderLineError
        mCodeList(11) = Record.eRecordEvent.eSystemReaderInvalid
        mCodeList(12) = Record.eRecordEvent.eSystemVRecover
    End Sub

    ''' <summary>
    ''' Unlike the other 8-byte records, the event code sits at byte 0, and DoorNum is never
    ''' assigned. A system record keeps whatever door value it had before this call.
    ''' </summary>
    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType
        CheckNull(bData)
        If IsNULL() Then Return
        ' The code is decoded before the time here, and the order does not matter because neither
        ' step reads the other's result.
        EventCode = GetCode(bData(0))
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))
    End Sub

    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            ' The length stays 8 even though the last byte read is 6, so a system record has the
            ' same size as the other 8-byte kinds.
            Return 8
        End Get
    End Property
End Class
