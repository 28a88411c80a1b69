' Plain data holders for rows read from the local database and bundled for upload. These are
' employees, employee deletions and card records, which UploadDetial groups with their counts,
' plus system key/value pairs and user credentials.
Imports System.Web
Imports System.Web.Script.Serialization
Namespace Model
#Region " 表数据结构 "

Public Class DBEmpl
    Public PersonnelID As Integer
    Public guid As String
    Public idcode As String
    Public InsertTime As DateTime
    Public UploadStatus As Integer
    Public PName As String
    Public MobilePhone As String
    Public Addr As String
    Public Nation As String
    Public Job As String
    Public DeptName As String
End Class

Public Class DBEmplDelete
    Public PersonnelID As Integer
    Public idcode As String
End Class

Public Class DBRecord
    Public DataTime As DateTime
    Public CardRecordID As Int64
    Public PortNum As Byte
    Public idcode As String
End Class

Public Class SystemInfo
    Private mSystemKey As String
    Private mSystemValue As String
    Public SystemValueByte() As Byte
    Public Property SystemKey As String
        Get
            Return mSystemKey
        End Get
        Set(value As String)
            ' Trim is called on the assigned value, so assigning Nothing throws, and stored keys
            ' never keep leading or trailing spaces.
            mSystemKey = value.Trim()
        End Set
    End Property
    Public Property SystemValue As String
        Get
            Return mSystemValue
        End Get
        Set(value As String)
            mSystemValue = value.Trim()
        End Set
    End Property
End Class

''' <summary>
''' The counts are separate fields from the lists and nothing here keeps them equal, so whoever
''' fills an UploadDetial must set both.
''' </summary>
Public Class UploadDetial
    Public EmplCount As Integer
    Public EmplDeleteCount As Integer
    Public RecordCount As Integer
    Public EmplList As List(Of DBEmpl)
    Public EmplDeleteList As List(Of DBEmplDelete)
    Public RecordList As List(Of DBRecord)
End Class
Public Class UserDetial

    Public UserID As Integer
    Public UserName As String
    Public UserPassword As String
    Public PasswordBytes() As Byte
End Class

#End Region
End Namespace
