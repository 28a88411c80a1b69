' One door row: id, address code, equipment serial, location name and upload status.
Option Strict On
Option Explicit On


Namespace Model
Public Class CARD_Door
    Public UploadStatus As Integer
    Public DoorID As Long
    Public AddrCode As String
    Public EquptSN As String
    Public LctnName As String
End Class
End Namespace
