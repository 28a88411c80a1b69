' Models a server reply; results holds JSON text that CreateResultCodes parses into resultCodes.
Namespace Model

''' <summary>
''' 服务器返回结果
''' </summary>
Public Class ServerResult
    Public results As String
    Public loginstat As String
    Public resultCodes As ServerResultCode()

    Public Sub CreateResultCodes()
        ' Until this runs, resultCodes stays Nothing.
        resultCodes = FromJson(Of ServerResultCode())(results)
    End Sub

End Class

Public Class ServerResultCode
    Public code As String
    Public msg As String
    Public systemid As String
End Class

End Namespace
