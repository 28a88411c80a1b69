''' <summary>
''' Holds the fields of one event record and decodes raw record bytes into them. The abstract Record
''' stores the record type, event code, time, card number, card bytes, door, reader and event
''' number, and leaves DataLen and SetBytes to subclasses. SetBytes is the entry point that fills
''' these fields from one raw record. CheckNull marks a record blank when every byte after the first
''' two is &amp;HFF, and RecordSystem then skips parsing. RecordSystem reads eight-byte records: it
''' looks up the first byte in a shared 256-slot table of event codes and passes the next six bytes
''' to ByteToDateTime for the event time.
''' </summary>
Public Class RecordInfo
    Public MaxCount As UInteger
    Public RecordAddr As UInteger
    Public UploadAddr As UInteger
    Public Circle As Byte
    Public NewRecord As UInteger
End Class

Public MustInherit Class [Record]
    ''' <summary>
    ''' Category of a record. SetBytes receives it from its caller and stores it unchanged in
    ''' RecordType.
    ''' </summary>
    Public Enum eRecordType As Integer
        eCardRecord = 0
        eButtonRecord = 1
        eDoorStateRecord = 2
        eSoftwareRecord = 3
        eAlarmRecord = 4
        eSystemRecord = 5
        eEventRecord = 6
    End Enum
    ''' <summary>
    ''' Members run from 1 to 220, and there is no member for 0. RecordSystem's lookup table fills
    ''' unmapped slots with 255, which matches no named member. It also maps its code 4 to
    ''' eSystemPrice (10), not to one of the eSystem members near the end.
    ''' </summary>
    Public Enum eRecordEvent As Integer
        eNormalCost = 1 '刷卡消费
        eExpireCard = 2 '卡过期事件
        eInvalidTimeGroup = 3 '无效卡事件，不在可开门时间段
        eBalanceLow = 4 '余额不足
        eLoseCard = 5 '挂失卡
        eBlacklist = 6 '黑名单事件
        ePriceOneMax = 7 '单次最高消费
        ePriceDayMax = 8 '每日消费超量
        eEquptInvalid = 9 '设备无效卡事件
        eSystemPrice = 10 '未启用消费的卡/卡槽
        eCardOpen = 11 '刷卡记录，该属于开门记录
        ePasswordOpen = 12 '密码记录，该属于开门记录
        eCardAndPasswordOpen = 13 '刷卡+密码记录，该属于开门记录
        eInputCardOpen = 14 '投卡记录，该属于开门记录
        eFirstCardOpen = 15 '首卡开门记录，该属于开门记录
        eCardHoldOpen = 16 '刷卡常开记录，该属于开门记录
        eMuchCardOpen = 17 '多卡开门记录,该属于开门记录
        eCardRepeat = 18 '反潜/防回传
        eCardExpire = 19 '卡过期事件
        eCardTimeGroupExpire = 20 '卡时间段过期
        eHolidayInvalid = 21 '节假日限制事件，节假日禁止卡通过
        eCardInvalid = 22 '无效卡事件，不满足卡组权限的卡刷卡
        ePatrolCard = 23 '巡更卡事件
        eProbeLocked = 24 '单卡过多设备锁定
        eCardOpenCountInvalid = 25 '开门次数已完事件
        eSlipInto = 26 '同卡3秒后再刷卡进入
        ePasswordError = 27 '密码错误
        eCardPasswordError = 28 '密码错误报警
        eCardLocked = 29 '设备锁定需要首卡开锁刷卡记录
        eLockedPassword = 30 '密码解闭（设备锁定情况下激活权限密码使用完前，加3秒记录）
        eFirstCardInvalid = 31 '未使用开门类刷卡
        eCardLose = 32 '挂失卡报警记录
        eCardBlacklist = 33 '黑名单报警记录
        ePeopleFull = 34 '人员已满
        eOpenAntiTheft_Card = 35 '开门防盗报警开记录
        eCloseAntiTheft_Card = 36 '开门防盗报警关记录
        eOpenAntiTheft_PWD = 37 '密码防盗报警开记录
        eCloseAntiTheft_PWD = 38 '密码防盗报警关记录
        eInterlockCardInvalid = 39 '同组互锁失败卡
        eInterlockPasswordInvalid = 40 '同组互锁失败密码
        eCardRegFree = 41 '注册卡自动退出
        eMuchCardWait = 42 '多卡等待
        eMuchCardError = 43 '多卡密码错误
        eMuchCard = 44 '多卡的激活开门
        eFirstCardTimeInvalid = 45 '首卡时间段无效卡
        eForbidCard = 46 '禁止权限卡
        eForbidPassword = 47 '禁止权限密码
        eWaitEnterRequest = 48 '进门请求
        eWaitExitRequest = 49 '出门请求
        eWaitManager = 50 '管理员通道
        eWaitCustomer = 51 '用户通道
        eFirstCardPasswordInvalid = 52 '首卡密码无效，需要权限密码开启
        eControlInvalid_Card = 53
        eControlInvalid_PWD = 54
        eCardImminentInvalid = 55 '卡即将失效
        eButton = 56
        eButtonTimeInvalid = 57
        eButtonLocked = 58
        eButtonControlExpire = 59
        eOpenedState = 60
        eClosedState = 61
        eOpenAntiLockPicking = 62
        eCloseAntiLockPicking = 63
        eNoClosed = 64
        eSoftwareOpen = 65
        eSoftwareClose = 66
        eSoftwareHoldOpen = 67
        eSoftwareAutoHoldOpen = 68
        eSoftwareAutoClosed = 69
        eButtonHoldOpen = 70
        eButtonHoldClose = 71
        eSoftwareLocked = 72
        eSoftwareUnlocked = 73
        eSoftwareAutoLocked = 74
        eSoftwareAutoUnlocked = 75
        eAlarmLocked = 76
        eAlarmUnlocked = 77
        eAlarmLockPicking = 78
        eAlarmLockPickingClose = 79
        eAlarmLockPickingSoftwortClose = 80
        eAlarmBandit = 81
        eAlarmBanditClose = 82
        eAlarmBanditSoftwortClose = 83
        eAlarmFire = 84
        eAlarmFireClose = 85
        eAlarmFireSoftwortClose = 86
        eAlarmInvalidCard = 87
        eAlarmInvalidCardClose = 88
        eAlarmInvalidCardSoftwortClose = 89
        eAlarmKidnap = 90
        eAlarmKidnapClose = 91
        eAlarmKidnapSoftwortClose = 92
        eAlarmFireSoftwort = 93
        eAlarmSmog = 94
        eAlarmSmogClose = 95
        eAlarmSmogSoftwortClose = 96
        eAlarmTheft = 97
        eAlarmTheftClose = 98
        eAlarmTheftSoftwortClose = 99
        eAlarmBalcklist = 100
        eAlarmBalcklistClose = 101
        eAlarmBalcklistSoftwortClose = 102
        eAlarmNoClosed = 103
        eAlarmNoClosedClose = 104
        eAlarmNoClosedSoftwortClose = 105
        eSystemRun = 106
        eSystemRestart = 107
        eSystemFormat = 108
        eSystemTemperatureHigh = 109
        eSystemTemperatureLow = 110
        eSystemUPS = 111
        eSystemTemperatureFault = 112
        eSystemVoltageLow = 113
        eSystemVHigh = 114
        eSystemReaderLineReverse = 115
        eSystemReaderLineError = 116
        eSystemReaderInvalid = 117
        eSystemVRecover = 118
        eCardOpenIn = 119      '门禁刷卡记录
        eCardOpenOut = 120     '门禁刷卡记录
        eCabinetDeposit = 121     '存件柜放件
        eCabinetRemove = 122      '取件柜取件
        eCabinetError = 123            '卡号不匹配
        eCabinetOnline = 124          '存件柜上线
        eCabinetOFFline = 125             '存件柜离线
        SafeHouseUseCard = 126                 '刷卡使用
        SafeHouseSuspensionCard = 127        '悬挂
        eEntry = 128                    '刷卡进门
        eExit = 129                        '刷卡出门
        eButtonSafety = 130
        eButtonEntry = 131
        eSystemResetButton = 132      '中位
        eSystemWorkVIP = 133      '特权
        eSystemWorkNormal = 134      '普通
        eSystemSuspension = 135    '悬挂
        eSystemBusiness = 136          'POS交易
        eAlarmshock = 137           '震动
        eAlarmDoorcloserSteal = 138    '闭门偷盗
        eAlarmGlass = 139                '破碎
        eAlarmCameraSteal = 140      '摄像盗窃
        eAlarmCPUHigh = 141             'CPU温度过高
        eAlarmCPULow = 142           'CPU温度过低
        eAlarmTemperatureHigh = 143      '温度过高
        eAlarmTemperatureLow = 144      '温度过低
        eAlarmVoltageHigh = 145       '电压过高
        eAlarmVoltageLow = 146           '电压过低
        eAlarmLockSteal = 147    '锁舌偷盗
        eAlarmHoldUse = 148            '挟持使用
        eAlarmshockClose = 149        '震动解除
        eAlarmDoorcloserStealClose = 150    '闭门偷盗
        eAlarmGlassClose = 151                '破碎解除
        eAlarmCameraStealClose = 152      '摄像盗窃解除
        eAlarmCPUHighClose = 153             'CPU温度过高
        eAlarmCPULowClose = 154           'CPU温度过低
        eAlarmTemperatureHighClose = 155      '温度过高
        eAlarmTemperatureLowClose = 156      '温度过低
        eAlarmVoltageHighClose = 157       '电压过高
        eAlarmVoltageLowClose = 158           '电压过低
        eAlarmLockStealClose = 159    '锁舌偷盗
        eAlarmHoldUseClose = 160            '挟持使用
        eAlarmUrgent = 161                  '紧急报警
        eAlarmUrgentClose = 162             '紧急报警解除
        eAlarmTumble = 163                  '摔倒
        eAlarmTumbleClose = 164             '摔倒解除
        eMuchEntry = 165                      '人员已满
        eSystemPercolation = 166            '渗漏解除
        eSystemHibernate = 167              '进入休眠
        eSystemRouse = 168                  '唤醒
        eSystemEntryMenu = 169              '进入菜单
        eSystemDisassemble = 170            '拆卸
        eSystemDisConnectLAN = 171          '网络断开
        eSystemConnectLAN = 172             '网络连接
        eSystemDisConnectWifi = 173        'WIFI断开
        eSystemConnectWifi = 174            'WIFI连接
        eSystemEditWifi = 175               'WIFI修改
        eSystemEditTCP = 176                '网络连接修改
        ePOSPay = 177                       '普通消费
        ePOSMoneyRecharge = 178             '现金充值
        ePOSSubsidyRecharge = 179           '补贴充值
        ePOSRefund = 180                    '退款
        ePOSReservation = 181               '预约
        ePOSReservationPay = 182            '预约消费
        ePOSSubsidyClear = 183              '补贴清零
        ePOSTimesCardPay = 184              '次数卡消费
        ePOSimesCardRecharge = 185          '次数卡充值
        ePOSInsufficientFunds = 186         '余额不足
        ePOSOnecPayMax = 187                '单次消费金额超限
        ePOSDayPayMax = 188                 '单日消费金额超限
        ePOSDayTimesMax = 189                 '单日消费次数超限
        ePOSMonthPayMax = 190              '单月消费金额超限
        ePOSMonthTimesMax = 191              '单月消费次数超限
        ePOSNotActive = 192                 '卡未激活
        ePOSICCheckErr = 193                 '上传读卡校验失败记录
        ePOSInvalidFixedTZ_CardType = 194   '非法定时区，系统不支持定时区功能
        ePOSInvalidReservation = 195        '非法预约，系统不支持预约功能
        ePOSInvalidFixedTZ = 196            '卡未在定时区内
        ePOSFixedTZPayMax = 197              '单定时区消费金额已超限
        ePOSFixedTZTimesMax = 198             '单定时区消费次数已超限
        ePOSNotFixedTime = 199              '定时区次数已满
        ePOSCardTypeErr = 200               '卡类型错误，消费机不识别，请联系管理员
        ePOSCardTypeNULL = 201               '卡类型信息缺失，消费机不识别，请联系管理员
        ePOSFree = 202                       '不消费  免费使用
        ePOSPWDErr = 203                     '密码错误
        ePOSWalletInvalid = 204                '钱包无效
        ePOSTimesMax = 205                   '次数上限
        ePOSTZTimesMax = 206                '定时区次数上限
        ePOSCardReRead = 207                 '记录补刷记录
        ePOSCardTimesCardInvalid = 208    '次数卡已失效/过期记录
        ePOSCardRepeat = 209          '反潜/防回传
        eAreaCheckRepeatInoutOffline = 210
        eArealinkageLockOffline = 211     '离线联动
        eAreaCheckRepeatInout = 212
        eArealinkageLock = 213
        eButtonInvalid_Interlock = 214
        eSoftwareOpenInvalid_Interlock = 215
        eLANDiscon = 216
        eLANRecover = 217
        eSystemShutdown = 218
        ePOSCardWriteErr = 219
        ePOSSubsidyLimit = 220
    End Enum

