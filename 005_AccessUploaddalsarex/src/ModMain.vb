''' <summary>
''' What FrmTest and SqlServer call from the other uploaders' ModMain.
''' </summary>
Module ModMain
    Public Function ToJSON(ByVal obj As Object) As String
        Dim jst As New System.Web.Script.Serialization.JavaScriptSerializer()
        Return jst.Serialize(obj)
    End Function

    Public Sub MsgBoxErr(ByVal sErr As String)
        MsgBox(sErr, MsgBoxStyle.Critical, "错误")
    End Sub
End Module
