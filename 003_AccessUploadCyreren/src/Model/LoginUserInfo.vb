' Holds a login id, a password and a system time string.
Namespace Model
''' <summary>
''' 登陆信息
''' </summary>
Public Class LoginUserInfo

    Public loginId As String
    Public loginPwd As String
    Public sysTime As String
End Class
End Namespace
