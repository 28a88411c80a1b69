Namespace Model
Public Class UserDetial

    Public UserID As Integer
    Public UserName As String

    ''' <summary>
    ''' FrmLogin trims this after loading and compares the typed password with it directly.
    ''' </summary>
    Public UserPassword As String
    Public PasswordBytes() As Byte

End Class
End Namespace
