''' <summary>
''' A batch of pass logs for one device in one project.
''' </summary>
Public Class WebWorkRecord
    ''' <summary>
    ''' 项目ID
    ''' </summary>
    ''' <remarks></remarks>
    Public project_id As String

    ''' <summary>
    ''' 设备序列号
    ''' </summary>
    ''' <remarks></remarks>
    Public device_id As String

    ''' <summary>
    ''' 通行记录列表
    ''' </summary>
    ''' <remarks></remarks>
    Public passedlog_list As List(Of WebWorkRecord_Detail)
End Class

''' <summary>
''' Field names are JSON keys, and all values are strings.
''' </summary>
Public Class WebWorkRecord_Detail
    Public person_id As String
    Public passed_time As String
    Public direction As String
    Public way As String
End Class