#Region "属性"
    Private mRecordType As eRecordType
    Private mEventCode As eRecordEvent
    Private mEventDate As DateTime
    ''' <summary>
    ''' Protected, so subclasses can set the card number directly rather than through the Card
    ''' property.
    ''' </summary>
    Protected mCard As UInteger
    ''' <summary>
    ''' A subclass that assigns this field directly bypasses the copy that the CardByte setter
    ''' makes.
    ''' </summary>
    Protected mCardByte As Byte()
    ''' <summary>
    ''' Door and reader both start at 1. A record whose decoder never sets them, such as a
    ''' RecordSystem record or a blank one, therefore reports door 1 and reader 1.
    ''' </summary>
    Private mDoorNum As Byte = 1
    Private mReaderType As Byte = 1
    Private mEventNum As UInteger

    Public Property RecordType As eRecordType
        Get
            Return mRecordType
        End Get
        Set(ByVal value As eRecordType)
            mRecordType = value
        End Set
    End Property
    Public Property EventCode As eRecordEvent
        Get
            Return mEventCode
        End Get
        Set(ByVal value As eRecordEvent)
            mEventCode = value
        End Set
    End Property
    Public Property EventDate As DateTime
        Get
            Return mEventDate
        End Get
        Set(ByVal value As DateTime)
            mEventDate = value
        End Set
    End Property

    Public Property Card As UInteger
        Get
            Return mCard
        End Get
        Set(ByVal value As UInteger)
            mCard = value
        End Set
    End Property

    Public Property CardByte As Byte()
        Get
            If mCardByte Is Nothing Then Return Nothing
            ' Hands out a copy, so callers cannot change the stored bytes. Returns Nothing when no
            ' card bytes have been set.
            Return mCardByte.Clone
        End Get
        Set(ByVal value As Byte())
            ' Stores a copy, so later changes to the caller's array do not reach the record. The
            ' value must not be Nothing, because Clone is called on it.
            mCardByte = value.Clone
        End Set
    End Property


    Public Property DoorNum As Byte
        Get
            Return mDoorNum
        End Get
        Set(ByVal value As Byte)
            mDoorNum = value
        End Set
    End Property

    Public Property ReaderType As Byte
        Get
            Return mReaderType
        End Get
        Set(ByVal value As Byte)
            mReaderType = value
        End Set
    End Property

    Public Property EventNum As UInteger
        Get
            Return mEventNum
        End Get
        Set(ByVal value As UInteger)
            mEventNum = value
        End Set
    End Property

    ''' <summary>
    ''' Written only by CheckNull and read through IsNULL. Each SetBytes call recomputes it before
    ''' any field parsing.
    ''' </summary>
    Protected mRecordNULL As Boolean

    Public Function IsNULL() As Boolean
        Return mRecordNULL
    End Function

    Protected mRecordData As Byte()
    ''' <summary>
    ''' Returns the stored array itself, not a copy, so changes made through this property alter the
    ''' record's raw bytes.
    ''' </summary>
    Public ReadOnly Property RecordData As Byte()
        Get
            Return mRecordData
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Length in bytes of one raw record of this kind. RecordSystem returns 8.
    ''' </summary>
    Public MustOverride ReadOnly Property DataLen As Integer
    ''' <summary>
    ''' Fills the record from one raw record of DataLen bytes. In RecordSystem the order is: store
    ''' the bytes and type, run CheckNull, and parse fields only when the record is not blank.
    ''' </summary>
    Public MustOverride Sub SetBytes(ByVal iType As eRecordType, ByVal bData As Byte())

    ''' <summary>
    ''' Bytes 0 and 1 are not examined. The record counts as blank when all later bytes are
    ''' &amp;HFF, so {&amp;H01, &amp;H02, &amp;HFF, &amp;HFF} is blank. Any array of two bytes or
    ''' fewer is also blank, because the loop never runs.
    ''' </summary>
    Protected Sub CheckNull(ByVal bData As Byte())
        Dim bHaveData As Boolean = False
        For i As Integer = 2 To bData.Length - 1
            If bData(i) <> &HFF Then
                bHaveData = True
                Exit For
            End If
        Next
        mRecordNULL = Not bHaveData
    End Sub

