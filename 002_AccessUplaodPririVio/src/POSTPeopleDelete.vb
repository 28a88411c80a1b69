'上传 离场记录
''' <summary>
''' A person exit batch needs the permit number and identifies each person by UserIdendity.
''' </summary>
Public Class POSTPeopleDelete
    Inherits POSTJsonSGXKNum
    Public param As POSTPeopleDeleteDetial()
End Class


Public Class POSTPeopleDeleteDetial

    Public UserIdendity As String
    Public LCDate As String
    Public InfoID As String


End Class
