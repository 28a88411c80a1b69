''' <summary>
''' Worker-to-group assignment batch: it has the company-level header from POSTJsonWorkBase, and
''' each param row links an identity number to a group.
''' </summary>
Public Class POSTPeopleGroup
    Inherits POSTJsonWorkBase
    Public param As POSTPeopleGroupDetial()


End Class
Public Class POSTPeopleGroupDetial

    Public UserIdendity As String
    Public GroupName As String
    Public IsLeader As String
    Public RCDate As String
    Public SFPX As String '0 未培训 1已培训
    Public BeiZu As String

    Public IsTiGong As String
    Public InfoID As String


End Class