End Class


Public Class RecordSystem
    Inherits [Record]
    ''' <summary>
    ''' Indexed by the record's first byte, so every byte value 0–255 is a valid index. The table is
    ''' shared by all instances and filled lazily.
    ''' </summary>
    Private Shared mCodeList(255) As eRecordEvent
    Public Sub New()
        MyBase.New()
    End Sub
    Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
        ' A new array holds 0 in every slot, while IniCode writes 255 into slot 0. A zero there
        ' therefore means the table has not been built yet, and the build happens on the first
        ' lookup only.
        If mCodeList(0) = Nothing Then IniCode()
        Return mCodeList(iIndex)
    End Function

    ''' <summary>
    ''' Every slot is first set to 255, and then codes 1 to 6 are mapped. For example, a first byte
    ''' of 2 yields eSystemRestart (107), while 0 or 7 yields 255.
    ''' </summary>
    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = &HFF
        Next
        mCodeList(1) = eRecordEvent.eSystemRun
        mCodeList(2) = eRecordEvent.eSystemRestart
        mCodeList(3) = eRecordEvent.eSystemFormat
        mCodeList(4) = eRecordEvent.eSystemPrice
        mCodeList(5) = eRecordEvent.eSystemVHigh
        mCodeList(6) = eRecordEvent.eSystemVoltageLow
    End Sub

    Public Overrides Sub SetBytes(iType As eRecordType, bData As Byte())
        ' The raw bytes and the type are stored before the blank check, so RecordData and
        ' RecordType are set even for a blank record. For such a record, EventCode and EventDate
        ' keep whatever values they held before.
        mRecordData = TryCast(bData.Clone, Byte())
        RecordType = iType
        CheckNull(bData)
        If IsNULL Then Return
        ' Needs at least seven bytes: byte 0 selects the event code and bytes 1 to 6 hold the
        ' time. DoorNum, ReaderType, Card and EventNum are left untouched by this decoder.
        EventCode = GetCode(bData(0))
        EventDate = ByteToDateTime(copyOfRange(bData, 1, 6))
    End Sub
    Public Overrides ReadOnly Property DataLen As Integer
        Get
            ' Eight bytes per record: one code byte, six time bytes, and one final byte that
            ' SetBytes does not read.
            Return 8
        End Get
    End Property
End Class
