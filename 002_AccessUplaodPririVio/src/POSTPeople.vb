'上传现场人员基本信息
''' <summary>
''' Personal details carry only the account credentials, with no permit number.
''' </summary>
Public Class POSTPeople
    Inherits POSTJosnBase
    Public param As POSTPeopleDetial()
End Class

Public Class POSTPeopleDetial

    Public UserName As String
    Public UserIdendity As String
    Public Sex As String
    Public JZName As String
    Public JYSP As String
    Public HYZK As String ' 01：已婚  02：未婚  其他:99

    Public HJAddress As String '户籍类的地址
    Public Adress As String '地址类型的地址
    Public AdressPhone As String
    Public MingZu As String '汉族，汉族以外的要加

End Class


''' <summary>
''' This has the same fields as POSTPeopleFileDetial, which is the type the form sends.
''' </summary>
Public Class POSTPeoplePhoto

    Public UserIdendity As String
    Public FileType As String
    Public FileContent As String
    Public InfoID As String


End Class

'上传现场人员头像照片
Public Class POSTPeopleFile
    Inherits POSTJosnBase
    Public param As POSTPeopleFileDetial()
End Class
''' <summary>
''' There is one detail per photo, and FileContent holds the image as base64 text. The form posts
''' one detail per request.
''' </summary>
Public Class POSTPeopleFileDetial

    Public UserIdendity As String
    Public FileType As String
    Public FileContent As String
    Public InfoID As String

End Class
