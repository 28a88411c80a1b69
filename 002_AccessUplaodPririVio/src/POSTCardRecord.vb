''' <summary>
''' Attendance swipe batch: it inherits the account, password and permit number, and carries one
''' detail row per swipe in param.
''' </summary>
Public Class POSTCardRecord
    Inherits POSTJsonSGXKNum
    Public param As POSTCardRecordDetial()
End Class


Public Class POSTCardRecordDetial
    Public UserIdendity As String
    Public ShuaKaTime As String
    Public ShuaKaStatus As String '出入状态0，进场；1，离场
    Public capture As String '抓拍照片 抓拍照片为图片base64编码，
    Public RYType As String '人员类型   01：管理人员   02：施工人员
    Public IsTiGong As String
    Public ISExitPic As String
    Public InfoID As String


End Class
