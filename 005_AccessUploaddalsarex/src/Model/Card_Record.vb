' One card record row: door serial, port number, identity, name, numeric time value and upload
' status.
Option Strict On
Option Explicit On


Namespace Model
Public Class Card_Record
    Public DataTime As Double
    Public UploadStatus As Integer
    Public CardRecordID As Long
    Public PortNum As Byte
    Public UserIdendity As String
    Public DoorSN As String
    Public PName As String
End Class
End Namespace
