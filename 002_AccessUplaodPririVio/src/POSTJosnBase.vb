''' <summary>
''' Request header chain in three levels: credentials, then a permit number, then company name,
''' credit code and type.
''' </summary>
Public Class POSTJosnBase
    Public Account As String
    Public Password As String

End Class
Public Class POSTJsonSGXKNum
    Inherits POSTJosnBase
    Public SGXKNum As String
End Class

Public Class POSTJsonWorkBase
    Inherits POSTJsonSGXKNum
    Public DanWeiName As String
    Public SocialCreditCode As String '信用代码
    Public SGType As String '1原水厂2变电站3电器场所4防爆
End Class
