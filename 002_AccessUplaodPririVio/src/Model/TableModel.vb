' Plain data holders for local database rows and their upload bookkeeping. Employees, departments
' and card records each carry an UploadStatus flag, and UploadDetial bundles lists of them with
' counts.
Namespace Model
Public Class SystemInfo

    Private mSystemKey As String
    Private mSystemValue As String
    Public SystemValueByte() As Byte

    Public Property SystemKey() As String
        Get
            Return mSystemKey
        End Get
        Set(ByVal value As String)
            ' value.Trim() runs on assignment, so assigning Nothing throws a
            ' NullReferenceException instead of storing null.
            mSystemKey = value.Trim()
        End Set
    End Property

    Public Property SystemValue() As String
        Get
            Return mSystemValue
        End Get
        Set(ByVal value As String)
            mSystemValue = value.Trim()
        End Set
    End Property

End Class

Public Class DBEmpl
    Public PersonnelID As Integer '数据库中的人员表

    Public UploadStatus As Integer '0或空：从未上传，1，有变更，2，历史上传成功过

    Public DeptName As String
    Public PName As String
    Public PCode As String
    Public Sex As Byte
    Public IdentityCard As String
    Public Study As String
    Public Nation As String
    Public Addr As String
    Public MobilePhone As String
    Public PicImage As Byte()
End Class

Public Class DBDept

    Public DeptID As Integer

    Public UploadStatus As Integer '0或空：从未上传，1，有变更，2，历史上传成功过
    Public DeptName As String


End Class

Public Class DBRecord

    Public DataTime As Date
    Public UploadStatus As Integer '0或空：从未上传，1，有变更，2，历史上传成功过
    Public CardRecordID As Long
    Public PortNum As Byte
    ''' <summary>
    ''' Unlike DBEmpl.PicImage, which holds bytes, the record picture is kept as a string.
    ''' </summary>
    Public PicImage As String
    Public IdentityCard As String

End Class

Public Class UploadDetial
    ''' <summary>
    ''' The counts are separate fields, not derived from the lists, and nothing here keeps them in
    ''' step.
    ''' </summary>
    Public DeptCount As Integer
    Public EmplCount As Integer
    Public RecordCount As Integer

    Public DeptList As List(Of DBDept)
    Public EmplList As List(Of DBEmpl)
    Public RecordList As List(Of DBRecord)

End Class

Public Class UserDetial

    Public UserID As Integer
    Public UserName As String
    Public UserPassword As String
    Public PasswordBytes() As Byte
End Class
End Namespace
