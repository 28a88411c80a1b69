''' <summary>
''' POS小票格式
''' </summary>
Public Class POSSalesSlipLine
    '行数
    Public Property Num As Byte
    '使用
    Public Property Use As Boolean
    '打印文本
    Public Property PrintText As Byte()
    '打印位置
    Public Property Position As Byte
End Class

''' <summary>
''' 销售小票
''' </summary>
Public Class POSSalesSlip
    ''' <summary>
    ''' Holds exactly six slip lines, created in the constructor with Num set to 1 through 6; the
    ''' list is never resized, so GetBytes and SetBytes can index 0 to 5 directly.
    ''' </summary>
    Private mList As List(Of POSSalesSlipLine)

    Public Sub New()
        mList = New List(Of POSSalesSlipLine)(6)
        For i As Integer = 1 To 6
            mList.Add(New POSSalesSlipLine() With {.Num = i})
        Next
    End Sub

    ''' <summary>
    ''' 取得小票行
    ''' </summary>
    Default Public ReadOnly Property Index(ByVal iIndex As Integer) As POSSalesSlipLine
        Get
            ' Line numbers are 1-based, so index 1 returns mList(0). Any value outside 1 to 6
            ' returns Nothing rather than throwing, so callers must check the result.
            If (iIndex >= 1) And (iIndex <= 6) Then
                Return mList.Item(iIndex - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Serialises the six lines in order into 33-byte records: Num, a Use flag (1 or 0), 30 text
    ''' bytes and Position. That gives 6 × 33 = 198 bytes, the only length SetBytes accepts.
    ''' </summary>
    Public Function GetBytes() As Byte()
        Dim iLen As Short = 33
        Dim mblist As New List(Of Byte)(iLen * 6)
        For i As Integer = 0 To 5
            Dim mbLine As POSSalesSlipLine = mList(i)
            mblist.Add(mbLine.Num)
            If mbLine.Use Then
                mblist.Add(1)
            Else
                mblist.Add(0)
            End If
            ' CheckBuffLen is called with 30, the text width that the 33-byte record assumes. Its
            ' result is written back into the line as well as appended, so the stored PrintText is
            ' replaced as a side effect.
            mbLine.PrintText = CheckBuffLen(mbLine.PrintText, 30)
            mblist.AddRange(mbLine.PrintText)
            mblist.Add(mbLine.Position)
        Next
        Return mblist.ToArray()
    End Function
    ''' <summary>
    ''' Parses the 198-byte layout produced by GetBytes back into the existing six line objects.
    ''' </summary>
    Public Sub SetBytes(ByVal bData() As Byte)
        Dim iLen As Short = 33
        ' Any other length returns silently and leaves every line as it was, so the caller gets no
        ' sign that nothing was loaded.
        If bData.Length <> (iLen * 6) Then
            Return
        End If
        ' One 33-byte scratch buffer is reused for every record; each pass overwrites it fully
        ' before its fields are read.
        Dim bLine(iLen - 1) As Byte
        Dim iPos As Integer = 0
        For i As Integer = 0 To 5
            Dim mbLine As POSSalesSlipLine = mList(i)
            System.Array.Copy(bData, iPos, bLine, 0, iLen)
            iPos += iLen
            mbLine.Num = bLine(0)
            mbLine.Use = (bLine(1) = 1)
            ' Text occupies offsets 2 to 31 of the record, and Position sits at offset 32, the
            ' last byte.
            mbLine.PrintText = copyOfRange(bLine, 2, 30)
            mbLine.Position = bLine(32)
        Next
    End Sub
End Class

Public Class FixedFeeRule
    '定额费率号
    Public Property Num As Byte
    '开始时间
    Public Property BeginTime As Date
    '结束时间
    Public Property EndTime As Date
    '单价
    Public Property Price As UInteger
    '单次最大金额
    Public Property PayMax As UInteger
    '每天最大次数
    Public Property TimesMax As Byte
    '每次次数卡单价
    Public Property TimesCardPrice As Byte
    '每次次数卡最大金额
    Public Property TimesCardPayMax As Byte
    'Reserved
    Public Property Reservation As Byte
    '定额名称
    Public Property NameBuf As Byte()
