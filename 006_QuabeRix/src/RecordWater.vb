''' <summary>
''' Decodes a consumption record into event, card, time, cost, balance, count and cost type. Like
''' RecordSystem, it translates the device event code through a shared 256-entry table built on
''' first use.
''' </summary>
Public Class RecordWater
    Inherits Record

    Private mCostMoney As Double
    Private mBalance As Double
    Private mCostCount As UInt16
    Private mCostType As Byte
    Private Shared mCodeList(-1 + 256) As Record.eRecordEvent

    Public Sub New()
    End Sub

    Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
        ' Same lazy build as RecordSystem: IniCode sets slot 0 to eEV_Invalid, so this test fails
        ' after the first call.
        If (mCodeList(0) = 0) Then
            IniCode()
        End If
        Return mCodeList(iIndex)
    End Function

    Private Shared Sub IniCode()

        Dim i As Integer
        For i = 0 To mCodeList.Length - 1
            mCodeList(i) = eRecordEvent.eEV_Invalid
        Next


        '-----------------集合------------------------------

        mCodeList(1) = eRecordEvent.eNormalCost  '消费
        mCodeList(2) = eRecordEvent.eExpireCard  '卡片到期
        mCodeList(3) = eRecordEvent.eInvalidTimeGroup  '非有效时段
        mCodeList(4) = eRecordEvent.eBalanceLow  '余额不足
        mCodeList(5) = eRecordEvent.eLoseCard  '挂失卡
        mCodeList(6) = eRecordEvent.eBlacklist  '黑名单
        mCodeList(7) = eRecordEvent.ePriceOneMax  '超单次最大消费
        mCodeList(8) = eRecordEvent.ePriceDayMax  '超日最大消费
        mCodeList(9) = eRecordEvent.eEquptInvalid  '非有效机号
    End Sub

    Public Property CostMoney() As Double
        Get
            Return mCostMoney
        End Get
        Set(value As Double)
            mCostMoney = value
        End Set
    End Property

    Public Property Balance() As Double
        Get
            Return mBalance
        End Get
        Set(value As Double)
            mBalance = value
        End Set
    End Property

    Public Property CostCount() As UInt16
        Get
            Return mCostCount
        End Get
        Set(value As UInt16)
            mCostCount = value
        End Set
    End Property

    Public Property CostType() As Byte
        Get
            Return mCostType
        End Get
        Set(value As Byte)
            mCostType = value
        End Set
    End Property


    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        Dim temp(-1 + 4) As Byte

        mRecordData = TryCast(bData.Clone, Byte())


        RecordType = iType

        CheckNull(bData)
        If (Me.IsNULL()) Then
            Return
        End If


        ' Layout: byte 0 is the event code, 1-4 the card, 5-10 the time, 11-14 the cost, 15-18 the
        ' balance, 19-20 the count and 21 the cost type. Bytes 22 and 23 of the 24 are not read.
        EventCode = GetCode(bData(0))
        Array.Copy(bData, 1, temp, 0, 4)
        ' The card bytes are cloned because temp is overwritten with the cost and then the balance
        ' below. Storing temp itself would leave mCardByte holding the balance bytes.
        mCardByte = DirectCast(temp.Clone(), Byte())
        Card = ModTool.ByteToInt32(temp)
        EventDate = ModDefine.ByteToDateTime(copyOfRange(bData, 5, 6))
        Array.Copy(bData, 11, temp, 0, 4)
        ' ModDefine.ByteToPrice converts each four-byte money field; the shared temp buffer is
        ' reused for cost and then balance.
        mCostMoney = (ModDefine.ByteToPrice(temp))
        Array.Copy(bData, 15, temp, 0, 4)
        mBalance = (ModDefine.ByteToPrice(temp))
        mCostCount = (ModTool.ByteToInt16(bData, 19))
        mCostType = bData(21)
    End Sub


    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            Return 24
        End Get
    End Property
End Class
