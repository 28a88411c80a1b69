' One employee row: personnel id, identity, name, mobile phone, description, address code and
' upload status.
Option Strict On
Option Explicit On


Namespace Model
Public Class Card_Empl
    Public PersonnelID As Integer
    Public UserIdendity As String
    Public UploadStatus As Integer
    Public AddrCode As String
    Public PName As String
    Public MobilePhone As String
    Public PDesc As String
End Class
End Namespace
