' Holds the settings of one access-control card and converts them to and from a fixed 33-byte
' record. Indexed properties take 1-based numbers, return a default and drop writes when the
' number is out of range. The four card-mode setters keep at most one mode flag set. GetBytes
' writes the fields in a fixed order and SetBytes reads the same offsets back, so the two must
' change together.
Option Explicit On
Option Strict On

Imports System.Collections.Generic

Namespace FC8900
    Public Class FC8900Card
        Inherits Card

        ''' <summary>
        ''' GetBytes also writes this value whenever the password is empty.
        ''' </summary>
        Private mPassword As String = "FFFFFFFF" '密码 FFFFFFFF 
        ''' <summary>
        ''' A new card starts already expired, one day before its construction time.
        ''' </summary>
        Private mExpiryDate As Date = Now.AddDays(-1) '有效期
        Private mTimeGroupNum() As Byte = New Byte(3) {} '时段组号(4个)
        Private mOpenCount As UShort = 65535 '开门计数
        ''' <summary>
        ''' Eight bits are allocated, but Door and DoorIsNull use only the first four, and GetBytes
        ''' packs only those four.
        ''' </summary>
        Private mDoor As BitArray = New BitArray(8, False) '开放的权限号
        Private mFirstCard As Byte = 0 '是否启用首卡开门功能
        Private mLongOpen As Byte = 0 '是否为长期开门卡
        Private mPatrol As Byte = 0 '是否为巡更卡 同是只能出现一个
        Private mTheftSeting As Byte = 0 '卡是否为防盗设置卡
        ''' <summary>
        ''' This field has no initializer, so holiday permission stays off (0) until it is set.
        ''' </summary>
        Private mHolidayUse As Byte '卡是否启用假日权限
        Public Sub New()
            MyBase.mCardType = Card.eCardType.eNormal
        End Sub

        Public Property Password() As String
            Get
                Return mPassword
            End Get
            Set(ByVal value As String)
                mPassword = value
                ' A value rejected by ModTool.IsNum becomes an empty string, which GetBytes then
                ' writes as FFFFFFFF.
                If Not ModTool.IsNum(mPassword) Then mPassword = String.Empty
            End Set
        End Property

        Public Property ExpiryDate() As Date
            Get
                Return mExpiryDate
            End Get
            Set(ByVal value As Date)
                mExpiryDate = value
            End Set
        End Property

        ''' <summary>
        ''' Slots 1 to 4 map to array indexes 0 to 3. Slot 0 or above 4 reads as 0, and writes to it
        ''' are dropped.
        ''' </summary>
        Default Public Property TimeGroupNum(ByVal iItem As Byte) As Byte
            Get
                If iItem = 0 Or iItem > 4 Then Return 0
                Return mTimeGroupNum(iItem - 1)
            End Get
            Set(ByVal value As Byte)
                If iItem = 0 Or iItem > 4 Then Return
                mTimeGroupNum(iItem - 1) = value
            End Set
        End Property

        Public Property OpenCount() As UShort
            Get
                Return mOpenCount
            End Get
            Set(ByVal value As UShort)
                mOpenCount = value
            End Set
        End Property

        Public Property Door(ByVal iNum As Byte) As Boolean
            Get
                If iNum = 0 Or iNum > 4 Then Return False
                Return mDoor(iNum - 1)
            End Get
            Set(ByVal value As Boolean)
                If iNum = 0 Or iNum > 4 Then Return
                mDoor(iNum - 1) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns True when none of doors 1 to 4 is enabled; bits 5 to 8 are not checked.
        ''' </summary>
        Public Function DoorIsNull() As Boolean
            For i = 0 To 3
                If mDoor(i) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' One bit per holiday number 1 to 32, serialized as four bytes.
        ''' </summary>
        Private mHoliday As BitArray = New BitArray(32, False)

        Public Property Holiday(ByVal iNum As Byte) As Boolean
            Get
                If iNum = 0 Or iNum > 32 Then Return False
                Return mHoliday(iNum - 1)
            End Get
            Set(ByVal value As Boolean)
                If iNum = 0 Or iNum > 32 Then Return
                mHoliday(iNum - 1) = value
            End Set
        End Property

        Public Property EnterStatus(ByVal iNum As Byte, ByVal iType As Byte) As Boolean
            Get
                If iNum = 0 Or iNum > 4 Then Return False
                If iType = 0 Or iType > 2 Then Return False
                ' Each door uses two bits, one for type 1 and one for type 2. For example, door 3
                ' with type 2 gives iPos 6, which is bit index 5.
                Dim iPos As Integer = (iNum - 1) * 2 + iType
                Return mEnterStatus(iPos - 1)
            End Get
            Set(ByVal value As Boolean)
                If iNum = 0 Or iNum > 4 Then Return
                If iType = 0 Or iType > 2 Then Return
                Dim iPos As Integer = (iNum - 1) * 2 + iType
                mEnterStatus(iPos - 1) = value
            End Set
        End Property

        Private mEnterStatus As BitArray = New BitArray(8, False)

        ''' <summary>
        ''' Field initializers run in declaration order, so this picks up the default expiry set
        ''' above.
        ''' </summary>
        Private mReadCardTime As Date = mExpiryDate
        Public Property ReadCardTime() As Date
            Get
                Return mReadCardTime
            End Get
            Set(ByVal value As Date)
                mReadCardTime = value
            End Set
        End Property

        Public Property StandardCard() As Boolean
            Get
                ' Only the four mode flags decide this; mHolidayUse plays no part.
                Return Not (mFirstCard = 1 Or _
                                mLongOpen = 1 Or _
                                mPatrol = 1 Or _
                                mTheftSeting = 1)
            End Get
            Set(ByVal value As Boolean)
                ' Assigning False leaves the current mode unchanged.
                If value Then IniCardMode()
            End Set
        End Property
        ''' <summary>
        ''' Every mode setter calls this before setting its own flag, so at most one mode is active.
        ''' Setting a mode to False clears only that mode's flag.
        ''' </summary>
        Private Sub IniCardMode()
            mFirstCard = 0
            mLongOpen = 0
            mPatrol = 0
            mTheftSeting = 0
        End Sub
        Public Property FirstCard() As Boolean
            Get
                Return mFirstCard = 1
            End Get
            Set(ByVal value As Boolean)
                If value Then IniCardMode()
                mFirstCard = ModTool.BoolToByte(value)
            End Set
        End Property

        Public Property LongOpenCard() As Boolean
            Get
                Return mLongOpen = 1
            End Get
            Set(ByVal value As Boolean)
                If value Then IniCardMode()
                mLongOpen = ModTool.BoolToByte(value)
            End Set
        End Property
        Public Property PatrolCard() As Boolean
            Get
                Return mPatrol = 1
            End Get
            Set(ByVal value As Boolean)
                If value Then IniCardMode()
                mPatrol = ModTool.BoolToByte(value)
            End Set
        End Property
        Public Property TheftSetingCard() As Boolean
            Get
                Return mTheftSeting = 1
            End Get
            Set(ByVal value As Boolean)
                If value Then IniCardMode()
                mTheftSeting = ModTool.BoolToByte(value)
            End Set
        End Property
        Public Property HolidayUse() As Boolean
            Get
                Return mHolidayUse = 1
            End Get
            Set(ByVal value As Boolean)
                mHolidayUse = ModTool.BoolToByte(value)
            End Set
        End Property

        Public Overrides ReadOnly Property DataLen() As Integer
            Get
                ' This must match the bytes GetBytes emits: 1 leading zero, 4 card, 4 password, 5
                ' expiry, 4 time groups, 2 open count, 1 door/mode, 1 type, 4 holidays, 1 enter
                ' status and 6 read time.
                Return 4 + 16 + 7 + 6
            End Get
        End Property

        Public Overrides Function GetBytes() As Byte()
            Dim blist As New List(Of Byte)(33)
            ' Byte 0 is always zero, and SetBytes starts reading at index 1.
            blist.Add(0)
            blist.AddRange(ModTool.Int32ToByte(mCard))

            Dim sPwd As String = mPassword
            If String.IsNullOrEmpty(sPwd) Then
                sPwd = "FFFFFFFF"
            Else
                ' SetBytes reads four password bytes back from offset 5.
                sPwd = ModTool.CheckHexLen(sPwd, 8)
            End If
            blist.AddRange(ModTool.HexToByte(sPwd))

            ' The ten formatted digits are read as hex, so each two-digit field becomes one
            ' BCD-style byte (minute 45 becomes &H45), giving five bytes.
            blist.AddRange(ModTool.HexToByte(Format(mExpiryDate, "yyMMddHHmm")))

            blist.AddRange(mTimeGroupNum)
            blist.AddRange(ModTool.Int16ToByte(mOpenCount))

            ' btemp is scratch space, reused in turn for the door nibble, the mode nibble, the
            ' four holiday bytes and the enter-status byte. It must stay four bytes long to hold
            ' the 32 holiday bits.
            Dim btemp(3) As Byte
            mDoor.CopyTo(btemp, 0)
            Dim bDoor As Byte
            ' BitArray.CopyTo puts bit 0 in the lowest bit, so doors 1 to 4 become bits 0 to 3 and
            ' the shift moves them into the high nibble.
            bDoor = CByte(btemp(0) << 4)
            Dim iMode As Byte = 0
            ' If several flags were 1, the last test would win; the setters keep this from
            ' happening.
            If mFirstCard = 1 Then iMode = 1
            If mLongOpen = 1 Then iMode = 2
            If mPatrol = 1 Then iMode = 3
            If mTheftSeting = 1 Then iMode = 4
            Dim bmode As New BitArray(New Byte() {iMode})
            ' Bit 3 carries holiday use above the 3-bit mode. For example, doors 1 and 3 with
            ' patrol and holiday use give &H50 + &H0B = &H5B.
            If mHolidayUse = 1 Then bmode(3) = True
            bmode.CopyTo(btemp, 0)
            iMode = btemp(0)
            blist.Add(CByte(bDoor + iMode))
            blist.Add(CByte(mCardType))

            mHoliday.CopyTo(btemp, 0)
            ' Holiday 1 lands in the lowest bit of the first of the four bytes.
            blist.AddRange(btemp)

            mEnterStatus.CopyTo(btemp, 0)
            ' The eight enter-status bits fit in btemp(0), so only that byte is written.
            blist.Add(btemp(0))

            ' This uses the same BCD-style encoding as the expiry, with seconds added, giving six
            ' bytes.
            blist.AddRange(ModTool.HexToByte(Format(mReadCardTime, "yyMMddHHmmss")))
            Return blist.ToArray()
        End Function

        ''' <summary>
        ''' Expects the layout that GetBytes produces, at least 33 bytes long.
        ''' </summary>
        Public Overrides Sub SetBytes(ByVal bData() As Byte)

            mCard = ModTool.ByteToInt32(bData, 1, 4)

            Dim m() As Byte = ModTool.copyOfRange(bData, 5, 4)
            mPassword = ModTool.ByteToHex(m)

            m = New Byte(5) {}
            ' The expiry carries no seconds, so its five bytes go into a six-byte buffer whose
            ' last byte stays zero.
            Array.Copy(ModTool.copyOfRange(bData, 9, 5), m, 5)
            mExpiryDate = ModDefine.ByteToDateTime(m)

            Array.Copy(bData, 14, mTimeGroupNum, 0, 4)

            mOpenCount = ModTool.ByteToInt16(bData, 18)

            Dim ilen As Byte
            ' The high nibble rebuilds doors 1 to 4, leaving bits 4 to 7 of mDoor false.
            ilen = CByte(bData(20) >> 4)
            mDoor = New BitArray(New Byte() {ilen})
            ' The low three bits hold the mode; values 0 and 5 to 7 leave a standard card.
            ilen = CByte(bData(20) And &H7)
            mFirstCard = 0
            mLongOpen = 0
            mPatrol = 0
            mTheftSeting = 0

            If ilen = 1 Then mFirstCard = 1
            If ilen = 2 Then mLongOpen = 1
            If ilen = 3 Then mPatrol = 1
            If ilen = 4 Then mTheftSeting = 1
            ' Bit 3 is holiday use, stored as 0 or 1.
            ilen = CByte((bData(20) And &H8) >> 3)
            mHolidayUse = ilen

            ' CType does not check enum membership, so an undefined type byte is kept as it is.
            mCardType = CType(bData(21), eCardType)

            m = ModTool.copyOfRange(bData, 22, 4)
            mHoliday = New BitArray(m)

            mEnterStatus = New BitArray(New Byte() {bData(26)})

            m = ModTool.copyOfRange(bData, 27, 6)
            mReadCardTime = ModDefine.ByteToDateTime(m)

        End Sub

    End Class

End Namespace
