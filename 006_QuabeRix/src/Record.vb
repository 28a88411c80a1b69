''' <summary>
''' Defines the common shape of a decoded device record. RecordInfo is a plain holder of five public
''' fields with no behaviour of its own. Record is the abstract base. RecordSystem and RecordWater
''' implement its SetBytes the same way: copy the raw bytes into mRecordData, store the record type,
''' and call CheckNull. If the record is blank they stop there; otherwise they translate byte 0
''' through their own 256-entry table into eRecordEvent and fill the properties. DataLen gives the
''' subclass's record size in bytes.
''' </summary>
Public Class RecordInfo
    Public MaxCount As UInt32
    Public RecordAddr As UInt32
    Public UploadAddr As UInt32
    Public Circle As Byte
    Public NewRecord As UInt32
End Class

''' <summary>
''' A record that CheckNull marks blank keeps its defaults: EventCode 0 (no eRecordEvent member),
''' EventDate DateTime.MinValue, Card 0, and DoorNum and ReaderType 1.
''' </summary>
Public MustInherit Class Record

    Private mRecordType As eRecordType
    Private mEventCode As eRecordEvent
    Private mEventDate As DateTime
    ''' <summary>
    ''' Protected so subclasses can fill it without the property; RecordWater sets it from bytes 1
    ''' to 4.
    ''' </summary>
    Protected mCard As UInt32
    Protected mCardByte() As Byte
    ''' <summary>
    ''' These defaults of 1 stay in place because neither RecordSystem nor RecordWater sets DoorNum
    ''' or ReaderType.
    ''' </summary>
    Private mDoorNum As Byte = 1
    Private mReaderType As Byte = 1
    Private mEventNum As UInt32
    ''' <summary>
    ''' Written only by CheckNull and read through IsNULL.
    ''' </summary>
    Protected mRecordNULL As Boolean
    ''' <summary>
    ''' Raw copy of the bytes last passed to SetBytes. It is kept even for blank records because the
    ''' copy is taken before CheckNull runs.
    ''' </summary>
    Protected mRecordData() As Byte
    ''' <summary>
    ''' The caller passes this into SetBytes, which stores it unchanged in RecordType without
    ''' comparing it to the subclass.
    ''' </summary>
    Public Enum eRecordType
        eCardRecord = 0
        eButtonRecord = 1
        eDoorStateRecord = 2
        eSoftwareRecord = 3
        eAlarmRecord = 4
        eSystemRecord = 5
        eEventRecord = 6
    End Enum
    ''' <summary>
    ''' These are the driver's own event numbers, not the device codes. The record classes translate
    ''' device codes through lookup tables. For example, system code 1 becomes eSystemRun = 106. The
    ''' largest value is 222; eEV_Invalid (255) is what the tables return for unmapped codes.
    ''' </summary>
    Public Enum eRecordEvent
        ''' <summary>
        ''' Values 1 to 9 match RecordWater's device codes 1 to 9 one for one. RecordSystem also
        ''' assigns eSystemPrice (10) to its device code 4.
        ''' </summary>
        eNormalCost = 1
        eExpireCard = 2
        eInvalidTimeGroup = 3
        eBalanceLow = 4
        eLoseCard = 5
        eBlacklist = 6
        ePriceOneMax = 7
        ePriceDayMax = 8
        eEquptInvalid = 9
        eSystemPrice = 10
        eCardOpen = 11
        ePasswordOpen = 12
        eCardAndPasswordOpen = 13
        eInputCardOpen = 14
        eFirstCardOpen = 15
        eCardHoldOpen = 16
        eMuchCardOpen = 17
        eCardRepeat = 18
        eCardExpire = 19
        eCardTimeGroupExpire = 20
        eHolidayInvalid = 21
        eCardInvalid = 22
        ePatrolCard = 23
        eProbeLocked = 24
        eCardOpenCountInvalid = 25
        eSlipInto = 26
        ePasswordError = 27
        eCardPasswordError = 28
        eCardLocked = 29
        eLockedPassword = 30
        eFirstCardInvalid = 31
        eCardLose = 32
        eCardBlacklist = 33
        ePeopleFull = 34

        eOpenAntiTheft_Card = 35
        eCloseAntiTheft_Card = 36
        eOpenAntiTheft_PWD = 37
        eCloseAntiTheft_PWD = 38
        eInterlockCardInvalid = 39
        eInterlockPasswordInvalid = 40
        eCardRegFree = 41

        eMuchCardWait = 42
        eMuchCardError = 43
        eMuchCard = 44

        eFirstCardTimeInvalid = 45  '首卡开门时段无效
        eForbidCard = 46
        eForbidPassword = 47
        eWaitEnterRequest = 48  '等待请求进入
        eWaitExitRequest = 49  '等待请求退出
        eWaitManager = 50  '等待管理员刷卡密码
        eWaitCustomer = 51  '等待顾客刷卡密码
        eFirstCardPasswordInvalid = 52  '首卡密码无效
        eControlInvalid_Card = 53  '卡片时段控制无效
        eControlInvalid_PWD = 54  '密码时段控制无效
        eCardImminentInvalid = 55  '卡片即将无效

        '11-16开关按钮推出
        eButton = 56  '按钮开锁
        eButtonTimeInvalid = 57  '时段-开门按钮无效
        eButtonLocked = 58  '已锁定-开门按钮无效
        eButtonControlExpire = 59 '可控区时间到期-开门按钮无效
        eOpenedState = 60  '已开状态-开门按钮无效
        eClosedState = 61  ' '已关状态-开门按钮无效

        '17-30软件关锁推出
        eOpenAntiLockPicking = 62  '开启防撬
        eCloseAntiLockPicking = 63 ' 关闭防撬
        eNoClosed = 64  '未关好,或被胁迫打开
        eSoftwareOpen = 65  '软件-开锁
        eSoftwareClose = 66  '软件-关锁
        eSoftwareHoldOpen = 67  '软件-常开
        eSoftwareAutoHoldOpen = 68  '软件-定时常开自动
        eSoftwareAutoClosed = 69  '软件-定时关闭自动
        eButtonHoldOpen = 70  '软件-按钮常开
        eButtonHoldClose = 71  '软件-按钮常闭
        eSoftwareLocked = 72  '软件-锁定
        eSoftwareUnlocked = 73  '软件-解除定
        eSoftwareAutoLocked = 74  '软件-锁定自动
        eSoftwareAutoUnlocked = 75  '软件-解除定自动

        '31-46报警推出
        eAlarmLocked = 76  '锁已锁定
        eAlarmUnlocked = 77  '锁解除定
        eAlarmLockPicking = 78  '锁被撬
        eAlarmLockPickingClose = 79  '撬动已复位
        eAlarmLockPickingSoftwortClose = 80  '撬动已软件复位
        eAlarmBandit = 81  '被胁迫
        eAlarmBanditClose = 82 '解除胁迫
        eAlarmBanditSoftwortClose = 83  '解除胁迫（软件复位）

        eAlarmFire = 84  '火警报警
        eAlarmFireClose = 85  '解除火警报警
        eAlarmFireSoftwortClose = 86  '解除火警报警SoftWort
        eAlarmInvalidCard = 87  '非法卡报警
        eAlarmInvalidCardClose = 88  '解除非法卡报警
        eAlarmInvalidCardSoftwortClose = 89  '解除非法卡SoftWort
        eAlarmKidnap = 90  '人质报警
        eAlarmKidnapClose = 91  '解除人质报警
        eAlarmKidnapSoftwortClose = 92 '解除人质报警SoftWort


        eAlarmFireSoftwort = 93 '  火警软件触发

        eAlarmSmog = 94  '烟雾警
        eAlarmSmogClose = 95  '解除烟雾警
        eAlarmSmogSoftwortClose = 96  '解除烟雾警SoftWort
        eAlarmTheft = 97  '盗警
        eAlarmTheftClose = 98  '解除盗警
        eAlarmTheftSoftwortClose = 99  '解除盗警SoftWort
        eAlarmBalcklist = 100 '黑名单非法打开
        eAlarmBalcklistClose = 101  '解除黑名单非法打开
        eAlarmBalcklistSoftwortClose = 102  '解除黑名单非法打开SoftWort
        eAlarmNoClosed = 103  '强行打开未关好报警
        eAlarmNoClosedClose = 104  '强行打开未关好解除报警
        eAlarmNoClosedSoftwortClose = 105  '强行打开未关好解除报警SoftWort

        '------------30-74  202A系统推送-------------
        eSystemRun = 106  '  系统运行
        eSystemRestart = 107  '  重新启动
        eSystemFormat = 108  '系统被初始化

        eSystemTemperatureHigh = 109  '  温度超上限
        eSystemTemperatureLow = 110  '  温度超下限
        eSystemUPS = 111  '电池模块故障
        eSystemTemperatureFault = 112  '温度故障
        eSystemVoltageLow = 113  '电源欠压
        eSystemVHigh = 114  '电源电压过高
        eSystemReaderLineReverse = 115  '开关阅读器线序接反
        eSystemReaderLineError = 116  '开关阅读器线序中间有异
        eSystemReaderInvalid = 117  '开关失去阅读器通信
        eSystemVRecover = 118  '电源电压恢复
        eCardOpenIn = 119  '刷卡开锁In
        eCardOpenOut = 120  '刷卡开锁Out

        '------------75 -- 78 管理和尚手柜-------------
        eCabinetDeposit = 121  ' 手柜存入
        eCabinetRemove = 122  '手柜取走
        eCabinetError = 123  '手柜存取不一致
        eCabinetOnline = 124  '手柜上线
        eCabinetOFFline = 125  '手柜离线
        SafeHouseUseCard = 126
        SafeHouseSuspensionCard = 127
        eEntry = 128

        eExit = 129
        eButtonSafety = 130  '安全按钮
        eButtonEntry = 131
        eSystemResetButton = 132  '系统复位
        eSystemWorkVIP = 133  '系统常开
        eSystemWorkNormal = 134  '系统解除常开
        eSystemSuspension = 135  '系统挂起
        eSystemBusiness = 136  '解除系统挂起
        eAlarmshock = 137 '震动报警
        eAlarmDoorcloserSteal = 138 '闭门器偷
        eAlarmGlass = 139 '玻璃破裂
        eAlarmCameraSteal = 140 '摄像头偷
        eAlarmCPUHigh = 141 'CPU超上限
        eAlarmCPULow = 142 'CPU超下限
        eAlarmTemperatureHigh = 143 '温度超上限
        eAlarmTemperatureLow = 144 '温度超下限
        eAlarmVoltageHigh = 145 '电压超上限
        eAlarmVoltageLow = 146 '电压超下限
        eAlarmLockSteal = 147 '锁偷
        eAlarmHoldUse = 148 '常开非法使用

        eAlarmshockClose = 149 '震动报警解除
        eAlarmDoorcloserStealClose = 150 '闭门器偷解除
        eAlarmGlassClose = 151 '玻璃破裂解除
        eAlarmCameraStealClose = 152 '摄像头偷解除
        eAlarmCPUHighClose = 153 ' CPU超上限解除
        eAlarmCPULowClose = 154 ' CPU超下限解除
        eAlarmTemperatureHighClose = 155 '温度超上限解除
        eAlarmTemperatureLowClose = 156 '温度超下限解除
        eAlarmVoltageHighClose = 157 '电压超上限解除
        eAlarmVoltageLowClose = 158 '电压超下限解除
        eAlarmLockStealClose = 159 '锁偷解除
        eAlarmHoldUseClose = 160 '常开非法使用解除


        eAlarmUrgent = 161 '紧急报警
        eAlarmUrgentClose = 162 '紧急报警解除
        eAlarmTumble = 163 '倾斜报警
        eAlarmTumbleClose = 164 '倾斜报警解除

        eMuchEntry = 165  '多人进入

        '----166-200 System页----------------------------
        eSystemPercolation = 166  '渗入进入
        eSystemHibernate = 167  '休眠
        eSystemRouse = 168  '唤醒
        eSystemEntryMenu = 169  '进入菜单
        eSystemDisassemble = 170  '设备拆卸

        '------171--180系统网络信息---------------------
        eSystemDisConnectLAN = 171 '断开LAN
        eSystemConnectLAN = 172 '连接LAN
        eSystemDisConnectWifi = 173  '断开Wifi
        eSystemConnectWifi = 174 '连接Wifi
        eSystemEditWifi = 175 '编辑Wifi信息
        eSystemEditTCP = 176 '编辑TCP信息
        '------201-220消费信息---------------------------
        ePOSPay = 177 '消费
        ePOSMoneyRecharge = 178 '充值
        ePOSSubsidyRecharge = 179 '补助充值
        ePOSRefund = 180 '退款
        ePOSReservation = 181 '预约
        ePOSReservationPay = 182 '预约消费
        ePOSSubsidyClear = 183 '补助清空
        ePOSTimesCardPay = 184 '计时卡消费
        ePOSimesCardRecharge = 185 '计时卡充值
        ePOSInsufficientFunds = 186 '余额不足
        ePOSOnecPayMax = 187 '超单次最大消费
        ePOSDayPayMax = 188 '超日总消费金额
        ePOSDayTimesMax = 189 '超日总消费次数
        ePOSMonthPayMax = 190 '超月总消费金额
        ePOSMonthTimesMax = 191 '超月总消费次数
        ePOSNotActive = 192 '非有效时段
        ePOSICCheckErr = 193 'IC卡校验错误
        ePOSInvalidFixedTZ_CardType = 194 '卡类型无效或非法的定值时段
        ePOSInvalidReservation = 195 '非法的预约
        ePOSInvalidFixedTZ = 196 '卡片处于无效的定值时段
        ePOSFixedTZPayMax = 197 '超定值时段最大消费
        ePOSFixedTZTimesMax = 198 '超定值时段消费计次
        ePOSNotFixedTime = 199 '非定点消费时段
        ePOSCardTypeErr = 200 '非法的卡类型
        ePOSCardTypeNULL = 201 '卡类型没有核对
        ePOSFree = 202 '免费消费
        ePOSPWDErr = 203 '密码输入错误
        ePOSWalletInvalid = 204 '不可用钱包
        ePOSTimesMax = 205 '总消费次数
        ePOSTZTimesMax = 206 '时段消费次数
        ePOSCardReRead = 207 '消费重刷卡
        ePOSCardTimesCardInvalid = 208 '计次卡无效
        ePOSCardRepeat = 209 '卡重复消费
        '-----------211-219防反联动区域报警---------------
        eAreaCheckRepeatInoutOffline = 210 '防重同进出离线
        eArealinkageLockOffline = 211 '防反联动锁离线
        eAreaCheckRepeatInout = 212 '防重同进出
        eArealinkageLock = 213 '防反联动锁

        eButtonInvalid_Interlock = 214 '互锁无效不能开门
        eSoftwareOpenInvalid_Interlock = 215 '软件开门互锁无效
        eLANDiscon = 216 '网线断开
        eLANRecover = 217 '网线恢复
        eSystemShutdown = 218 '关机
        ePOSCardWriteErr = 219 '刷卡写卡错误
        '--------------消费补助信息------------------------
        ePOSSubsidyLimit = 220
        ePOSSubPayMoney = 221
        ePOSSubMoneyRecharge = 222

        eEV_Invalid = 255
    End Enum

    Public Property RecordType() As eRecordType
        Get
            Return mRecordType
        End Get
        Set(value As eRecordType)
            mRecordType = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the subclass table result, which is eEV_Invalid for device codes the table leaves
    ''' unmapped.
    ''' </summary>
    Public Property EventCode() As eRecordEvent
        Get
            Return mEventCode
        End Get
        Set(value As eRecordEvent)
            mEventCode = value
        End Set
    End Property

    Public Property EventDate() As DateTime
        Get
            Return mEventDate
        End Get
        Set(value As DateTime)
            mEventDate = value
        End Set
    End Property

    Public Property Card() As UInt32
        Get
            Return mCard
        End Get
        Set(value As UInt32)
            mCard = value
        End Set
    End Property

    ''' <summary>
    ''' Both the getter and the setter copy the array, so callers never share mCardByte. The setter
    ''' clones value directly, so assigning Nothing raises NullReferenceException. The getter
    ''' returns Nothing until the bytes are filled.
    ''' </summary>
    Public Property CardByte() As Byte()
        Get
            If mCardByte Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(mCardByte.Clone, Byte())
            End If
        End Get
        Set(value As Byte())
            mCardByte = DirectCast(value.Clone, Byte())
        End Set
    End Property

    Public Property DoorNum() As Byte
        Get
            Return mDoorNum
        End Get
        Set(value As Byte)
            mDoorNum = value
        End Set
    End Property

    Public Property ReaderType() As Byte
        Get
            Return mReaderType
        End Get
        Set(value As Byte)
            mReaderType = value
        End Set
    End Property

    Public Property EventNum() As UInt32
        Get
            Return mEventNum
        End Get
        Set(value As UInt32)
            mEventNum = value
        End Set
    End Property

    ''' <summary>
    ''' True when the last CheckNull call found only &amp;HFF from index 2 onward; False before any
    ''' SetBytes call.
    ''' </summary>
    Public Function IsNULL() As Boolean
        Return mRecordNULL
    End Function

    ''' <summary>
    ''' Unlike CardByte, this returns the stored array itself, so a caller that changes it changes
    ''' this record's raw data.
    ''' </summary>
    Public ReadOnly Property RecordData() As Byte()
        Get
            Return mRecordData
        End Get
    End Property

    ''' <summary>
    ''' Receives one raw record and the type to store. The shown implementations copy bData, set
    ''' RecordType and call CheckNull, then return before decoding when the record is blank.
    ''' </summary>
    Public MustOverride Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
    ''' <summary>
    ''' Size in bytes of one raw record for the subclass; the decoders may read fewer bytes than
    ''' this.
    ''' </summary>
    Public MustOverride ReadOnly Property DataLen() As Integer

    ''' <summary>
    ''' Marks a record blank when every byte from index 2 to the end is &amp;HFF; bytes 0 and 1 are
    ''' not examined. For example, {&amp;H05, &amp;H00, &amp;HFF, &amp;HFF} is blank, but a single
    ''' &amp;H00 at index 3 is not. An array of two bytes or fewer never enters the loop and so
    ''' always counts as blank.
    ''' </summary>
    Protected Sub CheckNull(ByVal bData() As Byte)
        Dim iLoop As Integer
        Dim bHave As Boolean = False

        For iLoop = 2 To bData.Length - 1
            If bData(iLoop) <> &HFF Then
                bHave = True
                Exit For
            End If

        Next
        ' Overwrites any earlier result, so reusing an instance for another record resets the
        ' flag.
        mRecordNULL = Not bHave

    End Sub
End Class
