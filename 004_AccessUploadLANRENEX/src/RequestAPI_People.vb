''' <summary>
''' Worker sent to the labour-management service. JavaScriptSerializer uses field names as JSON
''' keys, so renaming a field changes the message. Every value, dates included, is a string.
''' </summary>
Public Class WebPeople
    ''' <summary>
    ''' 唯一标识
    ''' </summary>
    ''' <remarks></remarks>
    Public guid As String

    ''' <summary>
    ''' 项目ID
    ''' </summary>
    ''' <remarks></remarks>
    Public project_id As String

    ''' <summary>
    ''' 身份证号
    ''' </summary>
    ''' <remarks></remarks>
    Public id_code As String

    ''' <summary>
    ''' 姓名
    ''' </summary>
    ''' <remarks></remarks>
    Public emp_name As String

    ''' <summary>
    ''' 手机号码
    ''' </summary>
    ''' <remarks></remarks>
    Public emp_phone As String

    ''' <summary>
    ''' 籍贯
    ''' </summary>
    ''' <remarks></remarks>
    Public emp_nativeplace As String

    ''' <summary>
    ''' 民族
    ''' </summary>
    ''' <remarks></remarks>
    Public emp_nation As String

    ''' <summary>
    ''' 有效期
    ''' </summary>
    ''' <remarks></remarks>
    Public pass_period As String

    ''' <summary>
    ''' 所属单位
    ''' </summary>
    ''' <remarks></remarks>
    Public emp_company As String

    ''' <summary>
    ''' 所属班组
    ''' </summary>
    ''' <remarks></remarks>
    Public team_name As String

    ''' <summary>
    ''' 工种分类
    ''' </summary>
    ''' <remarks></remarks>
    Public worker_category As String

    ''' <summary>
    ''' 工种ID
    ''' </summary>
    ''' <remarks></remarks>
    Public worker_type_id As String

    ''' <summary>
    ''' 合同状态
    ''' </summary>
    ''' <remarks></remarks>
    Public contract_status As String

    ''' <summary>
    ''' 签发机关
    ''' </summary>
    ''' <remarks></remarks>
    Public id_agency As String

    ''' <summary>
    ''' 身份证效期
    ''' </summary>
    ''' <remarks></remarks>
    Public id_validdate As String

    ''' <summary>
    ''' 合同唯一标识
    ''' </summary>
    ''' <remarks></remarks>
    Public contract_guid As String

    ''' <summary>
    ''' 合同编号
    ''' </summary>
    ''' <remarks></remarks>
    Public contract_no As String

    ''' <summary>
    ''' 合同开始时间
    ''' </summary>
    ''' <remarks></remarks>
    Public contract_date As String

    ''' <summary>
    ''' 合同结束时间
    ''' </summary>
    ''' <remarks></remarks>
    Public contract_expire As String

End Class


''' <summary>
''' Reply to a worker upload. result_data carries the guid.
''' </summary>
Public Class ServerResult_People
    Public result As String
    Public message As String
    Public detail_message As String
    Public result_data As ServerResult_People_Detail
End Class

Public Class ServerResult_People_Detail
    Public guid As String

End Class

''' <summary>
''' Leave request: one project and many workers, each given by id code with an exit time.
''' </summary>
Public Class WebPeopleDelete
    Public project_id As String
    Public upload_leave_info_list As List(Of WebPeopleDelete_Detail)
End Class
Public Class WebPeopleDelete_Detail
    Public id_code As String
    Public exit_time As String
End Class
