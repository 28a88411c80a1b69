' One employee-deletion row: personnel id, identity string and address code.
Option Strict On
Option Explicit On


Namespace Model
Public Class Card_DeleteEmpl
    Public PersonnelID As Integer
    Public UserIdendity As String
    Public AddrCode As String
End Class
End Namespace
