''' <summary>
''' Holds one access-card record and converts it to and from a fixed 101-byte block. GetBytes and
''' SetBytes share one layout: card number at 1–4, password 5–8, expiry 9–13, time groups 14–77,
''' open count 78–79, door bits 80–88, byte 89, card type 90, holiday bits 91–94 and read time
''' 95–100. GetBytes leaves byte 0 zero. The indexed properties are 1-based and ignore out-of-range
''' numbers.
''' </summary>
Public Class FC8832Card
    Inherits Card
    Private mPassword As String
    Private mExpiryDate As Date
    Private mTimeGroupNum() As Byte
    Private mOpenCount As UShort

    Private mDoor As BitArray

    Private mHoliday As BitArray

    Private mReadCardTime As DateTime

    Public Sub New()
        MyBase.New()
        ' 64 time-group slots, 72 door bits (9 bytes) and 32 holiday bits (4 bytes) match the
        ' field sizes in the 101-byte block.
        ReDim mTimeGroupNum(63)
        mDoor = New BitArray(72)
        mHoliday = New BitArray(32)
        mCardType = eCardType.eNormal
        mPassword = "FFFFFFFF"
        mOpenCount = 65535
    End Sub
    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal Value As String)
            ' The value passes through CheckHexLen with length 8, the same call GetBytes makes
            ' before turning it into bytes 5–8.
            mPassword = CheckHexLen(Value, 8)
        End Set
    End Property
    Public Property ExpiryDate() As Date
        Get
            Return mExpiryDate
        End Get
        Set(ByVal Value As Date)
            mExpiryDate = Value
        End Set
    End Property
    Default Public Property TimeGroupNum(ByVal iItem As UShort) As Byte
        Get
            ' Out-of-range items return Nothing, which is 0 for a Byte; item 1 maps to array index
            ' 0.
            If iItem = 0 Or iItem > 64 Then Return Nothing
            Return mTimeGroupNum(iItem - 1)
        End Get
        Set(ByVal Value As Byte)
            If iItem = 0 Or iItem > 64 Then Return
            mTimeGroupNum(iItem - 1) = Value
        End Set
    End Property
    ''' <summary>
    ''' 允许开门次数
    ''' </summary>
    Public Property OpenCount() As UShort
        Get
            Return mOpenCount
        End Get
        Set(ByVal Value As UShort)
            mOpenCount = Value
        End Set
    End Property
    ''' <summary>
    ''' 授权区域
    ''' </summary>
    Public Property Door(ByVal iNum As UShort) As Boolean
        Get
            ' Only doors 1–65 are reachable here, though mDoor holds 72 bits; out of range, the
            ' getter returns Nothing, which is False.
            If iNum = 0 Or iNum > 65 Then Return Nothing
            Return mDoor.Item(iNum - 1)
        End Get
        Set(ByVal Value As Boolean)
            If iNum = 0 Or iNum > 65 Then Return
            mDoor.Item(iNum - 1) = Value
        End Set
    End Property
    ''' <summary>
    ''' 假日
    ''' </summary>
    Public Property Holiday(ByVal iNum As UShort) As Boolean
        Get
            If iNum = 0 Or iNum > 32 Then Return Nothing
            Return mHoliday.Item(iNum - 1)
        End Get
        Set(ByVal Value As Boolean)
            If iNum = 0 Or iNum > 32 Then Return
            mHoliday.Item(iNum - 1) = Value
        End Set
    End Property
    Public Property ReadCardTime() As DateTime
        Get
            Return mReadCardTime
        End Get
        Set(ByVal Value As DateTime)
            mReadCardTime = Value
        End Set
    End Property
    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            Return 101
        End Get
    End Property
    Public Overrides Function GetBytes() As Byte()
        Dim bData(100) As Byte
        'id 4 byte
        Array.Copy(Int32ToByte(mCard), 0, bData, 1, 4)
        '密码 4 byte
        Dim TEMP() As Byte = HexToByte(CheckHexLen(mPassword, 8))
        Array.Copy(TEMP, 0, bData, 5, 4)
        '过期时间5 byte
        TEMP = HexToByte(Format(mExpiryDate, "yyMMddHHmmss"))
        Array.Copy(TEMP, 0, bData, 9, 5)


        '时间组  64byte
        Array.Copy(mTimeGroupNum, 0, bData, 14, 64)

        '允许开门次数   2
        TEMP = Int16ToByte(mOpenCount)
        Array.Copy(TEMP, 0, bData, 78, 2)
        '授权区域  9byte
        TEMP = New Byte(8) {}
        ' BitArray.CopyTo packs bit n into byte n \ 8 at bit n Mod 8, so door 1 is bit 0 of byte
        ' 80 and door 9 is bit 0 of byte 81.
        mDoor.CopyTo(TEMP, 0)
        Array.Copy(TEMP, 0, bData, 80, 9)
        '保留
        TEMP = New Byte(0) {}
        ' A fresh one-byte array is zero, so byte 89 is always written as 0.
        bData(89) = TEMP(0)

        '用户类型
        bData(90) = mCardType

        '假日
        TEMP = New Byte(3) {}
        mHoliday.CopyTo(TEMP, 0)
        Array.Copy(TEMP, 0, bData, 91, 4)

        '时间
        TEMP = HexToByte(Format(mReadCardTime, "yyMMddHHmmss"))
        ' All six bytes are copied here, seconds included, filling bytes 95–100.
        Array.Copy(TEMP, 0, bData, 95, 6)

        Return bData
    End Function

    Public Overrides Sub SetBytes(ByVal bData() As Byte)
        '获取物理卡号
        mCard = ByteToInt32(bData, 1, 4)
        '卡密码
        Dim TEMP() As Byte = copyOfRange(bData, 5, 4)
        mPassword = ByteToHex(TEMP)
        '过期时间
        TEMP = New Byte(5) {}
        ' The five stored bytes go into a six-byte buffer whose last byte stays 0, so that 0 takes
        ' the place of the seconds in ByteToDateTime.
        Array.Copy(copyOfRange(bData, 9, 5), TEMP, 5)
        mExpiryDate = ByteToDateTime(TEMP)
        '时间组
        Array.Copy(bData, 14, mTimeGroupNum, 0, 64)
        '允许开门次数   2
        mOpenCount = ByteToInt16(bData, 78)
        '授权区域
        TEMP = copyOfRange(bData, 80, 9)
        ' A new BitArray built from 9 bytes replaces mDoor and again has 72 bits; likewise 4 bytes
        ' give mHoliday 32 bits.
        mDoor = New BitArray(TEMP)
        '保留
        TEMP = New Byte(0) {}
        TEMP(0) = bData(89)
        '用户类型
        mCardType = bData(90)

        '假日
        TEMP = copyOfRange(bData, 91, 4)
        mHoliday = New BitArray(TEMP)

        '时间
        TEMP = copyOfRange(bData, 95, 6)
        mReadCardTime = ByteToDateTime(TEMP)
    End Sub
End Class
