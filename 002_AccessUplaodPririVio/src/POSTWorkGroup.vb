'http://127.0.0.1:3333/Pages/SMZ/Group/PushGroupGo.asmx/PushGroupGoCode
''' <summary>
''' A group entry carries company fields. A group exit (POSTWorkGroupDelete) carries only the permit
''' number.
''' </summary>
Public Class POSTWorkGroup
    Inherits POSTJsonWorkBase
    Public param As POSTWorkGroupDetial()

End Class
Public Class POSTWorkGroupDetial
    Public GroupName As String
    Public RCDate As String
    Public FuZeRName As String
    Public IDCard As String
    Public Tel As String

    Public OrderNum As String
    Public InfoID As String


End Class

'上传班组离场记录
Public Class POSTWorkGroupDelete
    Inherits POSTJsonSGXKNum
    Public param As POSTWorkGroupDeleteDetial()


End Class


''' <summary>
''' A group is identified here by GroupName alone.
''' </summary>
Public Class POSTWorkGroupDeleteDetial

    Public GroupName As String
    Public LCDate As String

    Public InfoID As String


End Class