End Class
''' <summary>
''' 定额费率
''' </summary>
Public Class FixedFee
    ''' <summary>
    ''' Eight fixed-fee rules, created with Num 1 to 8; the serialised form always contains all
    ''' eight, whether or not they are set.
    ''' </summary>
    Private mList As List(Of FixedFeeRule)
    Public Sub New()
        mList = New List(Of FixedFeeRule)(8)
        For i As Integer = 1 To 8
            mList.Add(New FixedFeeRule With {.Num = i})
        Next
    End Sub

    ''' <summary>
    ''' 取得定额费率
    ''' </summary>
    Default Public ReadOnly Property Index(ByVal iIndex As Integer) As FixedFeeRule
        Get
            ' Uses the same 1-based lookup as the slip lines: 1 to 8 is valid, anything else
            ' yields Nothing.
            If (iIndex >= 1) And (iIndex <= 8) Then
                Return mList.Item(iIndex - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each rule becomes a 25-byte record: Num 1, BeginTime 2, EndTime 2, Price 3, PayMax 3, four
    ''' single bytes and a 10-byte name. That is 1+2+2+3+3+4+10 = 25, and 8 rules give 200 bytes.
    ''' </summary>
    Public Function GetBytes() As Byte()
        Dim iLen As Short = 25
        Dim mbList As New List(Of Byte)(iLen * 8)
        For i As Integer = 0 To 7
            Dim mbLine As FixedFeeRule = mList(i)
            mbList.Add(mbLine.Num)
            ' The times are written as two bytes each, hour then minute, in BCD form; only the
            ' time of day is kept, so any date part of BeginTime or EndTime is lost.
            mbList.AddRange(GetBCDTimeHHMM(mbLine.BeginTime))
            mbList.AddRange(GetBCDTimeHHMM(mbLine.EndTime))
            ' Price and PayMax take three bytes each, and SetBytes reads them back with
            ' ByteToInt32 over three bytes at offsets 5 and 8.
            mbList.AddRange(Int32To3Byte(mbLine.Price))
            mbList.AddRange(Int32To3Byte(mbLine.PayMax))
            mbList.Add(mbLine.TimesMax)
            mbList.Add(mbLine.TimesCardPrice)
            mbList.Add(mbLine.TimesCardPayMax)
            mbList.Add(mbLine.Reservation)
            ' The name is passed through CheckBuffLen with 10 to fit its slot, and the result is
            ' stored back into NameBuf.
            mbLine.NameBuf = CheckBuffLen(mbLine.NameBuf, 10)
            mbList.AddRange(mbLine.NameBuf)
        Next
        Return mbList.ToArray()
    End Function
    ''' <summary>
    ''' Only a 200-byte buffer is parsed; any other length returns without changing any rule.
    ''' </summary>
    Public Sub SetBytes(ByVal bData() As Byte)
        Dim iLen As Short = 25
        If bData.Length <> (iLen * 8) Then
            Return
        End If
        Dim bLine(iLen - 1) As Byte
        Dim iPos As Integer = 0
        For i As Integer = 0 To 7
            Dim mbLine As FixedFeeRule = mList(i)
            System.Array.Copy(bData, iPos, bLine, 0, iLen)
            iPos += iLen
            mbLine.Num = bLine(0)
            ' Bytes 1–2 and 3–4 are the BCD hour/minute pairs written by GetBCDTimeHHMM.
            mbLine.BeginTime = BCDToTimeHHMM(New Byte() {bLine(1), bLine(2)})
            mbLine.EndTime = BCDToTimeHHMM(New Byte() {bLine(3), bLine(4)})
            mbLine.Price = ByteToInt32(bLine, 5, 3)
            mbLine.PayMax = ByteToInt32(bLine, 8, 3)
            mbLine.TimesMax = bLine(11)
            mbLine.TimesCardPrice = bLine(12)
            mbLine.TimesCardPayMax = bLine(13)
            mbLine.Reservation = bLine(14)
            ' The name slot is offsets 15 to 24, ending exactly at the 25-byte record boundary.
            mbLine.NameBuf = copyOfRange(bLine, 15, 10)
        Next
    End Sub
End Class

''' <summary>
''' POS机售卖的菜单
''' </summary>
Public Class POSMenu
    Implements System.IComparable(Of POSMenu)
    Implements INData
    ''' <summary>
    ''' 代码
    ''' </summary>
    Public Property Code As String
    ''' <summary>
    ''' 条码
    ''' </summary>
    Public Property BarCode As String
    ''' <summary>
    ''' 名称
    ''' </summary>
    Public Property NameBuf As Byte()
    ''' <summary>
    ''' 金额
    ''' </summary>
    Public Property Money As UInteger

    Public Sub New()

    End Sub

    Public Sub New(ByVal sCode As String)
        Code = sCode
    End Sub

    ''' <summary>
    ''' Converts the bytes to hex text and removes every "F" character, wherever it occurs in the
    ''' string.
    ''' </summary>
    Public Sub SetCodeByte(ByVal b() As Byte)
        Code = ByteToHex(b).Replace("F", String.Empty)
    End Sub
    ''' <summary>
    ''' CheckHexLen is called with 8 hex digits, so the code maps to the 4-byte field that starts
    ''' the 64-byte record.
    ''' </summary>
    Public Function GetCodeByte() As Byte()
        Return HexToByte(CheckHexLen(Code, 8))
    End Function
    ''' <summary>
    ''' Record layout: code 4 bytes, barcode 40, name 16, money 4, giving 4+40+16+4 = 64, matching
    ''' DataLen and the offsets read back in SetBytes.
    ''' </summary>
    Public Function GetBytes() As Byte() Implements INData.GetBytes
        Dim mb As Byte()
        Dim mblist As New List(Of Byte)(64)
        mb = HexToByte(CheckHexLen(Code, 8))
        mblist.AddRange(mb)
        ' An empty or missing barcode is sent as 40 zero bytes. SetBytes treats a leading 0 (or
        ' 255) as "no barcode", so the value round-trips to String.Empty.
        If String.IsNullOrEmpty(BarCode) Then
            mb = New Byte(39) {}
        Else
            mb = gASCII.GetBytes(BarCode)
        End If
        mb = CheckBuffLen(mb, 40)
        mblist.AddRange(mb)

        ' NameBuf may be Nothing here; whatever it is, CheckBuffLen is asked for 16 bytes to fill
        ' offsets 44 to 59.
        mb = CheckBuffLen(NameBuf, 16)
        mblist.AddRange(mb)

        ' Money is appended last, filling offsets 60 to 63, where SetBytes reads it as four bytes.
        mb = Int32ToByte(Money)
        mblist.AddRange(mb)
        Return mblist.ToArray()
    End Function

    ''' <summary>
    ''' Reads the fixed 64-byte layout by absolute offsets; the array length is not checked, so a
    ''' shorter array fails when indexed.
    ''' </summary>
    Public Sub SetBytes(ByVal bData() As Byte) Implements INData.SetBytes
        Code = ByteToHex(copyOfRange(bData, 0, 4)).Replace("F", String.Empty)
        ' Only the first barcode byte decides emptiness. Otherwise all 40 bytes are decoded as
        ' ASCII, so any trailing padding bytes remain in the string.
        If (bData(4) = 0) Or (bData(4) = 255) Then
            BarCode = String.Empty
        Else
            BarCode = gASCII.GetString(copyOfRange(bData, 4, 40))
        End If

        NameBuf = copyOfRange(bData, 44, 16)
        Money = ByteToInt32(bData, 60, 4)
    End Sub

    Public ReadOnly Property DataLen As Integer Implements INData.DataLen
        Get
            Return 64
        End Get
    End Property

    ''' <summary>
    ''' A non-null item always sorts after Nothing; otherwise items are ordered by the Code string's
    ''' own CompareTo.
    ''' </summary>
    Public Function CompareTo(ByVal other As POSMenu) As Integer Implements IComparable(Of POSMenu).CompareTo
        If other Is Nothing Then
            Return 1
        Else
            Return Code.CompareTo(other.Code)
        End If
    End Function
End Class
''' <summary>
''' POS卡类型
''' </summary>
Public Class POSCardType
    Implements System.IComparable(Of POSCardType)
    Implements INData

    ''' <summary>
    ''' 卡类型
    ''' </summary>
    Public Property CardType As Byte
    ''' <summary>
    ''' 折扣
    ''' </summary>
    Public Property Discount As Byte
    ''' <summary>
    ''' 月补助限额
    ''' </summary>
    Public Property MonthSubsidy As UInteger
    ''' <summary>
    ''' 时段组
    ''' </summary>
    Public Property TimeGroup As System.Collections.BitArray
    ''' <summary>
    ''' 回馈积分比例
    ''' </summary>
    Public Property Integral As Byte

    Public Sub New()

    End Sub
    ''' <summary>
    ''' 卡类型
    ''' </summary>
    Public Sub New(ByVal iCardType As Byte)
        CardType = iCardType
    End Sub

    ''' <summary>
    ''' Record layout: CardType, Discount, MonthSubsidy as four bytes, one time-group byte and
    ''' Integral, for 8 bytes in total (DataLen).
    ''' </summary>
    Public Function GetBytes() As Byte() Implements INData.GetBytes
        Dim buf(0) As Byte
        Dim mblist As New List(Of Byte)(DataLen)
        mblist.AddRange(New Byte() {CardType, Discount})
        mblist.AddRange(Int32ToByte(MonthSubsidy))
        ' BitArray.CopyTo packs bit 0 into the least significant bit. For example, bits 0 and 2
        ' set give buf(0) = 5. A missing TimeGroup is sent as 0.
        If TimeGroup Is Nothing = False Then
            buf(0) = 0
            TimeGroup.CopyTo(buf, 0)
            mblist.Add(buf(0))
        Else
            mblist.Add(0)
        End If
        mblist.Add(Integral)
        Return mblist.ToArray()
    End Function

    Public Sub SetBytes(ByVal bData() As Byte) Implements INData.SetBytes
        CardType = bData(0)
        Discount = bData(1)
        MonthSubsidy = ByteToInt32(bData, 2, 4)
        ' Rebuilds the time group as an 8-bit BitArray from byte 6, the inverse of the packing in
        ' GetBytes.
        TimeGroup = New System.Collections.BitArray(New Byte() {bData(6)})
        Integral = bData(7)
    End Sub

    Public ReadOnly Property DataLen As Integer Implements INData.DataLen
        Get
            Return 8
        End Get
    End Property

    Public Function CompareTo(ByVal other As POSCardType) As Integer Implements IComparable(Of POSCardType).CompareTo
        If other Is Nothing Then
            Return 1
        Else
            Return CardType.CompareTo(other.CardType)
        End If
    End Function

End Class

''' <summary>
''' POS卡
''' </summary>
Public Class POSCard
    Inherits Card
    ''' <summary>
    ''' Shared and public, so a change to this field alters the output length for every POSCard
    ''' instance.
    ''' </summary>
    Public Shared CardOutputDataLen As Integer = 8
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Output is 8 bytes: the card number in bytes 0–3, the card type in byte 4, and bytes 5–7 left
    ''' at zero.
    ''' </summary>
    Public Overrides Function GetBytes() As Byte()
        Dim bb(CardOutputDataLen - 1) As Byte
        Array.Copy(Int32ToByte(mCard), bb, 4)
        bb(4) = CByte(mCardType)
        Return bb
    End Function

    ''' <summary>
    ''' Reads back only the card number and the type byte; any further bytes are ignored.
    ''' </summary>
    Public Overrides Sub SetBytes(ByVal bData() As Byte)
        mCard = ByteToInt32(bData, 0, 4)
        mCardType = bData(4)
    End Sub
End Class

''' <summary>
''' POS刷卡记录
''' </summary>
Public Class POS_CardRecord
    Inherits Record
    ''' <summary>
    ''' 记录保存顺序号
    ''' </summary>
    Public Property RecordSaveNum As UInteger
    Public Property POSType As Byte


    Public Property CardType As Byte
    Public Property PayTimes As UInt16
    Public Property Discount As Byte
    Public Property PayMoney As UInteger
    Public Property PaySubsidy As UInteger
    Public Property Money As UInteger
    Public Property Subsidy As UInteger
    Public Property PayTimeGroup As Byte

    Public Property Question As Byte

    ''' <summary>
    ''' Lookup table from the device's one-byte event code to eRecordEvent. Each record class
    ''' declares its own private copy, so card events and system events never share mappings.
    ''' </summary>
    Private Shared mCodeList(255) As Record.eRecordEvent

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fills the table on first use. After IniCode, entry 255 holds -255, which is non-zero, so
    ''' initialisation runs only once. The index comes from a single byte, so it stays within 0 to
    ''' 255.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        If mCodeList(255) = 0 Then
            IniCode()
        End If
        Return mCodeList(iIndex)
    End Function
    Private Shared Sub IniCode()
        Dim i As Integer
        For i = 0 To mCodeList.Length - 1
            ' Every code defaults to its own negative value, so an unmapped code such as &H28 (40)
            ' yields -40, and code 0 yields 0. The explicit assignments below then override the
            ' known codes.
            mCodeList(i) = -i
        Next
        mCodeList(&H1) = eRecordEvent.ePOSPay
        mCodeList(&H2) = eRecordEvent.ePOSMoneyRecharge
        mCodeList(&H3) = eRecordEvent.ePOSSubsidyRecharge
        mCodeList(&H4) = eRecordEvent.ePOSRefund
        mCodeList(&H5) = eRecordEvent.ePOSReservation
        mCodeList(&H6) = eRecordEvent.ePOSReservationPay
        mCodeList(&H7) = eRecordEvent.ePOSSubsidyClear
        mCodeList(&H8) = eRecordEvent.ePOSTimesCardPay
        mCodeList(&H9) = eRecordEvent.ePOSimesCardRecharge
        mCodeList(&HA) = eRecordEvent.eExpireCard
        mCodeList(&HB) = eRecordEvent.eInvalidTimeGroup
        mCodeList(&HC) = eRecordEvent.ePOSInsufficientFunds
        mCodeList(&HD) = eRecordEvent.eLoseCard
        mCodeList(&HE) = eRecordEvent.eBlacklist
        mCodeList(&HF) = eRecordEvent.ePOSOnecPayMax
        mCodeList(&H10) = eRecordEvent.ePOSDayPayMax
        mCodeList(&H11) = eRecordEvent.ePOSDayTimesMax
        mCodeList(&H12) = eRecordEvent.ePOSMonthPayMax
        mCodeList(&H13) = eRecordEvent.ePOSMonthTimesMax
        mCodeList(&H14) = eRecordEvent.ePOSNotActive
        mCodeList(&H15) = eRecordEvent.ePOSICCheckErr
        mCodeList(&H16) = eRecordEvent.ePOSInvalidFixedTZ_CardType
        mCodeList(&H17) = eRecordEvent.ePOSInvalidReservation
        mCodeList(&H18) = eRecordEvent.ePOSInvalidFixedTZ
        mCodeList(&H19) = eRecordEvent.ePOSFixedTZPayMax
        mCodeList(&H1A) = eRecordEvent.ePOSFixedTZTimesMax
        mCodeList(&H1B) = eRecordEvent.eCardInvalid
        mCodeList(&H1C) = eRecordEvent.ePOSNotFixedTime
        mCodeList(&H1D) = eRecordEvent.ePOSCardTypeErr
        mCodeList(&H1E) = eRecordEvent.ePOSCardTypeNULL
        mCodeList(&H1F) = eRecordEvent.ePOSFree
        mCodeList(&H20) = eRecordEvent.ePOSPWDErr
        mCodeList(&H21) = eRecordEvent.ePOSWalletInvalid
        mCodeList(&H22) = eRecordEvent.ePOSTimesMax
        mCodeList(&H23) = eRecordEvent.ePOSTZTimesMax
        mCodeList(&H24) = eRecordEvent.ePOSCardReRead
        mCodeList(&H25) = eRecordEvent.ePOSCardTimesCardInvalid
        mCodeList(&H26) = eRecordEvent.ePOSCardRepeat
        mCodeList(&H27) = eRecordEvent.ePOSCardWriteErr

        mCodeList(&H2B) = eRecordEvent.ePOSSubsidyLimit

        mCodeList(&H64) = eRecordEvent.ePOSSubPayMoney
        mCodeList(&H65) = eRecordEvent.ePOSSubMoneyRecharge
    End Sub

    ''' <summary>
    ''' Keeps a copy of the raw bytes and the record type before the empty check, so they are stored
    ''' even when no fields are parsed.
    ''' </summary>
    Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType

        ' When IsNULL reports true after CheckNull, the method returns and every parsed property
        ' keeps its previous value.
        CheckNull(bData)
        If IsNULL() Then Return

        ' Record layout: save number 0–2, card bytes 3–10, POSType 11, CardType 12, event 13, date
        ' 14–17, PayTimes 18–19, Discount 20, four 3-byte amounts 21–32, PayTimeGroup 33 and
        ' Question 34. That is 35 bytes, matching DataLen.
        RecordSaveNum = ByteToInt32(bData, 0, 3)
        mCardByte = copyOfRange(bData, 3, 8)
        ' The card number is taken from the last four of the eight card bytes, which are offsets 7
        ' to 10 of the record.
        mCard = ByteToInt32(mCardByte, 4, 4)

        POSType = bData(11)
        CardType = bData(12)
        EventCode = GetCode(bData(13))
        ' The timestamp is four bit-packed bytes decoded by BitToDateTime, unlike the 6-byte
        ' ByteToDateTime form used by system records.
        EventDate = BitToDateTime(copyOfRange(bData, 14, 4))
        PayTimes = ByteToInt16(bData, 18)
        Discount = bData(20)
        PayMoney = ByteToInt32(bData, 21, 3)
        PaySubsidy = ByteToInt32(bData, 24, 3)
        Money = ByteToInt32(bData, 27, 3)
        Subsidy = ByteToInt32(bData, 30, 3)
        PayTimeGroup = bData(33)

        Question = bData(34)
    End Sub

    Public Overrides ReadOnly Property DataLen As Integer
        Get
            Return 35
        End Get
    End Property
End Class

''' <summary>
''' POS系统操作记录
''' </summary>
Public Class POS_SystemRecord
    Inherits Record


    ''' <summary>
    ''' This table is separate from the one in POS_CardRecord, so the same code byte can mean a
    ''' different event here.
    ''' </summary>
    Private Shared mCodeList(255) As Record.eRecordEvent

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Uses the same lazy one-time fill as the card record: entry 255 becomes -255, and after that
    ''' IniCode is not called again.
    ''' </summary>
    Private Shared Function GetCode(ByVal iIndex As Integer) As Record.eRecordEvent
        If mCodeList(255) = 0 Then
            IniCode()
        End If
        Return mCodeList(iIndex)
    End Function
    Private Shared Sub IniCode()
        Dim i As Integer
        For i = 0 To mCodeList.Length - 1
            mCodeList(i) = -i
        Next

        mCodeList(&H1) = eRecordEvent.eSystemRun
        mCodeList(&H2) = eRecordEvent.eSystemRestart
        mCodeList(&H3) = eRecordEvent.eSystemFormat
        mCodeList(&H4) = eRecordEvent.eSystemResetButton
        mCodeList(&H5) = eRecordEvent.eSystemVHigh
        mCodeList(&H6) = eRecordEvent.eSystemVoltageLow
        mCodeList(&H7) = eRecordEvent.eSystemTemperatureHigh
        mCodeList(&H8) = eRecordEvent.eSystemTemperatureLow
        mCodeList(&H9) = eRecordEvent.eSystemPercolation
        mCodeList(&HA) = eRecordEvent.eSystemHibernate
        mCodeList(&HB) = eRecordEvent.eSystemRouse
        mCodeList(&HC) = eRecordEvent.eSystemEntryMenu
        mCodeList(&HD) = eRecordEvent.eSystemDisassemble

        mCodeList(&HE) = eRecordEvent.eSystemDisConnectLAN
        mCodeList(&HF) = eRecordEvent.eSystemConnectLAN
        mCodeList(&H10) = eRecordEvent.eSystemDisConnectWifi
        mCodeList(&H11) = eRecordEvent.eSystemConnectWifi
        mCodeList(&H12) = eRecordEvent.eSystemEditWifi
        mCodeList(&H13) = eRecordEvent.eSystemEditTCP

        mCodeList(&H14) = eRecordEvent.eSystemShutdown
    End Sub

    ''' <summary>
    ''' A system record carries only an event code in byte 0 and a 6-byte date in bytes 1–6. Byte 7
    ''' of the 8-byte record is not read.
    ''' </summary>
    Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
        mRecordData = TryCast(bData.Clone(), Byte())
        RecordType = iType

        CheckNull(bData)
        If IsNULL() Then Return


        ' Codes &H1 to &H14 are mapped. Any other code comes back as its negated value, for
        ' example &H15 gives -21.
        EventCode = GetCode(bData(0))
        EventDate = ByteToDateTime(copyOfRange(bData, 1, 6))
    End Sub

    Public Overrides ReadOnly Property DataLen As Integer
        Get
            Return 8
        End Get
    End Property
End Class
