Namespace Model
#Region "卡管理"
''' <summary>
''' 卡管理
''' </summary>
Public Class Card
    ''' <summary>
    ''' 采集ID
    ''' </summary>
    Public CJID As String = String.Empty
    ''' <summary>
    ''' 房屋编码
    ''' </summary>
    Public FWBM As String = String.Empty
    ''' <summary>
    ''' 人员编码
    ''' </summary>
    Public RYBH As String = String.Empty
    ''' <summary>
    ''' 姓名
    ''' </summary>
    Public XM As String = String.Empty
    ''' <summary>
    ''' 公民身份证号码
    ''' </summary>
    Public GMSFHM As String = String.Empty
    ''' <summary>
    ''' 卡号
    ''' </summary>
    Public KH As String = String.Empty
    ''' <summary>
    ''' 密码差
    ''' </summary>
    Public MMC As String = String.Empty
    ''' <summary>
    ''' 有效期开始
    ''' </summary>
    Public YXQKS As String = String.Empty
    ''' <summary>
    ''' 有效期结束
    ''' </summary>
    Public YXQJS As String = String.Empty

End Class


''' <summary>
''' 卡管理
''' </summary>
Public Class CardDetial
    Inherits Card

    ''' <summary>
    ''' 唯一标识
    ''' </summary>	
    Public SYSTEMID As String

    ''' <summary>
    ''' Copies the nine Card fields from c and leaves SYSTEMID as it was, so a SYSTEMID set earlier
    ''' survives. A field added to Card must be added here too, or the detail keeps its String.Empty
    ''' default. c must not be Nothing.
    ''' </summary>
    Public Sub CopyByBase(ByVal c As Card)
        With Me
            .CJID = c.CJID
            .FWBM = c.FWBM
            .RYBH = c.RYBH
            .XM = c.XM
            .GMSFHM = c.GMSFHM
            .KH = c.KH
            .MMC = c.MMC
            .YXQKS = c.YXQKS
            .YXQJS = c.YXQJS
        End With
    End Sub
End Class
''' <summary>
''' 卡管理
''' </summary>
Public Class CardMini
    ''' <summary>
    ''' 采集ID
    ''' </summary>
    Public CJID As String
    ''' <summary>
    ''' 唯一标识
    ''' </summary>
    Public SYSTEMID As String

    ''' <summary>
    ''' Keeps only CJID and SYSTEMID and drops every other field of c. SYSTEMID has no initializer,
    ''' so it stays Nothing if it was never set on c.
    ''' </summary>
    Public Sub CopyByDetial(ByVal c As CardDetial)
        With c
            Me.CJID = .CJID
            Me.SYSTEMID = .SYSTEMID
        End With
    End Sub
End Class
''' <summary>
''' 卡发放记录
''' </summary>
Public Class CardRecord
    ''' <summary>
    ''' 采集ID
    ''' </summary>
    Public CJID As String = String.Empty
    ''' <summary>
    ''' 房屋编码
    ''' </summary>
    Public FWBM As String = String.Empty
    ''' <summary>
    ''' 人员编码
    ''' </summary>
    Public RYBH As String = String.Empty
    ''' <summary>
    ''' 姓名
    ''' </summary>
    Public XM As String = String.Empty
    ''' <summary>
    ''' 公民身份证号码
    ''' </summary>
    Public GMSFHM As String = String.Empty
    ''' <summary>
    ''' 卡号
    ''' </summary>
    Public KH As String = String.Empty
    ''' <summary>
    ''' 密码差
    ''' </summary>
    Public MMC As String = String.Empty
    ''' <summary>
    ''' MSCZLX starts as String.Empty like the other fields and has no counterpart in Card.
    ''' </summary>
    Public MSCZLX As String = String.Empty
    ''' <summary>
    '''  0领 1 退
    ''' </summary>
    Public CRLX As String = String.Empty
    ''' <summary>
    ''' 创建类型发还时间
    ''' </summary>
    Public CRSJ As String = String.Empty
    ''' <summary>
    ''' 是否已同步
    ''' </summary>
    Public SFYTP As String = String.Empty

End Class

''' <summary>
''' 卡照片
''' </summary>
Public Class CardRecordImage

    ''' <summary>
    ''' 唯一标识
    ''' </summary>	
    Public SystemID As String

    ''' <summary>
    ''' 卡照片image文件
    ''' </summary>	
    Public ImageFile As FileItem

End Class
#End Region
End Namespace
