Namespace Model
#Region "房屋"
''' <summary>
''' 房屋
''' </summary>
Public Class House
    ''' <summary>
    ''' 采集ID
    ''' </summary>
    Public CJID As String = String.Empty
    ''' <summary>
    ''' 房屋编码
    ''' </summary>
    Public FWBM As String = String.Empty
    ''' <summary>
    ''' 甲种
    ''' </summary>
    Public JZ As String = String.Empty
    ''' <summary>
    ''' 派出所
    ''' </summary>
    Public PCS As String = String.Empty
    ''' <summary>
    ''' 社区警务室
    ''' </summary>
    Public JW As String = String.Empty
    ''' <summary>
    ''' 所属警务室
    ''' </summary>
    Public SSJWS As String = String.Empty
    ''' <summary>
    ''' 社区警务区代码
    ''' </summary>
    Public SSJWQDM As String = String.Empty
    ''' <summary>
    ''' 房屋详址
    ''' </summary>
    Public FCDZ As String = String.Empty
    ''' <summary>
    ''' 采集点唯一
    ''' </summary>
    Public CZWDJH As String = String.Empty
    ''' <summary>
    ''' 地址唯一
    ''' </summary>
    Public WZXM As String = String.Empty
    ''' <summary>
    ''' 房东性别
    ''' </summary>
    Public XB As String = String.Empty
    ''' <summary>
    ''' 房东公民身份证号码
    ''' </summary>
    Public GMSFHM As String = String.Empty
    ''' <summary>
    ''' 房东户籍地址
    ''' </summary>
    Public HZDZ As String = String.Empty
    ''' <summary>
    ''' 房东现住地址
    ''' </summary>
    Public XZDZ As String = String.Empty
    ''' <summary>
    ''' 房屋管理员
    ''' </summary>
    Public GLR As String = String.Empty
    ''' <summary>
    ''' 房屋管理员工号
    ''' </summary>
    Public GLRGH As String = String.Empty
    ''' <summary>
    ''' 房屋管理员手机
    ''' </summary>
    Public GLRSJ As String = String.Empty
    ''' <summary>
    ''' 建筑性质
    ''' </summary>
    Public JZXZ As String = String.Empty
    ''' <summary>
    ''' 房屋性质
    ''' </summary>
    Public FWXZ As String = String.Empty
    ''' <summary>
    ''' 房屋所在
    ''' </summary>
    Public ZFSS As String = String.Empty
    ''' <summary>
    ''' 管理级别
    ''' </summary>
    Public GLJB As String = String.Empty
    ''' <summary>
    ''' 出租属性
    ''' </summary>
    Public CZSX As String = String.Empty
    ''' <summary>
    ''' 幅号
    ''' </summary>
    Public FH As String = String.Empty
    ''' <summary>
    ''' 方向
    ''' </summary>
    Public FX As String = String.Empty
    ''' <summary>
    ''' 面积
    ''' </summary>
    Public MJ As String = String.Empty
    ''' <summary>
    ''' 坐向
    ''' </summary>
    Public ZX As String = String.Empty
    ''' <summary>
    ''' 更新时间
    ''' </summary>
    Public GXSJ As String = String.Empty

End Class


''' <summary>
''' 房屋
''' </summary>
Public Class HouseDetial
    Inherits House

    ''' <summary>
    ''' 唯一标识
    ''' </summary>	
    Public SYSTEMID As String

    ''' <summary>
    ''' Copies all 27 House fields from h in declaration order and leaves SYSTEMID as it was. A
    ''' field added to House must be added here as well, or it keeps String.Empty on the detail. h
    ''' must not be Nothing.
    ''' </summary>
    Public Sub CopyByBase(ByVal h As House)
        With h
            Me.CJID = .CJID
            Me.FWBM = .FWBM
            Me.JZ = .JZ
            Me.PCS = .PCS
            Me.JW = .JW
            Me.SSJWS = .SSJWS
            Me.SSJWQDM = .SSJWQDM
            Me.FCDZ = .FCDZ
            Me.CZWDJH = .CZWDJH
            Me.WZXM = .WZXM
            Me.XB = .XB
            Me.GMSFHM = .GMSFHM
            Me.HZDZ = .HZDZ
            Me.XZDZ = .XZDZ
            Me.GLR = .GLR
            Me.GLRGH = .GLRGH
            Me.GLRSJ = .GLRSJ
            Me.JZXZ = .JZXZ
            Me.FWXZ = .FWXZ
            Me.ZFSS = .ZFSS
            Me.GLJB = .GLJB
            Me.CZSX = .CZSX
            Me.FH = .FH
            Me.FX = .FX
            Me.MJ = .MJ
            Me.ZX = .ZX
            ' GXSJ is copied as it is, so the detail keeps the source record's update time instead
            ' of a new one.
            Me.GXSJ = .GXSJ
        End With
    End Sub
End Class
''' <summary>
''' 房屋
''' </summary>
Public Class HouseMini

    ''' <summary>
    ''' Unlike House, these fields have no initializer and start as Nothing until CopyByDetial or a
    ''' caller sets them.
    ''' </summary>
    Public CJID As String
    Public SYSTEMID As String

    ''' <summary>
    ''' Keeps CJID and SYSTEMID only. A HouseDetial whose SYSTEMID was never set yields a mini
    ''' record whose SYSTEMID is Nothing.
    ''' </summary>
    Public Sub CopyByDetial(ByVal h As HouseDetial)
        With h
            Me.CJID = .CJID
            Me.SYSTEMID = .SYSTEMID
        End With
    End Sub
End Class
#End Region
End Namespace
