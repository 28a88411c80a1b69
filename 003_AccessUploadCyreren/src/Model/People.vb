Namespace Model
#Region "人口"
''' <summary>
''' 人口
''' </summary>
Public Class People
    ''' <summary>
    ''' 采集ID
    ''' </summary>
    Public CJID As String = String.Empty
    ''' <summary>
    ''' 房屋编码
    ''' </summary>
    Public FWBM As String = String.Empty
    ''' <summary>
    ''' 房号
    ''' </summary>
    Public FH As String = String.Empty
    ''' <summary>
    ''' 人员编码
    ''' </summary>
    Public RYBH As String = String.Empty
    ''' <summary>
    ''' 人员类别
    ''' </summary>
    Public RYLB As String = String.Empty
    ''' <summary>
    ''' 姓名
    ''' </summary>
    Public XM As String = String.Empty
    ''' <summary>
    ''' 曾用名
    ''' </summary>
    Public YWM As String = String.Empty
    ''' <summary>
    ''' 原文姓
    ''' </summary>
    Public YWX As String = String.Empty
    ''' <summary>
    ''' 性别
    ''' </summary>
    Public XB As String = String.Empty
    ''' <summary>
    ''' 公民身份证号码
    ''' </summary>
    Public GMSFHM As String = String.Empty
    ''' <summary>
    ''' 国家
    ''' </summary>
    Public GJ As String = String.Empty
    ''' <summary>
    ''' 民族
    ''' </summary>
    Public MZ As String = String.Empty
    ''' <summary>
    ''' 户籍地址
    ''' </summary>
    Public HZDZ As String = String.Empty
    ''' <summary>
    ''' 出生日期
    ''' </summary>
    Public CSRQ As String = String.Empty
    ''' <summary>
    ''' 居住时间
    ''' </summary>
    Public JZSJ As String = String.Empty
    ''' <summary>
    ''' 手机号码
    ''' </summary>
    Public SJHM As String = String.Empty
    ''' <summary>
    ''' 固定电话
    ''' </summary>
    Public GDDH As String = String.Empty
    ''' <summary>
    ''' 人员状访
    ''' </summary>
    Public RYZF As String = String.Empty
    ''' <summary>
    ''' 重点人员类别
    ''' </summary>
    Public ZDRYLB As String = String.Empty
    ''' <summary>
    ''' 文化程度
    ''' </summary>
    Public WHCD As String = String.Empty
    ''' <summary>
    ''' 婚姻状况
    ''' </summary>
    Public HYZF As String = String.Empty
    ''' <summary>
    ''' 配偶姓名
    ''' </summary>
    Public POXM As String = String.Empty
    ''' <summary>
    ''' 人员管理级别
    ''' </summary>
    Public RYGLJB As String = String.Empty
    ''' <summary>
    ''' 职业
    ''' </summary>
    Public ZY As String = String.Empty
    ''' <summary>
    ''' 是否户藉
    ''' </summary>
    Public SFHC As String = String.Empty
    ''' <summary>
    ''' 户藉时间
    ''' </summary>
    Public HCSJ As String = String.Empty
    ''' <summary>
    ''' 犯罪前科
    ''' 犯罪记录
    ''' </summary>
    Public ZNQK As String = String.Empty
    ''' <summary>
    ''' 病患前科
    ''' </summary>
    Public BRQK As String = String.Empty
    ''' <summary>
    ''' 宗教信仰
    ''' </summary>
    Public ZJQK As String = String.Empty
    ''' <summary>
    ''' 宗教信仰
    ''' </summary>
    Public ZJHM As String = String.Empty
    ''' <summary>
    ''' 是否在校
    ''' </summary>
    Public SFZX As String = String.Empty
    ''' <summary>
    ''' 在校时间
    ''' </summary>
    Public ZXSJ As String = String.Empty
    ''' <summary>
    ''' 照片
    ''' </summary>
    Public ZP As String = String.Empty
    ''' <summary>
    ''' 工作单位
    ''' </summary>
    Public GZDW As String = String.Empty
    ''' <summary>
    ''' 工作单位地址
    ''' </summary>
    Public DWDZ As String = String.Empty
    ''' <summary>
    ''' 单位负责人
    ''' </summary>
    Public DWFZR As String = String.Empty
    ''' <summary>
    ''' 单位联系电话
    ''' </summary>
    Public DWLXDH As String = String.Empty
    ''' <summary>
    ''' 更新时间
    ''' </summary>
    Public GXSJ As String = String.Empty
    ''' <summary>
    ''' 数据来源修改
    ''' </summary>
    Public SSJWQDM As String = String.Empty
    ''' <summary>
    ''' 信息录入方式
    ''' </summary>
    Public XXLRFS As String = String.Empty
    ''' <summary>
    ''' 居住方式
    ''' </summary>
    Public JZFS As String = String.Empty
    ''' <summary>
    ''' 居住次数
    ''' </summary>
    Public JZCS As String = String.Empty
    ''' <summary>
    ''' 居住事由
    ''' </summary>
    Public JZSY As String = String.Empty
    ''' <summary>
    ''' 证件签发日期
    ''' </summary>
    Public ZJQFRQ As String = String.Empty
    ''' <summary>
    ''' 证件截止日期
    ''' </summary>
    Public ZJJZRQ As String = String.Empty
    ''' <summary>
    ''' 证件签发机关
    ''' </summary>
    Public ZJQFJG As String = String.Empty
    ''' <summary>
    ''' 是否在校生
    ''' </summary>
    Public SFZXP As String = String.Empty
    ''' <summary>
    ''' 政治面貌代码
    ''' </summary>
    Public ZZMMDM As String = String.Empty
    ''' <summary>
    ''' 紧急联系人姓名
    ''' </summary>
    Public JJLXRXM As String = String.Empty
    ''' <summary>
    ''' 紧急联系人电话
    ''' </summary>
    Public JJLXRDH As String = String.Empty
    ''' <summary>
    ''' 备注
    ''' </summary>
    Public BZ As String = String.Empty


End Class


''' <summary>
''' 人口
''' </summary>
Public Class PeopleDetial
    Inherits People

    ''' <summary>
    ''' 唯一标识
    ''' </summary>	
    Public SYSTEMID As String

    ''' <summary>
    ''' Copies all 51 People fields from h and leaves SYSTEMID as it was, so it can run before or
    ''' after SYSTEMID is set. h must not be Nothing.
    ''' </summary>
    Public Sub CopyByBase(ByVal h As People)
        With h
            ' The list follows the declaration order of People. A field added there and missed
            ' here stays String.Empty on the detail, and no error is raised.
            Me.CJID = .CJID
            Me.FWBM = .FWBM
            Me.FH = .FH
            Me.RYBH = .RYBH
            Me.RYLB = .RYLB
            Me.XM = .XM
            Me.YWM = .YWM
            Me.YWX = .YWX
            Me.XB = .XB
            Me.GMSFHM = .GMSFHM
            Me.GJ = .GJ
            Me.MZ = .MZ
            Me.HZDZ = .HZDZ
            Me.CSRQ = .CSRQ
            Me.JZSJ = .JZSJ
            Me.SJHM = .SJHM
            Me.GDDH = .GDDH
            Me.RYZF = .RYZF
            Me.ZDRYLB = .ZDRYLB
            Me.WHCD = .WHCD
            Me.HYZF = .HYZF
            Me.POXM = .POXM
            Me.RYGLJB = .RYGLJB
            Me.ZY = .ZY
            Me.SFHC = .SFHC
            Me.HCSJ = .HCSJ
            Me.ZNQK = .ZNQK
            Me.BRQK = .BRQK
            Me.ZJQK = .ZJQK
            Me.ZJHM = .ZJHM
            Me.SFZX = .SFZX
            Me.ZXSJ = .ZXSJ
            ' ZP is a string field and is copied as it stands. No photo data is loaded or
            ' converted here.
            Me.ZP = .ZP
            Me.GZDW = .GZDW
            Me.DWDZ = .DWDZ
            Me.DWFZR = .DWFZR
            Me.DWLXDH = .DWLXDH
            ' GXSJ is taken over unchanged, so the detail carries the source's update time.
            Me.GXSJ = .GXSJ
            Me.SSJWQDM = .SSJWQDM
            Me.XXLRFS = .XXLRFS
            Me.JZFS = .JZFS
            Me.JZCS = .JZCS
            Me.JZSY = .JZSY
            Me.ZJQFRQ = .ZJQFRQ
            Me.ZJJZRQ = .ZJJZRQ
            Me.ZJQFJG = .ZJQFJG
            Me.SFZXP = .SFZXP
            Me.ZZMMDM = .ZZMMDM
            Me.JJLXRXM = .JJLXRXM
            Me.JJLXRDH = .JJLXRDH
            ' Strings are immutable, so reassigning a field on h after this call does not change
            ' the copy, and the two objects stay independent.
            Me.BZ = .BZ

        End With
    End Sub
End Class
''' <summary>
''' 人口
''' </summary>
Public Class PeopleMini

    ''' <summary>
    ''' These two fields have no initializer and stay Nothing until CopyByDetial or a caller assigns
    ''' them, unlike the String.Empty defaults of People.
    ''' </summary>
    Public CJID As String
    Public SYSTEMID As String

    ''' <summary>
    ''' Keeps only CJID and SYSTEMID, and none of the personal fields of h are carried over. h must
    ''' not be Nothing. If its SYSTEMID was never set, the result's SYSTEMID is Nothing.
    ''' </summary>
    Public Sub CopyByDetial(ByVal h As PeopleDetial)
        With h
            Me.CJID = .CJID
            Me.SYSTEMID = .SYSTEMID
        End With
    End Sub
End Class
#End Region
End Namespace
