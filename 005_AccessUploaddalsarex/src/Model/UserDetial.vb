' One user row: numeric id, user name and password string.
Option Strict On
Option Explicit On


Namespace Model
Public Class UserDetial
    Public UserID As Integer
    Public UserName As String
    Public UserPassword As String


End Class
End Namespace
