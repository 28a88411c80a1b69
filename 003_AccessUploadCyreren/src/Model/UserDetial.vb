' Holds a user's numeric id, name, and password both as text and as bytes.
Namespace Model
''' <summary>
''' 登陆用户信息
''' </summary>
Public Class UserDetial

    Public UserID As Integer
    Public UserName As String
    Public UserPassword As String
    Public PasswordBytes() As Byte
End Class
End Namespace
